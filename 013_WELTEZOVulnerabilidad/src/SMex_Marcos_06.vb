''' -----------------------------------------------------------------------------
''' Project	 : R
''' Class	 : SMex_Marcos_06
''' 
''' -----------------------------------------------------------------------------
<Serializable()> _
Public Class SMex_Marcos_06
	Implements R.ClasesVarias.IVul


	''' <summary>
	''' Vmax feeds PerdidaRelativa twice: its square root widens the derived contents and slot 4
	''' variables, and its raw value goes to the human-loss calculation; a negative value gives NaN
	''' from Math.Sqrt.
	''' </summary>
	Private mvar_Vmax As Double

	Private mvar_D0 As Double

	''' <summary>
	''' Looked up by the construction period code PC, so every code PeriodoConstruccion_Mexico can
	''' return needs an element here; buildings with short columns never read it.
	''' </summary>
	Private mvar_Gbar() As Double

	Private mvar_Etha As Double

	Private mvar_alpha As Double

	''' <summary>
	''' Two heights looked up by h, which is 1 or 2 after CreaInstancia.
	''' </summary>
	Private mvar_h_entrepiso() As Single


	''' <summary>
	''' Looked up by the stored floor count in PerdidaRelativa and passed to LimitePisos as the
	''' first step of CreaInstancia, so it needs an entry for every floor count a building can have.
	''' </summary>
	Private mvar_B1B2() As Double


	Private mvar_b As Single

	Private mvar_a As Single

	Private mvar_Fatalidad As Single

	Private mvar_Atrapados As Single

	Private mvar_DescripEspañol As String

	Private mvar_DescripIngles As String

	Private mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica

	''' <summary>
	''' Year that drives the period choices: construction year, replaced by the reinforcement year
	''' for reinforced buildings.
	''' </summary>
	Private mvarAñoConstruccion As Long

	''' <summary>
	''' mvarPeriodo and mvarFi are handed to PeriodoMexico in CreaInstancia, then read by
	''' PerdidaRelativa and by the Periodo property.
	''' </summary>
	Private mvarPeriodo As Double

	Private mvarFi As Double

	Private mvarCs As Double

	Private mvarPeriodoDeSitio As Double

	''' <summary>
	''' A Byte, so the building's floor count must lie from 0 to 255; it selects the B1B2 entry and
	''' is used by the period, coefficient and contents calculations.
	''' </summary>
	Private mvarNoDePisos As Byte

	Private mvarModificador As Double

	Private mvarZonaDiseñoSismo As String

	''' <summary>
	''' Construction period code that picks the Gbar element and is passed to the eta adjustment and
	''' the seismic coefficient.
	''' </summary>
	Private PC As Integer


  ''' <summary>
  ''' Alpha and Gbar actually used by PerdidaRelativa, set per building in CreaInstancia.
  ''' </summary>
  Private var_alpha As Double
  Private var_Gbar As Double
	''' <summary>
	''' Becomes 1 for a governing year before 1993 and 2 otherwise; picks the interstorey height.
	''' </summary>
	Private h As Integer
  ''' <summary>
  ''' Building use code read by the Cont_ properties and by the contents loss; it holds the value of
  ''' the last building passed to CreaInstancia.
  ''' </summary>
  Private mvarUso As Integer

  Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
    Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
  End Function

  Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
    Get
      Return WELTEZO.HazardGrid.TipoAmenaza.Sismo
    End Get
  End Property

  Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
    Get
      Return "Función del sistema R"
    End Get
  End Property

	''' <summary>
	''' Stores all building-dependent state read later by PerdidaRelativa, Periodo, AlturaEntrepiso
	''' and the Cont_ properties, so it must be called for a building before any of them. Success
	''' returns an empty list; an exception returns a list holding one message, and any fields
	''' already assigned stay changed.
	''' </summary>
	Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia

		Dim ColMens As New System.Collections.ArrayList
    ' The message culture goes through CargarIdioma and is written back, so the error text below
    ' is taken from Mensajes in that culture.
    Dim CultIdioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
		R.ClasesVarias.VulUtilerias.CargarIdioma(CultIdioma)
		My.Resources.Mensajes.Culture = CultIdioma
		Try
			vulParametrica.LimitePisos(Edificio.NoPisos, B1B2)  'Modifica el periodo estructural dependiendo del numero de pisos
			mvarNoDePisos = Edificio.NoPisos              'Para invocación posterior
			mvarUso = Edificio.UsoInmueble

			mvarAñoConstruccion = Edificio.FechaConstruccion
			' A reinforced building uses its reinforcement year: built in 1980 and reinforced in
			' 1995 gives 1995, hence h = 2 and a period code for 1995.
			If Edificio.FueReforzada Then mvarAñoConstruccion = Edificio.FechaRefuerzo

			' Computed before Gbar(PC) and the eta adjustment, which both need it.
			PC = vulParametrica.PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)

      ' With short columns, fixed alpha and Gbar replace the configured ones regardless of period.
      If Edificio.ColumnasCortas = True Then
        var_alpha = 6.5625
        var_Gbar = 0.00333
      Else
        var_alpha = Alpha
        var_Gbar = Gbar(PC)
      End If
			' Needs PC and must precede PeriodoMexico, which takes the adjusted eta.
			Dim eta As Double = vulParametrica.Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)

			If mvarAñoConstruccion < 1993 Then h = 1 Else h = 2

			mvarPeriodoDeSitio = Edificio.PeriodoDeSitio

			mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo
			vulParametrica.PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, eta, mvarPeriodo, mvarFi)

			' CoeficienteSismico reads the governing year from mvarAñoConstruccion directly, so
			' that field must already hold it.
			mvarCs = CoeficienteSismico(Edificio.Coordenadas, Edificio.ZonaDiseñoPorSismo, Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, mvarNoDePisos, Edificio.SobrePeso)
			mvarModificador = vulParametrica.Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion, Edificio.Golpeteo, Edificio.Hundimientos, Edificio.DañosPrevios, Edificio.FueReforzada, Edificio.CamposOpcVacios)
			Return ColMens
		Catch ex As Exception
			' The class does not override ToString, so this adds its type name to the message.
			ColMens.Add(My.Resources.Mensajes.ErrorInstancia & ToString & vbNewLine & ex.Message)
			Return ColMens
		End Try

	End Function

  Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
    Get
      If R.ClasesVarias.VulUtilerias.IdiomaEsp Then
        Return mvar_DescripEspañol
      Else
        Return mvar_DescripIngles
      End If
    End Get
  End Property

  Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
    Get
      ' Each read gives the current time; nothing is stored.
      Return Date.Now
    End Get
  End Property

  Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
    Get
      Return R.ClasesVarias.ID_Pais.Mexico
    End Get
  End Property

  Public Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
    Get
      Return mvar_ParamGraf
    End Get
    Set(ByVal Value As R.ClasesVarias.ClaseGrafica)
      mvar_ParamGraf = Value
    End Set
  End Property

  ''' <summary>
  ''' Returns an array with slots 0 to 5, of which 1 to 5 are set: the DañoSismoMexico result,
  ''' contents, the same object as slot 1, a Beta variable derived from slot 1, and human loss.
  ''' Every slot depends on state from CreaInstancia. Param must have at least two elements because
  ''' Param(0) and Param(1) are read.
  ''' </summary>
  Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa

    Dim Res_PerdidaRelativa(5) As RandomFunctions.VariableAleatoria
		' Takes the interstorey height chosen by h, the effective Gbar and alpha, the B1B2 entry
		' for the floor count and the constant 2.
		Res_PerdidaRelativa(1) = vulParametrica.DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo, mvarNoDePisos, mvarCs, mvarPeriodo, mvarModificador, _
		 mvar_h_entrepiso(h), mvarFi, Vmax, var_Gbar, var_alpha, _
		  B1B2(mvarNoDePisos), 2)


		' When Param(1) is zero contents are derived from slot 1; otherwise Param(0) goes to
		' DañoContenidos.
		If Param(1) = 0.0 Then
			'Si el usuario elige desconocer el daño por contenidos, se estima a partir del daño estructural.
			Res_PerdidaRelativa(2).Llena(Res_PerdidaRelativa(1).Central / 2, Res_PerdidaRelativa(1).Central / 2 * (1 - Res_PerdidaRelativa(1).Central / 2) * 4 * (Math.Sqrt(Vmax)), _
		 0, 1.0, 1.0, RandomFunctions.TipoDistribucion.Beta, False)
		Else
			Res_PerdidaRelativa(2) = vulParametrica.DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
		End If

		'La variable dependiente del estructural puede ser expresada en este caso como pérdida total (Vt)
		Res_PerdidaRelativa(3) = Res_PerdidaRelativa(1)  '(Que es igual al diferencial VdΔ)
		' Same formula as the contents fallback: a central value of 0.5 and Vmax 0.16 give a mean
		' of 0.25 and a second argument of 0.25 × 0.75 × 4 × 0.4 = 0.3, bounded by 0 and 1.
		Res_PerdidaRelativa(4).Llena(Res_PerdidaRelativa(1).Central / 2, Res_PerdidaRelativa(1).Central / 2 * (1 - Res_PerdidaRelativa(1).Central / 2) * 4 * (Math.Sqrt(Vmax)), _
		 0, 1.0, 1.0, RandomFunctions.TipoDistribucion.Beta, False)
		' Only the central value of slot 1 is used here, with the human-loss parameters and the
		' raw mvar_Vmax.
		Res_PerdidaRelativa(5) = vulParametrica.Daño_VidasHumanas(Res_PerdidaRelativa(1).Central, mvar_Atrapados, mvar_Fatalidad, mvar_a, mvar_b, mvar_Vmax)

		Return Res_PerdidaRelativa

  End Function

  ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
    Get
      Return mvarPeriodo
    End Get
  End Property

  ''' <summary>
  ''' Muestra Leyenda Nombre del proyecto.
  ''' </summary>
  Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
    Get
      Return "Sistema R"
    End Get
  End Property

  Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
    Get
      Return R.ClasesVarias.VulFactory.TiposFun.PerdidaRelativa
    End Get
  End Property

	Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
		' Reflects h as set by the last CreaInstancia call.
		AlturaEntrepiso = mvar_h_entrepiso(h)
	End Function

#Region "Propiedades de la función"
	''' Velocidad máxima
	<System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")> _
	Public Property Vmax() As Double
		Get
			Vmax = mvar_Vmax
		End Get
		Set(ByVal Value As Double)
			mvar_Vmax = Value
		End Set
	End Property

	''' Parámetro constante
  <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Parámetro constante")> _
  Public Property D0() As Double
    Get
      D0 = mvar_D0
    End Get
    Set(ByVal Value As Double)
      mvar_D0 = Value
    End Set
  End Property

  ''' Valores que dependen del periodo de construcción
  ''' 1. Costa, 2. M1, 3. M2, 4.M3

  <System.ComponentModel.Category("Parámetros"), _
 System.ComponentModel.Description("Valores que dependen del periodo de construcción")> _
  Public Property Gbar() As Double()
    Get
      Gbar = mvar_Gbar
    End Get
    Set(ByVal Value As Double())
      mvar_Gbar = Value
    End Set
  End Property

  ''' <summary>
  ''' Base eta given to Modificar_Eta_Mexico; the adjusted value lives only inside CreaInstancia.
  ''' </summary>
  <System.ComponentModel.Category("Parámetros")> _
  Public Property Etha() As Double
    Get
      Etha = mvar_Etha
    End Get
    Set(ByVal Value As Double)
      mvar_Etha = Value
    End Set
	End Property

	''' <summary>
	''' Read only when the building does not have short columns.
	''' </summary>
	<System.ComponentModel.Category("Parámetros")> _
	Public Property Alpha() As Double
		Get
			Alpha = mvar_alpha
		End Get
		Set(ByVal Value As Double)
			mvar_alpha = Value
		End Set
	End Property

	''' Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año >= 1993. Unidades en cm
	<System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")> _
	Public Property h_entrepiso() As Single()
		Get
			h_entrepiso = mvar_h_entrepiso
		End Get
		Set(ByVal Value As Single())
			mvar_h_entrepiso = Value
		End Set
	End Property


	''' Corresponden a un Pointeralpha = 2 según el Sistema R. Depende del número de pisos
	<System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Corresponden a un Pointeralpha = 2 según el Sistema R. Depende del número de pisos")> _
	Public Property B1B2() As Double()
		Get
			B1B2 = mvar_B1B2
		End Get
		Set(ByVal Value As Double())
			mvar_B1B2 = Value
		End Set
	End Property


	''' Factor de fatalidad para el cálculo de pérdidas de vidas
  <System.ComponentModel.Category("Parámetros para Pérdida Humana"), _
  System.ComponentModel.Description("Factor de fatalidad para el cálculo de pérdidas de vidas")> _
  Public Property Fatalidad() As Single
    Get
      Fatalidad = mvar_Fatalidad
    End Get
    Set(ByVal Value As Single)
      mvar_Fatalidad = Value
    End Set
  End Property

	''' Factor de atrapados para el cálculo de pérdidas de vidas
  <System.ComponentModel.Category("Parámetros para Pérdida Humana"), _
  System.ComponentModel.Description("Factor de atrapados para el cálculo de pérdidas de vidas")> _
  Public Property Atrapados() As Single
    Get
      Atrapados = mvar_Atrapados
    End Get
    Set(ByVal Value As Single)
      mvar_Atrapados = Value
    End Set
	End Property


	''' Variable para el cálculo de colapso
	<System.ComponentModel.Category("Parámetros para Pérdida Humana"), _
	System.ComponentModel.Description("Variable para el cálculo de colapso")> _
	Public Property a() As Single
		Get
			a = mvar_a
		End Get
		Set(ByVal Value As Single)
			mvar_a = Value
		End Set
	End Property

	''' Variable para el cálculo de colapso
	<System.ComponentModel.Category("Parámetros para Pérdida Humana"), _
	System.ComponentModel.Description("Variable para el cálculo de colapso")> _
	Public Property b() As Single
		Get
			b = mvar_b
		End Get
		Set(ByVal Value As Single)
			mvar_b = Value
		End Set
	End Property
#End Region

#Region "Funciones privadas"
  ''' Cálculo de espectro al sitio y coeficiente sísmico que le corresponde
  Private Function CoeficienteSismico(ByVal Coordenadas As Crisis.Geometry.PointType, _
  ByVal ZonaDiseñoPorSismo As String, _
   ByVal TipoSuelo As Byte, _
   ByVal UsoInmueble As Integer, _
   ByVal PeriodoConstr As Integer, _
   ByVal NoPisos As Integer, _
   ByVal SobrePeso As Boolean) As Double

	' Uses the governing year stored by CreaInstancia in mvarAñoConstruccion instead of taking it
	' as a parameter.
	Dim Cs As Double = vulParametrica.CoeficienteSismicoMexico(Coordenadas, mvarAñoConstruccion, _
		ZonaDiseñoPorSismo, _
	 TipoSuelo, UsoInmueble, PeriodoConstr, SobrePeso)
	' One to five floors raise the coefficient by 1.5, 1.4, 1.3, 1.2 or 1.1; six or more floors
	' leave it unchanged. A base of 0.1 with five floors gives 0.11. CSng rounds each scaled value
	' to single precision before it is stored back as Double.
	Select Case NoPisos
	 Case 1 : Cs = CSng(Cs * 1.5)
	 Case 2 : Cs = CSng(Cs * 1.4)
	 Case 3 : Cs = CSng(Cs * 1.3)
	 Case 4 : Cs = CSng(Cs * 1.2)
	 Case 5 : Cs = CSng(Cs * 1.1)
  End Select
  Return Cs
  End Function
#End Region

	Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
		Get
			Descrip_ESP = mvar_DescripEspañol
		End Get
		Set(ByVal Value As String)
			mvar_DescripEspañol = Value
		End Set
	End Property

	Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
		Get
			Descrip_ING = mvar_DescripIngles
		End Get
		Set(ByVal Value As String)
			mvar_DescripIngles = Value
		End Set
	End Property

	 ''' Proporción del valor comercial del lote que representa
	 ''' los contenidos del inmueble  
  <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), _
  System.ComponentModel.Description("Variable para el cálculo de pérdidas por contenido")> _
  Public ReadOnly Property Cont_p() As Single
    Get
      ' These contents properties read mvarUso, so they show the last building given to
      ' CreaInstancia, or use code 0 before any call.
      Cont_p = vulParametrica.p(mvarUso)
    End Get
  End Property


  ''' Valor máximo del daño que se puede presentar para este uso'
	<System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), _
	System.ComponentModel.Description("Valor máximo del daño que se puede presentar para este uso")> _
	Public ReadOnly Property Cont_dmax() As Single
		Get
			Cont_dmax = vulParametrica.Dmax(mvarUso)
		End Get

	End Property

	''' Uso que le corresponde al edificio seleccionado
  <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), _
  System.ComponentModel.Description("Uso que le corresponde al edificio seleccionado")> _
  Public ReadOnly Property Cont_Uso() As String
    Get
      Cont_Uso = vulParametrica.Nombre(mvarUso)
    End Get
  End Property

	''' Parámetro en función de uso y número de pisos de edificio 
  <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), _
  System.ComponentModel.Description("Parámetro en función de uso y número de pisos de edificio ")> _
  Public ReadOnly Property Cont_Ys() As Single
    Get
      Cont_Ys = vulParametrica.Ys(mvarUso)
    End Get
  End Property
	
End Class
