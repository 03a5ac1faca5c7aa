Option Strict Off
Option Explicit On

Imports WELTEZO.LossFunctions
Imports WELTEZO.MiniGraph
Imports WELTEZO.FileTypes
Imports System.Drawing
Imports WELTEZO.Seguro
Imports R.ClasesVarias
Imports R.ClasesGenerales
Imports R.Cartera
Imports WELTEZO.Herramientas

Partial Public Class CResEvaluacion

	''' <summary>
	''' genera la gráfica correspondiente a las simulaciones realizadas hasta el momento. 
	''' En argumento se pasa el número de años de simulación
	''' </summary>
	''' <param name="tiempo">Numero de años simulados hasta el momento</param>
	''' <param name="cabpol"></param>
	''' <param name="archivoSim">Nombre del archivo en el que se van a guardar las simulaciones</param>
	''' <param name="grafica"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function generaSimulaciones(ByVal tiempo As Double, ByVal cabpol As CabezaPoliza, ByVal archivoSim As String, ByRef grafica As MiniGRAPH) As ArrayList
		Dim errores As New ArrayList
		Dim curvaLimiteXL As Curva
		Dim NumSim As Integer
		Dim VectorSimPerdidas() As Double
		Dim VectorAcumulaSim() As Double
		Dim i As Integer
		Dim Sim As Double
		Dim NumAcumulada As Integer
		Dim IntensidadMedia As Double = 1
		Dim Perdida As Double
		Dim SimCuenta() As Integer
		Dim SimCuentaXL() As Integer
		Dim AcumSim As Double
		Dim CurvaSimMuerta, CurvaSimVida As Curva
		Dim PerdidaXL As Double
		Dim GraficaMedias As Curva
		Dim SWSim As System.IO.StreamWriter
		Dim Relojito As R.ClasesVarias.Relojito

		' Without valid results the method returns at once, before the simulation file is created.
		If Me.mvarResultadosCorrectos = False Then
			errores.Add(String.Format(My.Resources.Idioma.SinResultadosCorrectosModelo_X, Me.ModeloAsociado))
			generaSimulaciones = errores
			Exit Function
		End If

		curvaLimiteXL = curvaXL(cabpol)
		curvaLimiteXL.Color = Color.LimeGreen
		curvaLimiteXL.Ancho = 1

		'Valor/Perdidas necesario para obtener IntensidadMedia
		Perdida = Me.mvarPMLRetenido.GetX(IntensidadMedia)
		'Pasa la Tr a una variable que se usa para referenciar el eje X
		NumAcumulada = CInt(tiempo * IntensidadMedia)

		'Se va a calcular que porcentaje de perdidas quedan por encima del
		'exceso de perdida de la poliza. Esto sirve para acotar el numero de
		'simulaciones necesarias. Al hacer asi nos hacemos mas conservadores.
		ReDim VectorSimPerdidas(Me.mvarPMLRetenido.NumPuntos + 1)
		ReDim VectorAcumulaSim(Me.mvarPMLRetenido.NumPuntos + 1)
		NumSim = 0
		NumSim = 1
		' Slot 1 anchors the curve at (Perdida, IntensidadMedia). Slot 0 is never filled, and the
		' loop appends only points with a larger loss.
		VectorSimPerdidas(1) = System.Math.Log10(Perdida)
		VectorAcumulaSim(1) = System.Math.Log10(IntensidadMedia)
		For i = 1 To Me.mvarPMLRetenido.NumPuntos
			If Me.mvarPMLRetenido.X(i) > Perdida Then
				NumSim = NumSim + 1
				VectorSimPerdidas(NumSim) = System.Math.Log10(Me.mvarPMLRetenido.X(i))
				VectorAcumulaSim(NumSim) = System.Math.Log10(Me.mvarPMLRetenido.Y(i))
			End If
		Next i
		ReDim Preserve VectorSimPerdidas(NumSim)
		ReDim Preserve VectorAcumulaSim(NumSim)

		'Hay que restar a VectorAcumulaSim la intensidad media. Ahora en VectorAcumulaSim() se tienen multiples de 1/IntensidadMedia
		For i = 1 To NumSim
			' Rates become log10 of their ratio to IntensidadMedia, so the anchor sits at 0. With
			' IntensidadMedia = 1 nothing changes.
			VectorAcumulaSim(i) = VectorAcumulaSim(i) - System.Math.Log10(IntensidadMedia)
		Next i

		CurvaSimMuerta = New Curva
		' Curve of log10 loss against log10 relative exceedance rate, used inversely in the
		' simulation loop.
		CurvaSimMuerta.SetValues(VectorSimPerdidas, VectorAcumulaSim, 0)

		'SimCuenta() contiene para cada valor de perdida el número
		' de intensidades simuladas a menor que se exceden
		ReDim SimCuenta(NumSim)
		ReDim SimCuentaXL(NumSim)
		AcumSim = 0
		' The StreamWriter overwrites any existing file at archivoSim. It is closed only after the
		' last event.
		SWSim = New System.IO.StreamWriter(archivoSim)
		SWSim.WriteLine("    N     Time      Before XL   After XL")

		Relojito = New R.ClasesVarias.Relojito(CLng(NumAcumulada), My.Resources.Idioma.SimulandoPerdidas)

		For i = 1 To NumAcumulada
			Dim Aleatorio As Double
			Dim Intensidad As Double
			Aleatorio = VBUtils.Rnd()
			' Inverse-transform draw of the time to the next event, exponential with mean
			' 1/IntensidadMedia. With IntensidadMedia = 1 and Aleatorio = 0.5 the gap is -ln 0.5 =
			' 0.693 years.
			Intensidad = -1 / IntensidadMedia * System.Math.Log(Aleatorio)
			' AcumSim is the total simulated time so far. It is the numerator of every empirical
			' return period computed below.
			AcumSim = AcumSim + Intensidad
			Dim SimPerdidas As Double 'Para guardar aqui ya la PERDIDA
			Dim SimPerdidasXL As Double 'Para guardar aqui la PERDIDA despues de XL
			Sim = VBUtils.Rnd()
			' Log10(Sim) is at most 0, which matches the relative log rates stored in
			' CurvaSimMuerta, and GetX reads the curve inversely. Sim = 0.1 gives the log10 of the
			' loss whose exceedance rate is one tenth of IntensidadMedia.
			SimPerdidas = CurvaSimMuerta.GetX(System.Math.Log10(Sim))
			' The value here is the gross loss in money units. BrutaANeta then turns it into the
			' insurer's share after the excess-of-loss cover.
			SimPerdidasXL = 10 ^ (SimPerdidas)
			PerdidaXL = cabpol.BrutaANeta(SimPerdidasXL, QuienPaga.Aseguradora)
			SWSim.WriteLine(i.ToString("D7") & " " & AcumSim.ToString("E2") & "  " & SimPerdidasXL.ToString("E2") & "  " & PerdidaXL.ToString("E2"))
			For j As Integer = 1 To NumSim
				' The gross count uses a strict > and the net count uses >=, so a net loss exactly
				' on a threshold is counted but a gross one is not.
				If SimPerdidas > VectorSimPerdidas(j) Then SimCuenta(j) = SimCuenta(j) + 1
				' A net loss of 0 gives Log10 = -Infinity, which never reaches a threshold, so
				' fully ceded events add nothing here.
				If System.Math.Log10(PerdidaXL) >= VectorSimPerdidas(j) Then SimCuentaXL(j) = SimCuentaXL(j) + 1
			Next j
			'Dibujamos las medias cuando el reloj lo indica
			If Relojito.Dice() Then
				' The base PML chart is rebuilt on every clock tick, so the ByRef grafica the
				' caller holds is replaced each time rather than added to.
				grafica = generaGraficaPML(False)


				Dim VectorSimMedias() As Double   'Vector con el numero de veces que se ha superado cada perdida
				Dim VectorSimMediasPerdidas() As Double  'Vector con el valor de las perdidas superadas
				Dim VectorSimMediasXLPerdidas() As Double  'Vector con el valor de las perdidas superadas

				Dim PuntoInicialSimulacionesMuertas As Integer  'Punto a partir del cual se simulan las perdidas pequeñas de las simulaciones muertas
				Dim PuntoInicialSimulacionesMuertasVida As Integer  'Punto a partir del cual se simulan las perdidas pequeñas de las simulaciones muertas
				ReDim VectorSimMedias(NumSim)
				ReDim VectorSimMediasPerdidas(NumSim)
				ReDim VectorSimMediasXLPerdidas(NumSim)
				PuntoInicialSimulacionesMuertas = 0
				PuntoInicialSimulacionesMuertasVida = 0

				For j As Integer = 1 To NumSim
					If SimCuenta(j) > 0 Then
						' The empirical return period is elapsed time divided by the number of
						' exceedances. AcumSim = 500 with SimCuenta = 25 gives 20 years.
						VectorSimMedias(j) = AcumSim / SimCuenta(j)
					Else
						' A threshold that has never been exceeded is placed at the right edge of
						' the axis instead of dividing by zero.
						VectorSimMedias(j) = grafica.Xhi
					End If
					If SimCuentaXL(j) > 0 Then
						VectorSimMediasXLPerdidas(j) = AcumSim / SimCuentaXL(j)
					Else
						VectorSimMediasXLPerdidas(j) = grafica.Xhi
					End If
					' The vertical axis is loss as a percentage of the retained value. A point of
					' 2e6 with Retenida = 1e8 is plotted at 2.
					VectorSimMediasPerdidas(j) = 10 ^ VectorSimPerdidas(j) / Me.mvarValores.Retenida * 100
					' Keeps the index just before the first threshold whose return period reaches
					' Xhi, and passes it to SetValues as the start point. It stays 0 if no
					' threshold gets there.
					If PuntoInicialSimulacionesMuertasVida = 0 And VectorSimMediasXLPerdidas(j) >= grafica.Xhi Then PuntoInicialSimulacionesMuertasVida = j - 1
					If PuntoInicialSimulacionesMuertas = 0 And VectorSimMedias(j) >= grafica.Xhi Then PuntoInicialSimulacionesMuertas = j - 1
				Next j

				'Grafica de medias
				GraficaMedias = New Curva(2, Color.Black)
				GraficaMedias.SetValues(VectorSimMedias, VectorSimMediasPerdidas, PuntoInicialSimulacionesMuertas)
				grafica.AddCurva(GraficaMedias)

				'Grafica de medias despues de XL
				CurvaSimVida = New Curva(2, Color.Magenta)
				CurvaSimVida.SetValues(VectorSimMediasXLPerdidas, VectorSimMediasPerdidas, PuntoInicialSimulacionesMuertasVida)
				grafica.AddCurva(CurvaSimVida)

				grafica.AddCurva(curvaLimiteXL)
				RaiseEvent AvanceSimulaciones(Relojito.Mensaje(i), Relojito.AvancePorcentaje(i))
			End If
		Next i

		' A final 100 % event is always raised, whether or not the clock fired on the last event.
		RaiseEvent AvanceSimulaciones(My.Resources.Idioma.SimulacionTerminada, 100)

		SWSim.Close()

		generaSimulaciones = errores
	End Function

	''' <summary>
	''' genera la gráfica con la curva de la poliza
	''' </summary>
	''' <param name="cabPol"></param>
	''' <returns></returns>
	Public Function generaGraficaXL(ByVal cabPol As CabezaPoliza) As MiniGRAPH
		Dim Grafica As New MiniGRAPH(2, Color.DarkOrange, Color.Beige, "0", "0.00", My.Resources.Idioma.labelTr, My.Resources.Idioma.labelLoss)
		Dim curvaLimite As Curva = curvaXL(cabPol)
		Grafica.AddCurva(curvaLimite)
		Return Grafica
	End Function

	''' <summary>
	''' genera la gráfica con las curvas de PML total y retenido
	''' </summary>
	''' <param name="usarTotal"></param>
	''' <returns></returns>
	Public Function generaGraficaPML(ByVal usarTotal As Boolean) As MiniGRAPH
		Dim Grafica As New MiniGRAPH(2, Color.DarkOrange, Color.Beige, "0", "0.00", My.Resources.Idioma.labelTr, My.Resources.Idioma.labelLoss)
		Grafica.AddCurva(curvaPMLTotal())
		Grafica.AddCurva(curvaPMLRetenido(usarTotal))
		Return Grafica
	End Function

#Region "probabilidad de quiebra"

	''' <summary>
	''' genera una gráfica de evolución de la probabilidad de quiebra en NFueras 
	''' años en esta nueva versión sólo se llamará a esta funcion (y no a grafica PQ a secas)
	''' </summary>
	''' <param name="Años"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function generaGraficaPQ(ByVal Años As ArrayList) As MiniGRAPH
		Dim Grafica As New MiniGRAPH(2, Color.DarkOrange, Color.Beige, "0.00", "0.0", My.Resources.Idioma.labelLoss, My.Resources.Idioma.lblProbabilidadDeQuiebra)
		Dim AÑosInt As New ArrayList
		Dim colorCurva As Color
		Try
			For Each valor As Object In Años
				Dim año As Integer = 0
				' Entries that do not parse as integers, or that parse as 0, are dropped. Negative
				' values are kept.
				Integer.TryParse(valor, año)
				If año <> 0 Then
					AÑosInt.Add(año)
				End If
			Next
			colorCurva = Nothing
			colorCurva = Color.Blue

			Dim cont As Integer = 0

			For Each numero As Integer In AÑosInt
				cont += 1
				' Colour follows position in the list: black, green, blue, then red for the fourth
				' and later years.
				Select Case cont
					Case 1
						colorCurva = Color.Black
					Case 2
						colorCurva = Color.Green
					Case 3
						colorCurva = Color.Blue
					Case Else
						colorCurva = Color.Red
				End Select
				Grafica.AddCurva(curvaPQ(numero, colorCurva))
			Next

		Catch ex As Exception
			' Any failure is rethrown as InvalidDataException with the method name as a prefix.
			' Only the message is carried over.
			Throw New IO.InvalidDataException("generaGraficaPQ: " & ex.Message)
		End Try
		Return Grafica
	End Function

	Private Function curvaPQ(ByVal Año As Integer, ByVal colorCurva As Color) As Curva
		Dim valores As PrimaMultiple()
		valores = PMLInverso
		Dim NumPuntos As Integer

		NumPuntos = PeriodosRetornoDefault.Count - 1

		Dim PMLTot(NumPuntos) As Double
		Dim PQ(NumPuntos) As Double

		For i As Integer = 1 To PeriodosRetornoDefault.Count - 1
			' A zero portfolio total makes every point 0 instead of dividing by zero.
			If Me.mvarValores.Total > 0 Then
				' Total PML at this return period as a percentage of total value. PMLInverso and
				' PeriodosRetornoDefault share the same indexes, and index 0 is left at 0.
				PMLTot(i) = valores(i).Total / Me.mvarValores.Total * 100
				' Probability of at least one event in Año years when events arrive with return
				' period Tr. Año = 50 and Tr = 100 give (1 - e^-0.5) * 100 = 39.3.
				PQ(i) = (1 - System.Math.Exp(0 - Año / PeriodosRetornoDefault(i))) * 100
			Else
				PMLTot(i) = 0
				PQ(i) = 0
			End If
		Next

		curvaPQ = New Curva(2, colorCurva)
		curvaPQ.SetValues(PMLTot, PQ, 0)
	End Function

	''' <summary>
	''' genera una tabla de perdidas para TRs y años dados
	''' </summary>
	''' <param name="Años"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function generaTablaPQ(ByVal Años As ArrayList) As DataTable
		Dim AÑosInt As New ArrayList
		Try

			For Each valor As Object In Años
				Dim año As Integer = 0
				Integer.TryParse(valor, año)
				If año <> 0 Then
					AÑosInt.Add(año)
				End If
			Next

			Dim Tabla As DataTable
			' The column names written below must match the ones CrearTablaProbabilidadQuiebra
			' creates: "Tr (Años)", "PML Tot. (%)" and "<n> Años".
			Tabla = CHerramientas.CrearTablaProbabilidadQuiebra(AÑosInt)
			' The return value is set before the rows exist. Rows added later still show because
			' the same DataTable object is returned.
			generaTablaPQ = Tabla

			Dim Fila As DataRow
			Dim Valores As PrimaMultiple()
			Valores = PMLInverso
			Dim Perd As Double


			For i As Integer = 1 To PeriodosRetornoDefault.Count - 1
				Fila = Tabla.NewRow
				Fila("Tr (Años)") = PeriodosRetornoDefault(i)
				If Me.mvarValores.Total > 0 Then
					Perd = DivideDouble(Valores(i).Total, Me.mvarValores.Total)
				Else
					Perd = 0
				End If
				' Perd is a fraction here, and FormatPercent scales it to a percentage, unlike
				' curvaPQ, which multiplies by 100 itself.
				Fila("PML Tot. (%)") = VBUtils.FormatPercent(Perd, 2, -1, -1, -1)

				For Each año As Integer In AÑosInt
					If Me.mvarValores.Total > 0 Then
						Fila(año & " Años") = VBUtils.FormatPercent(1 - System.Math.Exp(0 - DivideDouble(año, PeriodosRetornoDefault(i))), 2, -1, -1, -1)
					Else
						' With a zero total this cell gets the number 0, while other cells hold
						' formatted strings.
						Fila(año & " Años") = 0
					End If
				Next
				Tabla.Rows.Add(Fila)
			Next

		Catch ex As Exception
			Throw New IO.InvalidDataException("generaTablaPQ: " & ex.Message)
		End Try
	End Function
#End Region

#Region "Shapes"
	''' <summary>
	''' Se genera un shape con la distribucion de las primas en la cartera
	''' Si RealizandoEvalUnEsc = true evaluamos el riesgo segun la nuevas ordenanzas y estándares que de momento sólo se usan para las contratas
	''' </summary>
	''' <param name="nombreBaseShape"></param>
	''' <param name="miCartera"></param>
	''' <param name="nombresCamposExtra"></param>
	''' <param name="nombreTablaIncisos"></param>
	''' <param name="RealizandoEvalUnEsc"></param>
	''' <returns></returns>
	Public Function generaShapePrimas(ByVal nombreBaseShape As String, ByVal miCartera As CCartera, ByVal nombresCamposExtra As ArrayList, ByVal nombreTablaIncisos As String, Optional ByVal RealizandoEvalUnEsc As Boolean = False) As CResultadosValidacion
		Dim errores As New CResultadosValidacion
		Dim claseAdoNet As New CAdoNet
		Dim nombreTablaLeer As String = Nothing

		If Me.ContieneResultadosCorrectos = False Then
			errores.Errores.Add(My.Resources.Idioma.ResultadosIncorrectosElShapeNoSeGenero)
			Return errores
		End If

		If miCartera.CarteraEstaLlena(New ArrayList) = False Then
			errores.Errores.Add(My.Resources.Idioma.carteraVaciaElShapeNoSeGenero)
			Return errores
		End If

		Dim TablaIndependientes As New System.Data.DataTable 'Tabla de la BBDD original con los datos de los edificios en polizas independientes
		Dim TablaColectivas As New DataTable       'Tabla de la BBDD original con los datos de los edificios en polizas colectivas
		Dim TablaDatosGenerales As New DataTable      'Tabla de la BBDD original con los datos de las polizas colectivas
		Dim TablaCumulos As New DataTable         'Tabla de la BBDD original con los datos de los edificios en Cumulos de polizas independientes
		Dim camposTablaIndependientes As DataColumnCollection
		Dim camposTablaColectivas As DataColumnCollection
		Dim camposTablaCumulos As DataColumnCollection
		Dim camposDatosGenerales As DataColumnCollection

		'Si se dispone de nombre tabla para los incisos lo ponemos
		If miCartera.TablaOriginalIndependientes <> "" Then

			' TB_Incisos is the table read when the caller passes no name.
			If nombreTablaIncisos IsNot Nothing Then nombreTablaLeer = nombreTablaIncisos Else nombreTablaLeer = "TB_Incisos"

			TablaIndependientes = claseAdoNet.LeerBDAccess(miCartera.TablaOriginalIndependientes, nombreTablaLeer)
			camposTablaIndependientes = TablaIndependientes.Columns
		Else
			camposTablaIndependientes = Nothing
		End If

		'Asigna las tablas (o las crea a partir de la BBDD origen) para poder utlizar los datos despues
		If miCartera.TablaOriginalColectivas <> "" Then
			TablaColectivas = claseAdoNet.LeerBDAccess(miCartera.TablaOriginalColectivas, "TB_Incisos")
			camposTablaColectivas = TablaColectivas.Columns
			TablaDatosGenerales = claseAdoNet.LeerBDAccess(miCartera.TablaOriginalColectivas, "TB_DatosGenerales")
			camposDatosGenerales = TablaDatosGenerales.Columns
		Else
			camposTablaColectivas = Nothing
			camposDatosGenerales = Nothing
		End If

		If miCartera.TablaOriginalCumulos <> "" Then
			TablaCumulos = claseAdoNet.LeerBDAccess(miCartera.TablaOriginalCumulos, "TB_Cumulos")
			camposTablaCumulos = TablaIndependientes.Columns
		Else
			camposTablaCumulos = Nothing
		End If

		Dim camposShape As New ArrayList
		'La primera seccion recoge todos los datos "propios" del modelo asociado
		Dim camposFijos As New ArrayList(FabricaDeCampos.CamposDBF().Keys)

		Dim ListaCampos As New ArrayList

		'en los nombresCamposExtra no estaran presentes los campos  "fijos"; vamos a meterlos
		If RealizandoEvalUnEsc = True Then
			ListaCampos = camposNuestros2(camposFijos)
		Else
			ListaCampos = camposNuestros(camposFijos)
		End If

		camposShape.AddRange(ListaCampos)

		' These four fields are always exported. They are added to the caller's own list, so that
		' list grows.
		If Not nombresCamposExtra.Contains("NUM_POLIZA") Then nombresCamposExtra.Add("NUM_POLIZA")
		If Not nombresCamposExtra.Contains("CODIGO_LOCALIZACION") Then nombresCamposExtra.Add("CODIGO_LOCALIZACION")
		If Not nombresCamposExtra.Contains("USO_INMUEBLE") Then nombresCamposExtra.Add("USO_INMUEBLE")
		If Not nombresCamposExtra.Contains("NUM_PISOS") Then nombresCamposExtra.Add("NUM_PISOS")

		'ahora los demas
		Dim camposRepetidos As New Hashtable

		For Each campoExtra As String In nombresCamposExtra
			Dim esIndependiente, esColectivas, esCumulos As Boolean
			esIndependiente = False
			If camposTablaIndependientes Is Nothing Then esIndependiente = False Else esIndependiente = camposTablaIndependientes.Contains(campoExtra)

			esColectivas = False
			esCumulos = False
			If camposTablaColectivas Is Nothing Then
				esColectivas = False
				esCumulos = esColectivas
			Else
				esColectivas = camposTablaColectivas.Contains(campoExtra)

				esCumulos = esColectivas
			End If

			If esColectivas Or esIndependiente Then
				Dim Tipo As System.Type = Nothing
				If camposTablaIndependientes IsNot Nothing And camposTablaColectivas IsNot Nothing Then
					If esIndependiente Then Tipo = camposTablaIndependientes(campoExtra).DataType Else Tipo = camposTablaColectivas(campoExtra).DataType
				ElseIf camposTablaIndependientes IsNot Nothing And camposTablaColectivas Is Nothing Then
					Tipo = camposTablaIndependientes(campoExtra).DataType
				ElseIf camposTablaIndependientes Is Nothing And camposTablaColectivas IsNot Nothing Then
					Tipo = camposTablaColectivas(campoExtra).DataType
				End If

				Dim AcabadoConId As Boolean = False
				Dim NombreCampo As String = campoExtra
				Dim Contador As Integer = 0
				Dim campoDBF As DBFFieldDescriptor = Nothing

				' When the DBF name from GetCampo is already taken, a new name is built from the
				' first eight characters plus a counter until one is free.
				While AcabadoConId = False
					campoDBF = GetCampo(NombreCampo, Tipo)
					If camposRepetidos.Contains(campoDBF.Nombre) Then
						NombreCampo = campoExtra.Substring(0, System.Math.Min(8, campoExtra.Length)) & Contador.ToString("D2")
						Contador += 1
					Else
						AcabadoConId = True
					End If
				End While
				Dim nombreCampo2 As String = NombreCampoRaro(campoDBF.Nombre)
				campoDBF = GetCampo(nombreCampo2, Tipo)
				camposShape.Add(campoDBF)
				' Maps the final shape field name to the source column name. The value-filling
				' loop reads source data through this map.
				camposRepetidos.Add(nombreCampo2, campoExtra)
			End If
		Next

		'Con lo que tenemos podemos crear el shape que queremos
		Dim campos As New ArrayList
		Dim existe As Boolean = False
		' Drops fields with a repeated Nombre and keeps the first one. Fixed model fields come
		' first, so they win over extra fields.
		For Each campo As DBFFieldDescriptor In camposShape
			For Each cTemp As DBFFieldDescriptor In campos
				If cTemp.Nombre = campo.Nombre Then
					existe = True
					Exit For
				End If
			Next
			If existe = True Then
				existe = False
			Else
				campos.Add(campo)
				existe = False
			End If
		Next


		Dim miShape As New Shape
		miShape.OpenCreate(nombreBaseShape, 1, campos)

		Dim Relojito As R.ClasesVarias.Relojito
		Relojito = New R.ClasesVarias.Relojito(CLng(miCartera.NumEdificios), My.Resources.Idioma.EscribiendoShape)

		Dim PasoGlobal As Integer = 0
		For POLIZA As Integer = 1 To miCartera.NumPolizas
			Dim ValorAsegurableCartera As Double
			Dim ValorRetenidoCartera As Double
			Dim tamañoCapa As Double

			ValorAsegurableCartera = 0
			ValorRetenidoCartera = 0
			tamañoCapa = 0

			Select Case miCartera.Poliza(POLIZA).Tipo

				Case TiposPoliza.Colectiva, TiposPoliza.ColectivaOAgrup
					'Define los limites de los edificios que quedan protegidos por esa poliza
					Dim PrimerEdificio As Integer = miCartera.Poliza(POLIZA).EdificioInicial
					Dim UltimoEdificio As Integer = miCartera.Poliza(POLIZA).EdificioFinal

					'Calcula el valor asegurable de la poliza
					For edificio As Integer = PrimerEdificio To UltimoEdificio
						ValorAsegurableCartera += miCartera.Edificio(edificio).ValorAsegurable
					Next

					'Una vez que tiene el valor asegurable de la poliza vemos cual es su valor retenido
					If miCartera.Poliza(POLIZA).Tipo = TiposPoliza.ColectivaOAgrup Then
						Dim numcapas As Integer = miCartera.Poliza(POLIZA).NumCapas
						' Retained value is the sum of layer thickness times retention %. With
						' limits 0, 1e6 and 3e6 and retentions 100 and 50, the total is 1e6 + 1e6
						' = 2e6. This branch starts at layer 2; the Colectiva branch starts at
						' layer 1 and uses Capas(0) as the lower limit.
						For i As Integer = 2 To numcapas
							tamañoCapa = miCartera.Poliza(POLIZA).Capas(i).Limite - miCartera.Poliza(POLIZA).Capas(i - 1).Limite
							ValorRetenidoCartera += tamañoCapa * DivideDouble(miCartera.Poliza(POLIZA).Capas(i).Retencion, 100)
						Next
					ElseIf miCartera.Poliza(POLIZA).Tipo = TiposPoliza.Colectiva Then
						Dim numcapas As Integer = miCartera.Poliza(POLIZA).NumCapas
						For i As Integer = 1 To numcapas
							tamañoCapa = miCartera.Poliza(POLIZA).Capas(i).Limite - miCartera.Poliza(POLIZA).Capas(i - 1).Limite
							ValorRetenidoCartera += tamañoCapa * DivideDouble(miCartera.Poliza(POLIZA).Capas(i).Retencion, 100)
						Next
					End If
			End Select

			'Calculo los valores asegurados de cada edificio en el caso de polizas Colectivas
			'Los valores asegurados se calculan de forma proporcional a los valores asegurables.
			'Esto es solo una aproximación ya que, por ejemplo, si la colectiva es a primer riesgo y no a todo el
			'valor asegurable de cada edificio de la colectiva es muy erroneo asignarle un valor proporcional al 
			'valor asegurable de cada edificio. Se debería asignar el valor asegurable del primer riesgo a 
			'cada edificio, actualmente se asigna de forma proporcional.

			'Define los limites de los edificios que quedan protegidos por esa poliza
			Dim EdificioInicial As Integer = miCartera.Poliza(POLIZA).EdificioInicial
			Dim EdificioFinal As Integer = miCartera.Poliza(POLIZA).EdificioFinal

			For edificio As Integer = EdificioInicial To EdificioFinal
				' Cumulus policies write no building records.
				If miCartera.Poliza(POLIZA).EsCumulo = True Then Exit For
				' Only buildings whose Ramo matches this model's line are exported.
				If miCartera.Edificio(edificio).Ramo = Me.ModeloAsociado Then
					Dim miRegistro As New DBFRecord(True, miShape.NumCampos)
					Dim mEdificio As MiniEdificio = New MiniEdificio(miCartera.Edificio(edificio), Me, edificio)
					Dim where As String
					Dim where1 As String
					Dim where2 As String
					Dim filtradoParcial() As System.Data.DataRow

					' Single quotes are doubled so the value stays a literal inside the
					' DataTable.Select expression.
					where1 = "NUM_REGISTRO = '" & Replace(mEdificio.NumRegistro.ToString, "'", "''") & "'"
					where2 = "RAMO = '" & Replace(miCartera.Edificio(edificio).Ramo, "'", "''") & "'"
					where = where1 & " AND " & where2

					Select Case (miCartera.Poliza(POLIZA).Tipo)
						Case TiposPoliza.Individual
							filtradoParcial = TablaIndependientes.Select(where)
						Case Else
							filtradoParcial = TablaColectivas.Select(where)
					End Select

					Dim totalreg As Integer = filtradoParcial.Count
					' With no match the building only raises a warning and writes no record. With
					' several matches the first row is used.
					If totalreg <= 0 Then
						errores.Advertencias.Add(String.Format(My.Resources.Idioma.NoEncontroEdificioConNUM_REGISTRO_X_PolizaTipo_Y, mEdificio.NumRegistro.ToString, miCartera.Poliza(POLIZA).Tipo.ToString))
					ElseIf totalreg = 1 Then
					Else
						errores.Advertencias.Add(String.Format(My.Resources.Idioma.SeEncontraronVariosEdificiosConNUM_REGISTRO_X_PolizaTipo_Y_SeUsaraElPrimero, mEdificio.NumRegistro.ToString, miCartera.Poliza(POLIZA).Tipo.ToString))
					End If

					If filtradoParcial.Count > 0 Then
						'obtenemos un total de camposSHape.Count que hay que rellenar

						Dim totalCampos As Integer = miShape.NumCampos

						For num As Integer = 1 To totalCampos
							Dim NombreCampo As String = miShape.Field(num).Nombre.Trim
							If FabricaDeCampos.CamposDBF().ContainsKey(NombreCampo) Then
								'Si el campo forma parte de la lista de campos fijos del modelo hacemos esta tarea
								Select Case NombreCampo

									Case "VALRET"
										Dim valorRetenido As Double = 0
										Dim factorRetencion As Double = 0
										Dim factorSubrogacion As Integer = 0
										Dim distancia As Double = 0
										Dim distanciaPonderada As Double = 0

										'Según el tipo de póliza usamos un cálculo del valor retenido u otro
										Select Case miCartera.Poliza(POLIZA).Tipo
											Case TiposPoliza.Individual
												miRegistro.Valor(num) = miCartera.Edificio(edificio).ValorLimite(miCartera.Edificio(edificio).ValorTipoPrimerRiesgo) * miCartera.Edificio(edificio).ValorFactorRetencion

											Case TiposPoliza.Colectiva, TiposPoliza.ColectivaOAgrup
												'Se asume valor asegurable con Retencion para calcular el valor retenido
												miRegistro.Valor(num) = DivideDouble(miCartera.Edificio(edificio).ValorAsegurable * ValorRetenidoCartera, ValorAsegurableCartera)
										End Select
									Case "VALASEG"
										Dim valorAsegurado As Double = 0

										'Según el tipo de póliza usamos un cálculo del valor asegurado u otro
										Select Case miCartera.Poliza(POLIZA).Tipo
											Case TiposPoliza.Individual
												miRegistro.Valor(num) = miCartera.Edificio(edificio).ValorLimite(miCartera.Edificio(edificio).ValorTipoPrimerRiesgo)

											Case TiposPoliza.Colectiva, TiposPoliza.ColectivaOAgrup
												' The insured value is the top layer limit,
												' apportioned the same way as the retained value.
												valorAsegurado = miCartera.Poliza(POLIZA).UltimaCapa.Limite
												miRegistro.Valor(num) = DivideDouble(miCartera.Edificio(edificio).ValorAsegurable * valorAsegurado, ValorAsegurableCartera)
										End Select
									Case "ASEGURABLE"
										miRegistro.Valor(num) = miCartera.Edificio(edificio).ValorAsegurable
									Case Else
										Dim temp As String = Nothing

										Select Case miShape.Field(num).Nombre
											' Identifier fields are written as trimmed text.
											Case "TIPO_CARTE", "NUMREG", "ZAGR", "NUM_POLIZA", "CODIGO_LOCALIZACION"
												temp = Convert.ToString(ValorParaDBF(miShape.Field(num).Nombre, mEdificio))
												miRegistro.Valor(num) = temp.Trim
											Case Else
												miRegistro.Valor(num) = ValorParaDBF(miShape.Field(num).Nombre, mEdificio)
										End Select

										temp = Nothing
								End Select
							Else
								'cargamos los datos de la tabla aportada
								Dim nombreNuestro As String = camposRepetidos(NombreCampo).ToString
								Dim temp As String = Nothing

								Select Case miCartera.Poliza(POLIZA).Tipo
									Case TiposPoliza.Individual
										Select Case camposTablaIndependientes.Contains(nombreNuestro)
											Case True
												Select Case nombreNuestro
													Case "TIPO_CARTE", "NUMREG", "ZAGR", "NUM_POLIZA", "CODIGO_LOCALIZACION"
														temp = Convert.ToString(filtradoParcial(0)(nombreNuestro))
														miRegistro.Valor(num) = temp.Trim
													Case Else
														miRegistro.Valor(num) = filtradoParcial(0)(nombreNuestro)
												End Select
											Case False
												miRegistro.Valor(num) = ""
										End Select

									Case Else
										Select Case camposTablaColectivas.Contains(nombreNuestro)
											Case True
												Select Case nombreNuestro
													Case "TIPO_CARTE", "NUMREG", "ZAGR", "NUM_POLIZA", "CODIGO_LOCALIZACION"
														temp = Convert.ToString(filtradoParcial(0)(nombreNuestro))
														miRegistro.Valor(num) = temp.Trim
													Case Else
														miRegistro.Valor(num) = filtradoParcial(0)(nombreNuestro)
												End Select
											Case False
												miRegistro.Valor(num) = ""
										End Select
								End Select

								temp = Nothing
							End If

							' DBNull is replaced by an empty string before the record is written.
							If VBUtils.IsDBNull(miRegistro.Valor(num)) = True Then
								miRegistro.Valor(num) = ""
							End If
						Next num

						Dim sr As New ShapeRecord(1)
						sr.AddPoint(miCartera.Edificio(edificio).Coordenadas, 0)
						miShape.AddRecord(miRegistro, sr)
					End If

				End If
				PasoGlobal += 1
				If Relojito.Dice() Then RaiseEvent AvanceCalculo(Relojito.Mensaje(PasoGlobal), Relojito.AvancePorcentaje(PasoGlobal))
			Next edificio

			If miCartera.Poliza(POLIZA).EsCumulo = True Then PasoGlobal += miCartera.Poliza(POLIZA).Numedificios
			If Relojito.Dice() Then RaiseEvent AvanceCalculo(Relojito.Mensaje(PasoGlobal), Relojito.AvancePorcentaje(PasoGlobal))
		Next POLIZA

		RaiseEvent AvanceCalculo(My.Resources.Idioma.ShapeTerminado, 100)


		' Close finishes writing the shapefile. Records added before it are not complete on disk
		' until then.
		miShape.Close()

		generaShapePrimas = errores
	End Function
#End Region

End Class
