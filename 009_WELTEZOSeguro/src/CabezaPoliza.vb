Option Explicit On
Option Strict On
Option Infer Off

Imports WELTEZO.Herramientas
Imports WELTEZO.CopiaProfunda

''' <summary>
''' Clase para la cabeza de póliza y la manipulación de sus capas
''' </summary>
''' <remarks>
''' Contiene edificios, valor asegurable, fechas de vigencia y capas
''' </remarks>
<Serializable(), CLSCompliant(True)> Public Class CabezaPoliza

    Private mvarRamo As String = ""
    Private mvarCumulo As Boolean
    Private mvarNumEdificios As Int32 = 0
    Private mvarEdificioInicial As Int32 = -1
    Private mvarTipo As TiposPoliza
    Private mvarFechaInicio As Date
    Private mvarFechaFin As Date
    Private mvarClave As String = ""
    Private mvarAsegurable As Double = 0.0#
    Private mvarCapas() As Capa


    ''' <summary>
    ''' Proporciona la capa máxima de la póliza
    ''' </summary>
    ''' <value>Una capa</value>
    ReadOnly Property UltimaCapa() As Capa
        Get
            ' NumCapas is the upper bound, so this is the top layer. If no layer has been added,
            ' it is the base slot 0.
            Dim maxCapa As Int32
            maxCapa = NumCapas
            Return mvarCapas(maxCapa)
        End Get
    End Property

    Public Function SuperClon() As CabezaPoliza
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Of CabezaPoliza)(Me)
    End Function


	''' <summary>
	''' Graba los atributos de un cabeza de póliza en archivo o mediante streams.
	''' </summary>
	''' <param name="bw">Objeto de tipo BinaryWriter (serialización binaria)</param>
	Public Sub EscribeBinario(ByVal bw As System.IO.BinaryWriter)
		' The field order here is the file format. LeeBinario reads the same order, so both must
		' change together. Ramo and slot 0 are never written.
		With bw
			.Write(mvarCumulo)
			.Write(mvarNumEdificios)
			.Write(mvarEdificioInicial)
			' CByte throws OverflowException if a TiposPoliza value falls outside 0 to 255.
			.Write(CByte(mvarTipo))
            ' Dates travel as strings, so FechaToString and StringToDate must keep the same
            ' format.
            .Write(CHerramientas.FechaToString(mvarFechaInicio))
            .Write(CHerramientas.FechaToString(mvarFechaFin))
			.Write(mvarClave)
			.Write(mvarAsegurable)
			.Write(NumCapas)
			For i As Int32 = 1 To NumCapas
                mvarCapas(i).EscribeBinario(bw)
			Next i
		End With
	End Sub

	''' <summary>
	''' Función para devolver un CabezaPoliza desde archivo o mediante streams.
	''' </summary>
	''' <param name="br">Objeto de tipo BinaryReader (deserialización binaria)</param>
	''' <returns>Un CabezaPoliza</returns>
	Public Shared Function LeeBinario(ByVal br As System.IO.BinaryReader) As CabezaPoliza
		' Lee los atributos en ese mismo orden.
		With br
            ' The constructor's arguments only fill a placeholder. The type is overwritten below
            ' and the layer array is replaced by the ReDim. Ramo is not in the stream, so a loaded
            ' policy has an empty Ramo.
            Dim tmpCabezaPoliza As New CabezaPoliza(TiposPoliza.Independientes, "", "", False)
			tmpCabezaPoliza.mvarCumulo = .ReadBoolean()
			tmpCabezaPoliza.mvarNumEdificios = .ReadInt32()
            tmpCabezaPoliza.mvarEdificioInicial = .ReadInt32()
			tmpCabezaPoliza.mvarTipo = CType(.ReadByte(), TiposPoliza)

            tmpCabezaPoliza.mvarFechaInicio = CHerramientas.StringToDate(.ReadString())
            tmpCabezaPoliza.mvarFechaFin = CHerramientas.StringToDate(.ReadString())
            tmpCabezaPoliza.mvarClave = .ReadString()
            tmpCabezaPoliza.mvarAsegurable = .ReadDouble()
            Dim nC As Int32 = .ReadInt32()
            If nC < 0 Then
                Throw New System.IO.InvalidDataException()
            End If
            ' Only seekable streams have a Length to compare against. On other streams a short
            ' input fails later with EndOfStreamException from the Double reads.
            If .BaseStream.CanSeek Then
                ' Cada capa ocupa cuatro valores Double en el flujo.
                Dim bytesPorCapa As Long = 4L * 8L
                Dim restantes As Long = .BaseStream.Length - .BaseStream.Position
                ' CLng keeps nC times 32 from overflowing Int32. The check runs before the ReDim,
                ' so an oversized count is rejected without allocating. For example, 3 layers need
                ' 96 bytes.
                If CLng(nC) * bytesPorCapa > restantes Then
                    Throw New System.IO.EndOfStreamException()
                End If
            End If
			' Slot 0 is not in the stream. ReDim leaves it as a default Capa with Limite 0, the
			' same base bound the constructor sets. Layers read here have no NumeroCapa.
			ReDim tmpCabezaPoliza.mvarCapas(nC)
			For i As Int32 = 1 To nC
                tmpCabezaPoliza.mvarCapas(i) = Capa.LeeBinario(br)
			Next i
			Return tmpCabezaPoliza
		End With
	End Function

    ''' <summary>
    ''' Constructor de la clase para los objetos Capas
    ''' </summary>
    ''' <param name="tipo">El tipo de póliza (Independientes, Semi-agrupadas, Agrupadas)</param>
    Public Sub New(ByVal tipo As TiposPoliza, ByVal clave As String, ByVal Ramo As String, ByVal EsCumulo As Boolean)
        ' inicializa el vector que va a contener las capas 
        ' y establece por defecto la capa minima en 0 (inicial)
        mvarRamo = Ramo
        mvarTipo = tipo

        ' Independientes starts with one layer (NumCapas = 1). The grouped types start with none
        ' and receive theirs through AgregaCapa.
        If tipo = TiposPoliza.Independientes Then
            ReDim mvarCapas(1)
        Else
            ReDim mvarCapas(0)
        End If

        ' Slot 0 is not a layer but the lower bound of layer 1. AnchoCapa and the net-loss walks
        ' read its Limite as the start of the first range.
        mvarCapas(0).Limite = 0.0#

        Me.mvarCumulo = EsCumulo
        Me.mvarClave = clave


        Me.mvarAsegurable = 0.0#
    End Sub
    ReadOnly Property Ramo() As String
        Get
            Return mvarRamo
        End Get
    End Property

    ReadOnly Property Clave() As String
        Get
            Return mvarClave
        End Get 
    End Property

	ReadOnly Property EsCumulo() As Boolean
		Get
            Return mvarCumulo
        End Get
	End Property

    Sub SetFechas(ByVal InicioVigencia As Date, ByVal FinVigencia As Date)
        Me.mvarFechaInicio = InicioVigencia
        Me.mvarFechaFin = FinVigencia
    End Sub
	ReadOnly Property FechInicio() As Date
		Get
			Return Me.mvarFechaInicio
		End Get
	End Property
	ReadOnly Property FechaFin() As Date
		Get
			Return Me.mvarFechaFin
		End Get
    End Property

	''' <summary>
	''' Correspondencia de cabeza de póliza con número de edificio.
	''' </summary>
	''' <param name="numEdificio">Edificio a añadir en la cabeza de la póliza</param>
	Public Sub AgregaEdificio(ByVal numEdificio As Int32, ByVal ValorAsegurable As Double)

		' The first call is detected by the initial -1 and fixes the starting building. Later
		' calls only count buildings and add value, ignoring numEdificio. EdificioFinal therefore
		' assumes consecutive numbers: start 10 with 3 buildings gives 12.
		If Me.mvarEdificioInicial < 0 Then
            Me.mvarEdificioInicial = numEdificio
            Me.mvarNumEdificios = 1
            Me.mvarAsegurable = ValorAsegurable


        Else
			Me.mvarNumEdificios += 1
            Me.mvarAsegurable += ValorAsegurable
        End If
    End Sub

    Public Sub EliminaEdificio(ByVal ValorAsegurable As Double)
        If Me.Numedificios < 0 Then Exit Sub
        ' EdificioInicial is not reset here, so after the count reaches 0 a new AgregaEdificio
        ' continues from the old start.
        Me.mvarNumEdificios -= 1
        Me.mvarAsegurable -= ValorAsegurable
    End Sub

    ''' <summary>
    ''' Número de capas que configuran una póliza.
    ''' </summary>
    ReadOnly Property NumCapas() As Int32
        Get
            If mvarCapas Is Nothing Then
                Return 0
            Else
                ' UBound leaves slot 0 out of the count. An upper bound of 3 means the base plus
                ' layers 1 to 3.
                Return UBound(mvarCapas)
            End If
        End Get
    End Property

    Property Tipo() As TiposPoliza
        Get
            Return mvarTipo
        End Get
        Set(ByVal value As TiposPoliza)
            mvarTipo = value
        End Set
    End Property

    ReadOnly Property Numedificios() As Int32
        Get
            Return mvarNumEdificios
        End Get
    End Property
    ReadOnly Property EdificioInicial() As Int32
        Get
            Return mvarEdificioInicial
        End Get
    End Property
    ReadOnly Property EdificioFinal() As Int32
        Get
            Return mvarEdificioInicial + Me.mvarNumEdificios - 1
        End Get
    End Property
    ReadOnly Property ValorIndemnizableARetencionDePoliza() As Double

        Get

            ' For grouped types this is the insurer's net share of a loss reaching the top limit.
            ' Independientes and any other type yield 0.
            Select Case Me.Tipo

                Case TiposPoliza.Independientes
                    Return 0.0#


                Case TiposPoliza.SemiAgrupadas, TiposPoliza.Agrupadas

                    Return BrutaANeta(Me(Me.NumCapas).Limite, QuienPaga.Asegurador)

            End Select
        End Get

    End Property
    ReadOnly Property ValorIndemnizableBrutoDePoliza() As Double

        Get

            Select Case Me.Tipo

                Case TiposPoliza.Independientes
                    Return 0.0#


                Case TiposPoliza.SemiAgrupadas, TiposPoliza.Agrupadas

                    Return BrutaANetaSinRetencion(Me(Me.NumCapas).Limite, QuienPaga.Asegurador)

            End Select
        End Get

    End Property

    ReadOnly Property ValorAsegurablePoliza() As Double
        Get
            Return Me.mvarAsegurable
        End Get
    End Property
    ReadOnly Property FactorRetenidoPoliza() As Double

        Get
            ' This guards against division by zero when no insurable value has been added, and
            ' caps the result at 1: a retained 150 on an insurable 100 gives 1.
            If Me.mvarAsegurable > 0 Then
                Return Math.Min(Me.ValorIndemnizableARetencionDePoliza / Me.mvarAsegurable, 1.0#)
            Else
                Return 0
            End If
        End Get

    End Property

#Region "capas"

	''' <summary>
	''' Indizador que da acceso a la matriz de capas
	''' </summary>
	''' <param name="index">Índice de capa a recuperar del contenedor. No puede ser negativo y no puede superior al número de capas actual.</param>
	''' <returns>Una capa</returns>
	''' <remarks>
	''' Si no existe la capa indizada, en lugar de generar un error, se 
	''' devuelve una capa en blanco.
	''' </remarks>
    Default Public Property Capas(ByVal index As Int32) As Capa
        Get
            ' Capa is a Structure, so Nothing here is a default layer with zero values. The value
            ' returned is a copy, and changing its fields does not change the policy.
            If index < 0 Or index > NumCapas Then
                Return Nothing
            Else
                Return mvarCapas(index)
            End If
        End Get
        Set(ByVal Value As Capa)
            If index < 0 Or index > NumCapas Then
                mvarCapas(index) = Nothing
            Else
                mvarCapas(index) = Value
            End If
        End Set

	End Property

#Region "Layer-derived properties"

	''' <summary>
	''' Proporciona el ancho de la capa a partir de la indizada.
	''' </summary>
	''' <param name="index">Indice de capa para calcular el ancho de la capa correspondiente</param>
	''' <value>El límite de la capa menos el límite de la capa anterior</value>
	ReadOnly Property AnchoCapa(ByVal index As Int32) As Double
		Get
            ' Valid only for index 1 to NumCapas, because it reads the slot below. Limits 100 and
            ' 250 give a width of 150.
            Return mvarCapas(index).Limite - mvarCapas(index - 1).Limite
		End Get
	End Property
	''' <summary>
	''' Proporciona la "Rate on Line" de una capa a partir del indizador de la capa.
	''' </summary>
	''' <param name="indexCapa">Indice de capa para calcular el ancho de la capa correspondiente</param>
	''' <value>El cociente de la prima entre el ancho de la capa</value>
	ReadOnly Property ROL(ByVal indexCapa As Int32) As Double
		Get
			' A width of zero or less gives 0 instead of a division. A premium of 15 on a width of
			' 150 gives 0.1.
			If Me.AnchoCapa(indexCapa) > 0.0# Then
				Return Me.Capas(indexCapa).Prima / Me.AnchoCapa(indexCapa)
			Else
				Return 0
			End If
		End Get
	End Property
	''' <summary>
	''' Obtiene el límite de la última capa en la que la siniestralidad 
	''' bruta no produce ninguna indemnización a cargo del asegurador. 
	''' Se aplica cuando hay Capa0 (Deducibles) con importe mayor que cero.
	''' </summary>
	''' <value>El límite crítico que anula la pérdida bruta del asegurador.</value>
	ReadOnly Property PBrutaCritica() As Double
		Get
			Dim PBruta As Double

			' Lower bounds are scanned from the top layer down; the lower bound of layer n is the
			' limit of slot n - 1. The highest bound at which the insurer still pays nothing is
			' returned, or the default 0 if none matches.
			For n As Int32 = NumCapas To 1 Step -1
                PBruta = mvarCapas(n - 1).Limite
                If Me.BrutaANeta(PBruta, QuienPaga.Asegurador) <= 0 Then Return PBruta
            Next
		End Get
	End Property

	''' <summary>
	''' Elimina una capa por su indizador
	''' </summary>
	''' <param name="indexCapa">Índice de capa a eliminar del contenedor.</param>
	Public Sub EliminaCapa(ByVal indexCapa As Int32)
		' indexCapa puede estar entre 1 y NumCapas
		If indexCapa <= 0 Or indexCapa > NumCapas Then Exit Sub

		Try

			' The copy has one slot fewer. mvarCapas is replaced only once the copy is complete,
			' so NumCapas still reads the old array inside the loops, and an exception caught
			' below leaves the layers as they were.
			Dim nuevaCapa(NumCapas - 1) As Capa
			For i As Int32 = 0 To indexCapa - 1
				nuevaCapa(i) = mvarCapas(i)
			Next
			' eliminar la última capa.
			If indexCapa = NumCapas Then
				' Removing the top layer only truncates the array. The layer below keeps its own
				' limit, so the policy's top limit drops.
				mvarCapas = nuevaCapa
			Else
				' eliminar alguna capa intermedia.
				nuevaCapa(indexCapa - 1).Limite = mvarCapas(indexCapa).Limite
				' The layer below the removed one has just taken over its upper limit, so the
				' ranges stay contiguous. Example: limits 0, 100, 250, 400 with layer 2 removed
				' become 0, 250, 400.
				For i As Int32 = (indexCapa + 1) To NumCapas
					nuevaCapa(i - 1) = mvarCapas(i)
				Next

				' eliminar la capa0.
				If indexCapa = 1 Then nuevaCapa(0).Limite = 0.0#
				' When layer 1 is removed, slot 0 got its limit and was then reset to 0. The base
				' bound therefore stays at 0, and the former layer 2 now starts from 0.
				mvarCapas = nuevaCapa
			End If

		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Añadido incremental de una capa al final del vector de capas. Debe existir previamente una Capa0.
	''' </summary>
	''' <param name="newCapa">Capa a añadir en el contenedor.</param>
	Public Sub AgregaCapa(ByVal newCapa As Capa)
		Dim newUB As Int32 = Me.NumCapas + 1

        ReDim Preserve mvarCapas(newUB)

        Me.mvarCapas(newUB) = newCapa
	End Sub

	''' <summary>
	''' Actualiza el valor de una capa en posición determinada por su indexador.
	''' </summary>
	''' <param name="IndiceCapa">Indice de la capa a actualizar.</param>
	''' <param name="capaTmp">Capa con los valores a calcular y asignar.</param>
	Public Sub AgregaCapaPorIndice(ByVal IndiceCapa As Int32, ByVal capaTmp As Capa)
		' Overwrites the slot without shifting or growing the array, so IndiceCapa must already
		' lie between 0 and NumCapas.
		Me.mvarCapas(IndiceCapa) = capaTmp
	End Sub
	''' <summary>
	''' Actualiza, por adición, los valores de prima asignados a cada capa.
	''' </summary>
	''' <param name="nuevaContribucion">Vector de primas a aplicar en cada capa del contenedor.</param>
	Public Sub AgregaPrimasPorCapa(ByVal nuevaContribucion() As Double)
		' Entries match by layer number, so element 0 is ignored and the array needs an upper
		' bound of at least NumCapas. Values add to the current premium; BlanqueaPrimasPorCapa
		' sets them back to zero.
		For n As Int32 = 1 To NumCapas
            Me.mvarCapas(n).Prima += nuevaContribucion(n)
        Next
	End Sub
	''' <summary>
	''' Blanquea todos los valores de prima asignados a las capas del contenedor.
	''' </summary>
    Public Sub BlanqueaPrimasPorCapa()
        Dim nC As Int32 = Me.NumCapas
        For n As Int32 = 1 To nC
            Me.mvarCapas(n).Prima = 0.0#
        Next

    End Sub

    Public Function Valida(ByVal TipoPoliza As TiposPoliza) As ArrayList
        Dim retVal As New ArrayList
        Dim nC As Int32
        Dim ArrayMessages As ArrayList
        Dim Descripcion As String

        ' Independientes is never validated, whatever TipoPoliza is passed. Per-layer checks use
        ' the policy's own Tipo, while the ordering checks below use the argument.
        If Me.Tipo = TiposPoliza.Independientes Then Return retVal

        nC = Me.NumCapas
        For n As Int32 = 1 To nC

            ArrayMessages = Me.mvarCapas(n).ValidaCapa(Me.Tipo)

            For Each Descripcion In ArrayMessages
                retVal.Add(Descripcion)
            Next

        Next
        For n As Int32 = 2 To nC
            Select Case TipoPoliza
                Case TiposPoliza.Agrupadas
                    ' Layer 2 may equal the limit of layer 1. From layer 3 on, each limit must be
                    ' strictly higher than the one below.
                    If n = 2 Then
                        ' La primera capa no se cuenta bajo el mismo criterio que en el tipo independiente, en lugar de ello se compara Capa n con Capa n-1
                        If Me.mvarCapas(n).Limite < Me.mvarCapas(n - 1).Limite Then retVal.Add(String.Format(
                                                                                       My.Resources.Idioma.DeducibleNoMayor,
                                                                                       Me.mvarCapas(n - 1).NumeroCapa))
                    ElseIf n > 2 Then
                        If Me.mvarCapas(n).Limite <= Me.mvarCapas(n - 1).Limite Then retVal.Add(String.Format(
                                                                                    My.Resources.Idioma.ElLimiteCapa0EsMenorIgualQueLimiteCapa1,
                                                                                    Me.mvarCapas(n).NumeroCapa,
                                                                                    Me.mvarCapas(n - 1).NumeroCapa))
                    End If

                Case TiposPoliza.SemiAgrupadas
                    If Me.mvarCapas(n).Limite <= Me.mvarCapas(n - 1).Limite And n >= 2 Then retVal.Add(String.Format(
                                                                                                My.Resources.Idioma.ElLimiteCapa0EsMenorIgualQueLimiteCapa1,
                                                                                                Me.mvarCapas(n).NumeroCapa,
                                                                                                Me.mvarCapas(n - 1).NumeroCapa))


            End Select
        Next

        Return retVal
    End Function
    Public Function EstanOrdenados(ByVal TipoPoliza As TiposPoliza) As Boolean
        Dim retVal As Boolean
        Dim nC As Int32
        Dim NumberOfCapas As String
        Dim EsperadoNumberOfCapa As String


        ' The result stays False for other types and when no layer after the first is compared, as
        ' with a single layer.
        retVal = False
        Select Case TipoPoliza

            Case TiposPoliza.Agrupadas

                ' Names compare case-insensitively and every layer needs a NumeroCapa. Layer 1
                ' must be exactly DEDUCIBLE, CAPA0 or CAPA 0. Then layer n must read CAPA followed
                ' by n - 1 once spaces are removed, so "Capa 2" in position 3 passes.
                If (Me.mvarCapas(1).NumeroCapa.ToUpper = "DEDUCIBLE" Or _
                    Me.mvarCapas(1).NumeroCapa.ToUpper = "CAPA0" Or _
                    Me.mvarCapas(1).NumeroCapa.ToUpper = "CAPA 0") Then

                    nC = Me.NumCapas
                    For n As Int32 = 2 To nC

                        NumberOfCapas = Me.mvarCapas(n).NumeroCapa.ToUpper
                        NumberOfCapas = NumberOfCapas.Replace(" ", "")
                        EsperadoNumberOfCapa = "CAPA" + (n - 1).ToString
                        If NumberOfCapas = EsperadoNumberOfCapa Then
                            retVal = True
                        Else
                            retVal = False
                            Return retVal
                        End If
                    Next

                Else
                    Return False
                End If

            Case TiposPoliza.SemiAgrupadas
                nC = Me.NumCapas
                For n As Int32 = 1 To nC
                    NumberOfCapas = Me.mvarCapas(n).NumeroCapa.ToUpper
                    NumberOfCapas = NumberOfCapas.Replace(" ", "")
                    EsperadoNumberOfCapa = "CAPA" + n.ToString
                    If NumberOfCapas = EsperadoNumberOfCapa Then
                        retVal = True
                    Else
                        retVal = False
                        Return retVal
                    End If
                Next


        End Select

        Return retVal

    End Function

    Public Sub OrdenaCapas(ByVal TipoPoliza As TiposPoliza, ByRef Arreglo As ArrayList)
        Dim EsperadoNumberOfCapa As String = Nothing
        Dim Mensaje As ArrayList = Nothing
        Dim Manual As Int32 = 1
        Dim Encontrada As Boolean = False
        Dim Monitor As Capa = Nothing

        If TipoPoliza = TiposPoliza.Agrupadas Then

            ' Only the first layer whose name contains a deductible marker moves to position 1.
            ' This is a substring test, unlike the exact test in EstanOrdenados.
            For i As Int32 = 1 To Me.NumCapas

                If mvarCapas(i).NumeroCapa.ToUpper.Contains("DEDUCIBLE") Or _
                   mvarCapas(i).NumeroCapa.ToUpper.Contains("CAPA0") Or _
                   mvarCapas(i).NumeroCapa.ToUpper.Contains("CAPA 0") Then

                    Monitor = mvarCapas(i)
                    mvarCapas(i) = mvarCapas(Manual)
                    mvarCapas(Manual) = Monitor
                    Encontrada = True
                    Exit For
                End If
            Next

            If Not (Encontrada) Then
                Arreglo.Add(My.Resources.Idioma.SinDeducible)
            Else

                Manual += 1
                Encontrada = False

                Do While Manual <= Me.NumCapas
                    ' Each position from 2 takes the first layer, searching from position 2, whose
                    ' name contains the position minus one as a substring, so "Capa10" also
                    ' matches 1. Whole layers are swapped, limits included.
                    For j As Int32 = 2 To Me.NumCapas

                        If mvarCapas(j).NumeroCapa.Contains((Manual - 1).ToString) Then
                            Monitor = mvarCapas(j)
                            mvarCapas(j) = mvarCapas(Manual)
                            mvarCapas(Manual) = Monitor
                            Manual += 1
                            Encontrada = True
                            Exit For
                        End If
                    Next
                    ' The first missing number stops the sort with a message in Arreglo, which
                    ' must not be Nothing, and leaves the layers partly reordered.
                    If Not (Encontrada) Then

                        Arreglo.Add(String.Format(My.Resources.Idioma.SinConsecutivo, ("Capa" + (Manual - 1).ToString), "Capa" + Manual.ToString))
                        Exit Sub
                    End If
                    Encontrada = False
                Loop
            End If

        ElseIf TipoPoliza = TiposPoliza.SemiAgrupadas Then

            Manual = 1

            Do While Manual <= Me.NumCapas
                For j As Int32 = 1 To Me.NumCapas

                    ' Here position n takes the first layer, searching from 1, whose name contains
                    ' n.
                    If mvarCapas(j).NumeroCapa.Contains(Manual.ToString) Then
                        Monitor = mvarCapas(j)
                        mvarCapas(j) = mvarCapas(Manual)
                        mvarCapas(Manual) = Monitor
                        Manual += 1
                        Encontrada = True
                        Exit For
                    End If
                Next
                If Not (Encontrada) Then
                    Arreglo.Add(String.Format(My.Resources.Idioma.SinConsecutivo, ("Capa" + (Manual - 1).ToString), "Capa" + Manual.ToString))
                    Exit Sub
                End If
                Encontrada = False
            Loop


        End If


    End Sub

#End Region

#End Region

	''' <summary>
	''' Función que determina las indemnizaciones netas a cargo del asegurador en función del
	''' límite de indemnización del que se disponga. Para el caso de coaseguro al 5%, devuelve el 95% de la
	''' pérdida hasta la retención de póliza, si ésta está por debajo de las primas cedidas. En
	''' otro caso, devuelve el 100% de pérdida bruta aplicada en el intervalo retenido.
	''' Para múltiples capas, suma las posibles indemnizaciones netas a cargo del asegurador.
	'''
	'''    P bruta
	'''       ^                                  . Neta reaseguro
	'''       |                            . Neta asegurador
	'''       |                     .  Neta cliente 
	'''       +--------------------+-------------------->
	'''        LimA               LimX            LimB
	'''
	''' </summary>
    Public Function BrutaANeta(ByVal Pbruta As Double, ByVal paraQuien As QuienPaga) As Double

        ' With no layers there is nothing to split, so every payer gets the gross loss unchanged.
        If Me.NumCapas <= 0 Then Return Pbruta

        Dim FactorAsignado() As Double
		Dim nC As Int32
		Dim Pb1 As Double

        ReDim FactorAsignado(Me.NumCapas)

        nC = Me.NumCapas
        ' For each layer the three payer factors add up to 1. The client takes the coinsurance
        ' share, and the rest is split between insurer and reinsurer by the retention percentage.
        ' Any other QuienPaga value leaves the factor at 0.
        For n As Int32 = 1 To nC
            ' coase * pbruta + (1-coase)*ret*pbruta + ((1-coase)*(1-ret)*pbruta*cubierto

            Select Case paraQuien
                Case QuienPaga.Cliente : FactorAsignado(n) = Me.Capas(n).Coaseguro / 100.0#
                Case QuienPaga.Asegurador : FactorAsignado(n) = (1.0# - Me.Capas(n).Coaseguro / 100.0#) * Me.Capas(n).Retencion / 100.0#
                Case QuienPaga.ReAsegurador : FactorAsignado(n) = (1.0# - Me.Capas(n).Coaseguro / 100.0#) * (1.0# - Me.Capas(n).Retencion / 100.0#)
            End Select

        Next

		' The loss is capped at the top limit, so any excess above it goes to no payer. Example:
		' layers 0-100 (coinsurance 10, retention 50) and 100-300 (coinsurance 0, retention 20)
		' with a loss of 200 give the insurer 100*0.9*0.5 + 100*0.2 = 65, the client 10 and the
		' reinsurer 125, which sum to 200.
		Pb1 = Math.Min(Me.Capas(nC).Limite, Pbruta)
        BrutaANeta = 0.0#
        nC = Me.NumCapas
        ' Layers wholly below the loss add their full width. The layer holding the loss adds only
        ' the part up to it, and Exit Function returns the running total.
        For n As Int32 = 1 To nC
            If Pb1 <= Me.Capas(n).Limite Then
                BrutaANeta += (Pb1 - Me.Capas(n - 1).Limite) * FactorAsignado(n)
                Exit Function
            Else
                BrutaANeta += (Me.Capas(n).Limite - Me.Capas(n - 1).Limite) * FactorAsignado(n)
            End If
        Next n

	End Function

    ''' <summary>
    ''' This is the same walk as BrutaANeta but ignores retention. Insurer and reinsurer both get 1
    ''' minus coinsurance, so they return the same value. With the layers of the BrutaANeta example
    ''' and a loss of 200, the insurer gets 100*0.9 + 100 = 190.
    ''' </summary>
    Public Function BrutaANetaSinRetencion(ByVal Pbruta As Double, ByVal paraQuien As QuienPaga) As Double

		If Me.NumCapas <= 0 Then Return Pbruta

		Dim FactorAsignado() As Double
		Dim nC As Int32
		Dim Pb1 As Double

		ReDim FactorAsignado(Me.NumCapas)

		nC = Me.NumCapas
		For n As Int32 = 1 To nC
            ' coase * pbruta + (1-coase)*ret*pbruta + ((1-coase)*(1-ret)*pbruta*cubierto

            Select Case paraQuien
                Case QuienPaga.Cliente : FactorAsignado(n) = Me.Capas(n).Coaseguro / 100.0#
                Case QuienPaga.Asegurador : FactorAsignado(n) = 1.0# - Me.Capas(n).Coaseguro / 100.0#
                Case QuienPaga.ReAsegurador : FactorAsignado(n) = 1.0# - Me.Capas(n).Coaseguro / 100.0#
            End Select

        Next

		Pb1 = Math.Min(Me.Capas(nC).Limite, Pbruta)
		BrutaANetaSinRetencion = 0.0#
		nC = Me.NumCapas
		For n As Int32 = 1 To nC
			If Pb1 <= Me.Capas(n).Limite Then
				BrutaANetaSinRetencion += (Pb1 - Me.Capas(n - 1).Limite) * FactorAsignado(n)
				Exit Function
			Else
				BrutaANetaSinRetencion += (Me.Capas(n).Limite - Me.Capas(n - 1).Limite) * FactorAsignado(n)
			End If
		Next n

	End Function

End Class
