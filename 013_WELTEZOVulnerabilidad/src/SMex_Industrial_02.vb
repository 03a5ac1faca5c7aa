''' <summary>
''' Rates how a building responds to earthquakes in a parametric loss model, producing loss
''' distributions for a given intensity. CreaInstancia comes first. It takes a DatosEdificio and
''' works out the construction-period index, building period, Fi, amplified seismic coefficient and
''' penalty modifier, storing each in a private field. PerdidaRelativa later combines those with the
''' editable parameters (Vmax, Gbar, Alpha, h_entrepiso, B1B2 and the life-loss factors) to return
''' structural, contents, non-structural and life-loss results. All formulas are shared
''' vulParametrica routines; this class holds state between the two calls and orders the arguments.
''' </summary>
<Serializable()> Public Class SMex_Industrial_02
    Implements R.ClasesVarias.IVul

    Private mvar_Vmax As Double 'Velocidad máxima [m/s]
    Private mvar_D0 As Double ''Parámetro constante
    ''' <summary>
    ''' Looked up at index PC in PerdidaRelativa, so it needs an entry for each period index
    ''' PeriodoConstruccion_Mexico can produce.
    ''' </summary>
    Private mvar_Gbar() As Double = Nothing  'Valores que dependen del periodo de construcción

    Private mvar_Etha As Double 'Variable
    Private mvar_alpha As Double 'Variable
    Private mvar_h_entrepiso As Single 'Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm
    ''' <summary>
    ''' Indexed by floor count in PerdidaRelativa. CreaInstancia first passes it, with that count,
    ''' to LimitePisos.
    ''' </summary>
    Private mvar_B1B2() As Double = Nothing  'Punteros y corresponden a un Pointeralpha = 5 según el Sistema R. Depende del número de pisos

    Private mvar_b As Single 'Variable para el cálculo de colapso
    Private mvar_a As Single 'Variable para el cálculo de colapso
    Private mvar_Fatalidad As Single 'Factor de fatalidad para el cálculo de pérdidas de vidas
    Private mvar_Atrapados As Single 'Factor de atrapados para el cálculo de pérdidas de vidas

    Private mvar_DescripEspañol As String 'copia local
    Private mvar_DescripIngles As String 'copia local
    Private mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica

    ''' <summary>
    ''' Holds the construction year, or the reinforcement year when the building was reinforced.
    ''' </summary>
    Private mvarAñoConstruccion As Long
    ''' <summary>
    ''' Together with mvarFi, set in this class only by the PeriodoMexico call in CreaInstancia, so
    ''' both are zero beforehand.
    ''' </summary>
    Private mvarPeriodo As Double 'S
    Private mvarFi As Double 'Factor para descomponer PGA en SA
    ''' <summary>
    ''' Scaled by 1.3 and rounded through CSng in CreaInstancia, so 0.2 is stored as 0.26 at Single
    ''' precision.
    ''' </summary>
    Private mvarCs As Double
    Private mvarPeriodoDeSitio As Double
    ''' <summary>
    ''' Byte range is 0 to 255, and a floor count beyond it throws during CreaInstancia and is
    ''' reported in its error list.
    ''' </summary>
    Private mvarNoDePisos As Byte
    ''' <summary>
    ''' Total penalty returned by Castigos from the building flags. DañoSismoMexico receives it
    ''' unchanged.
    ''' </summary>
    Private mvarModificador As Double
    Private mvarZonaDiseñoSismo As String
    ''' <summary>
    ''' Period index used by Modificar_Eta_Mexico and CoeficienteSismicoMexico and as the Gbar index
    ''' in PerdidaRelativa.
    ''' </summary>
    Private PC As Integer
    ''' <summary>
    ''' Use code read by DañoContenidos and the Cont_ properties. It is 0 before CreaInstancia.
    ''' </summary>
    Private mvarUso As Integer

    Public Sub New()
    End Sub

    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public ReadOnly Property Amenaza() As HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Return HazardGrid.TipoAmenaza.Sismo
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Función del sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Must run before PerdidaRelativa. An empty list means success, and one message means a step
    ''' threw. Fields assigned before the failure are not rolled back.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim Errores As New ArrayList

        ' The culture goes through CargarIdioma and back into the resource class, so messages in
        ' the Catch use the culture that call leaves.
        Dim _Culture As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        R.ClasesVarias.VulUtilerias.CargarIdioma(_Culture)
        My.Resources.Mensajes.Culture = _Culture

        ' The floor check against B1B2 comes first because later code indexes B1B2 by floor count.
        ' Exceptions from any step reach the Catch.
        Try
            'Verifica que el número de pisos dados no estén fuera del rango del punteroalpha = 5
            Call WELTEZO.Vulnerabilidad.vulParametrica.LimitePisos(Edificio.NoPisos, B1B2)

            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble

            'Año de construcción
            mvarAñoConstruccion = Edificio.FechaConstruccion
            ' With reinforcement, the later year drives PC, the seismic coefficient and all
            ' derived values.
            If Edificio.FueReforzada Then mvarAñoConstruccion = Edificio.FechaRefuerzo

            'Periodo de construcción que le corresponde al edificio seleccionado
            PC = WELTEZO.Vulnerabilidad.vulParametrica.PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)

            'Obtiene el valor de etha modificado dependiendo las carcterísticas del edificio
            Dim nEtha As Double = WELTEZO.Vulnerabilidad.vulParametrica.Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)

            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio
            ' Site period and zone are stored before PeriodoMexico, which reads them and takes
            ' mvarPeriodo and mvarFi as its final two arguments. DañoSismoMexico reads them again
            ' later.
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo

            'Obtiene el periodo del edificio seleccionado con esta función
            Call WELTEZO.Vulnerabilidad.vulParametrica.PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, nEtha, mvarPeriodo, mvarFi)

            'Obtiene el coeficiente sísmico actualizado
            mvarCs = WELTEZO.Vulnerabilidad.vulParametrica.CoeficienteSismicoMexico(Edificio.Coordenadas, mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo, Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, Edificio.SobrePeso)

            'Introduce Cs el factor por irregularidad junto con el Alpha1.76 de ATC13
            mvarCs = CSng(mvarCs * 1.3)

            'Obtiene el modificador total dependiendo de las caracterísitcas del edificio
            mvarModificador = WELTEZO.Vulnerabilidad.vulParametrica.Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion, Edificio.Golpeteo, Edificio.Hundimientos, Edificio.DañosPrevios, Edificio.FueReforzada, Edificio.CamposOpcVacios)

            Return Errores
        Catch ex As Exception
            'Error
            Errores.Add(My.Resources.Mensajes.ErrorInstancia & ToString() & vbCrLf & ex.Message)
            ' Holds the resource prefix, this type's ToString and the exception message, so a
            ' non-empty list signals failure.
            Return Errores
        End Try

    End Function

    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            ' Chooses the text on every read from the shared IdiomaEsp flag. An unset description
            ' is Nothing.
            If R.ClasesVarias.VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            ' Returns the current time at each read rather than a stored value.
            Return DateTime.Now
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
        Set(ByVal value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' Fills slots 1 to 5 with structural, contents, non-structural, non-structural contents and
    ''' life-loss results. Param must have at least two elements: Param(1) picks the contents model
    ''' and Param(0) goes to DañoContenidos.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        ' Six slots, 0 to 5, and slot 0 is never filled. The structural call indexes Gbar(PC) and
        ' B1B2(mvarNoDePisos) directly, so arrays that are too short throw
        ' IndexOutOfRangeException.
        Dim Pérdida_Relativa(5) As WELTEZO.RandomFunctions.VariableAleatoria

        'Daño Estructural
        Pérdida_Relativa(1) = WELTEZO.Vulnerabilidad.vulParametrica.DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo, mvarNoDePisos, mvarCs, mvarPeriodo, mvarModificador, Me.mvar_h_entrepiso, mvarFi, Me.Vmax, Me.Gbar(PC), Me.mvar_alpha, Me.B1B2(mvarNoDePisos), 2)

        'Daño Contenido
        If Param(1) = 0 Then
            'Estos valores se obtienen a través de una regresión 
            Pérdida_Relativa(2).Llena(Pérdida_Relativa(1).Central / 2.0, Pérdida_Relativa(1).Central / 2.0 * (1 - Pérdida_Relativa(1).Central / 2.0) * 4 * Math.Sqrt(Me.Vmax), 0, 1, 1, WELTEZO.RandomFunctions.TipoDistribucion.Beta, False)
        Else
            ' Runs for any nonzero Param(1). Zero uses the Beta on [0,1] above, whose mean m is
            ' half the structural central value and whose spread is m(1−m)·4·√Vmax. For example,
            ' central 0.6 gives m 0.3, then 0.3·0.7·4 = 0.84, and Vmax 9 makes the spread 2.52.
            Pérdida_Relativa(2) = WELTEZO.Vulnerabilidad.vulParametrica.DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If

        'Daño a No Estructurales
        Pérdida_Relativa(3) = Pérdida_Relativa(1)

        'Daño No Estructural - Contenido
        Pérdida_Relativa(4).Llena(Pérdida_Relativa(1).Central / 2.0, Pérdida_Relativa(1).Central / 2.0 * (1 - Pérdida_Relativa(1).Central / 2.0) * 4 * Math.Sqrt(Me.Vmax), 0, 1, 1, WELTEZO.RandomFunctions.TipoDistribucion.Beta, False)

        'Daño a vidas humanas
        Pérdida_Relativa(5) = WELTEZO.Vulnerabilidad.vulParametrica.Daño_VidasHumanas(Pérdida_Relativa(1).Central, mvar_Atrapados, mvar_Fatalidad, mvar_a, mvar_b, mvar_Vmax)

        ' Slot 3 copies slot 1, and slot 4 repeats the zero-branch Beta. Slot 5 comes from the
        ' structural central value with the life-loss factors and Vmax.
        Return Pérdida_Relativa
    End Function

    Public ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
        Get
            ' Zero until PeriodoMexico has run inside CreaInstancia.
            Return mvarPeriodo
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            Return R.ClasesVarias.VulFactory.TiposFun.Paramétrica
        End Get
    End Property

#Region "Funciones particulares"
    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        ' Same value as h_entrepiso, which PerdidaRelativa passes to DañoSismoMexico.
        Return mvar_h_entrepiso
    End Function

#End Region 'Funciones particulares

#Region "Parámetros"
    ''' <summary>
    ''' Used in the structural call, in both Beta spreads through Math.Sqrt, where a negative value
    ''' gives NaN, and in the life-loss call.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")> Public Property Vmax() As Double
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Double)
            mvar_Vmax = Value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Parámetro constante")> Public Property D0() As Double
        Get
            Return mvar_D0
        End Get
        Set(ByVal Value As Double)
            mvar_D0 = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps the given array reference, and entry PC is read in PerdidaRelativa.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Valores que dependen del periodo de construcción")> Public Property Gbar() As Double()
        Get
            Return mvar_Gbar
        End Get
        Set(ByVal Value As Double())
            mvar_Gbar = Value
        End Set
    End Property

    ''' <summary>
    ''' CreaInstancia passes this to Modificar_Eta_Mexico and uses the adjusted local copy, so this
    ''' value is never changed.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros")> Public Property Etha() As Double
        Get
            Return mvar_Etha
        End Get
        Set(ByVal Value As Double)
            mvar_Etha = Value
        End Set
    End Property

    ''' <summary>
    ''' Forwarded unchanged to DañoSismoMexico.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros")> Public Property Alpha() As Double
        Get
            Return mvar_alpha
        End Get
        Set(ByVal Value As Double)
            mvar_alpha = Value
        End Set
    End Property
    ''' <summary>
    ''' Obtiene el valor de mvar_h_entrepiso
    ''' </summary>
    ''' <value>Altura de entrepiso</value>
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")> Public Property h_entrepiso() As Single
        Get
            Return mvar_h_entrepiso
        End Get
        Set(ByVal Value As Single)
            mvar_h_entrepiso = Value
        End Set
    End Property

    ''' <summary>
    ''' Checked with LimitePisos in CreaInstancia and indexed by floor count in PerdidaRelativa.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Corresponden a un Pointeralpha = 5 según el Sistema R. Depende del número de pisos")> Public Property B1B2() As Double()
        Get
            Return mvar_B1B2
        End Get
        Set(ByVal Value As Double())
            mvar_B1B2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Fatalidad, Atrapados, a and b matter only for the life-loss slot of PerdidaRelativa.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros para Pérdida Humana"), System.ComponentModel.Description("Factor de fatalidad para el cálculo de pérdidas de vidas")> Public Property Fatalidad() As Single
        Get
            Return mvar_Fatalidad
        End Get
        Set(ByVal Value As Single)
            mvar_Fatalidad = Value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida Humana"), System.ComponentModel.Description("Factor de atrapados para el cálculo de pérdidas de vidas")> Public Property Atrapados() As Single
        Get
            Return mvar_Atrapados
        End Get
        Set(ByVal Value As Single)
            mvar_Atrapados = Value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida Humana"), System.ComponentModel.Description("Variable para el cálculo de colapso")> Public Property a() As Single
        Get
            Return mvar_a
        End Get
        Set(ByVal Value As Single)
            mvar_a = Value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida Humana"), System.ComponentModel.Description("Variable para el cálculo de colapso")> Public Property b() As Single
        Get
            Return mvar_b
        End Get
        Set(ByVal Value As Single)
            mvar_b = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(False)>
    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property

    ''' <summary>
    ''' The Cont_ values are looked up from vulParametrica by the stored use code, following the
    ''' last CreaInstancia call.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), System.ComponentModel.Description("Variable para el cálculo de pérdidas por contenido")> Public ReadOnly Property Cont_p() As Single
        Get
            Return WELTEZO.Vulnerabilidad.vulParametrica.p(mvarUso)
        End Get
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), System.ComponentModel.Description("Valor máximo del daño que se puede presentar para este uso")> Public ReadOnly Property Cont_dmax() As Single
        Get
            Return WELTEZO.Vulnerabilidad.vulParametrica.Dmax(mvarUso)
        End Get
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), System.ComponentModel.Description("Uso que le corresponde al edificio seleccionado")> Public ReadOnly Property Cont_Uso() As String
        Get
            Return WELTEZO.Vulnerabilidad.vulParametrica.Nombre(mvarUso)
        End Get
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), System.ComponentModel.Description("Parámetro en función de uso y número de pisos de edificio ")> Public ReadOnly Property Cont_Ys() As Single
        Get
            Return WELTEZO.Vulnerabilidad.vulParametrica.Ys(mvarUso)
        End Get
    End Property
#End Region 'Parámetros
End Class
