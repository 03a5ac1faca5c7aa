' Computes seismic loss for a Mexican building class via IVul. The computation runs in two stages
' that share private fields: CreaInstancia digests a DatosEdificio into the effective year, the
' period index PC, the height index h, the short-column or tabulated alpha and Gbar, the period
' and Fi, the seismic coefficient and the penalty modifier. PerdidaRelativa combines those with an
' intensity to build the five loss variables. Calibration data comes from the public properties
' and has to be in place before CreaInstancia. Anything that reads the cached fields
' (PerdidaRelativa, AlturaEntrepiso, the Cont_ properties) gives default-based results if
' CreaInstancia has not run or has failed early.
Imports WELTEZO.HazardGrid
Imports Crisis.Geometry
Imports R.ClasesVarias
Imports WELTEZO.RandomFunctions
Imports WELTEZO.Vulnerabilidad.vulParametrica
Imports WELTEZO.CopiaProfunda


<Serializable()> _
    Public Class SMex_Prefabricada_01
    Implements IVul

    ''' <summary>
    ''' Hands the whole instance, including state cached by CreaInstancia, to
    ''' CopiaProfunda.SuperClon.
    ''' </summary>
    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Private mvar_Vmax As Double
    Private mvar_D0 As Double
    ''' <summary>
    ''' Read at index PC, so it needs an element for each construction period
    ''' PeriodoConstruccion_Mexico can yield.
    ''' </summary>
    Private mvar_Gbar() As Double
    Private mvar_Etha As Double
    Private mvar_alpha As Double
    ''' <summary>
    ''' Read at index h: 1 before 1993 and 2 from 1993 on. Index 0 is touched only if the cached
    ''' state has not been built yet.
    ''' </summary>
    Private mvar_h_entrepiso() As Single
    ''' <summary>
    ''' Read at the storey count inside PerdidaRelativa, so n floors need an element n. LimitePisos
    ''' also receives it with that count.
    ''' </summary>
    Private mvar_B1B2() As Double
    ''' <summary>
    ''' The collapse parameters mvar_b and mvar_a, together with mvar_Fatalidad and mvar_Atrapados,
    ''' are consumed only by Daño_VidasHumanas in PerdidaRelativa.
    ''' </summary>
    Private mvar_b As Single
    Private mvar_a As Single
    Private mvar_Fatalidad As Single
    Private mvar_Atrapados As Single

    'Variables para mostrar texto
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    Private mvar_ParamGraf As New ClaseGrafica

    'Variables para parametro comun
    Private mvarAñoConstruccion As Long
    ''' <summary>
    ''' Nothing in this class sets mvarPeriodo and mvarFi except the PeriodoMexico call, and Periodo
    ''' exposes mvarPeriodo.
    ''' </summary>
    Private mvarPeriodo As Double
    Private mvarFi As Double
    Private mvarCs As Double
    Private mvarPeriodoDeSitio As Double
    ''' <summary>
    ''' A Byte field: floor counts beyond 0 to 255 make the assignment in CreaInstancia throw, which
    ''' ends up in the returned error list.
    ''' </summary>
    Private mvarNoDePisos As Byte
    Private mvarModificador As Double

    Private mvarZonaDiseñoSismo As String
    ''' <summary>
    ''' Period index from the effective year and design zone. It picks the Gbar element and goes
    ''' into Modificar_Eta_Mexico and the coefficient calculation.
    ''' </summary>
    Private PC As Integer
    ''' <summary>
    ''' The alpha and Gbar that PerdidaRelativa really uses: the short-column constants or the
    ''' configured Alpha with Gbar(PC).
    ''' </summary>
    Private var_alpha As Double
    Private var_Gbar As Double
    ''' <summary>
    ''' 1 or 2 once CreaInstancia has run, otherwise 0.
    ''' </summary>
    Private h As Integer
    ''' <summary>
    ''' Use code read by the Cont_ properties and by DañoContenidos.
    ''' </summary>
    Private mvarUso As Integer

    ''' <summary>
    ''' Prepares the instance for one building. An empty list means success, and one message means
    ''' some step threw. Steps after the failure are skipped, leaving mixed old and new field
    ''' values, so check the list before calling PerdidaRelativa.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements IVul.CreaInstancia
        Dim Er As New ArrayList
        ' The culture passes through CargarIdioma and is assigned back, so the Catch message is
        ' built in that culture.
        Dim Mensaje As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        CargarIdioma(Mensaje)
        My.Resources.Mensajes.Culture = Mensaje
        Try
            ' Comes before any field assignment, so an exception here leaves the previous
            ' building's state intact.
            LimitePisos(Edificio.NoPisos, Me.B1B2)

            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble
            mvarAñoConstruccion = Edificio.FechaConstruccion
            ' The reinforcement year replaces the construction year for PC, h and the coefficient.
            ' Example: 1980 reinforced in 2000 is treated as 2000, giving h = 2.
            If Edificio.FueReforzada = True Then mvarAñoConstruccion = Edificio.FechaRefuerzo

            PC = PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)

            ' With short columns the configured Alpha and the Gbar table are ignored entirely in
            ' favour of fixed constants.
            If Edificio.ColumnasCortas = True Then
                var_alpha = 6.5625 : var_Gbar = 0.00333
            Else
                var_alpha = Me.Alpha
                var_Gbar = Gbar(PC)
            End If

            ' Eta is corrected for period, soil, overweight, prior damage and repair. Only
            ' PeriodoMexico uses the corrected value, and the Etha property is unchanged.
            Dim Etha_Modif As Double = Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)
            ' Example: 1992 selects h = 1 and 1993 selects h = 2.
            If mvarAñoConstruccion < 1993 Then h = 1 Else h = 2
            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo


            PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, Etha_Modif, mvarPeriodo, mvarFi)
            ' Order matters: CoeficienteSismico reads mvarAñoConstruccion from the field, so the
            ' reinforcement override above must already be applied.
            mvarCs = CoeficienteSismico(Edificio.Coordenadas, Edificio.ZonaDiseñoPorSismo, Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, mvarNoDePisos, Edificio.SobrePeso)
            ' Combines the building's condition and irregularity flags into the modifier later
            ' handed to DañoSismoMexico.
            mvarModificador = Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion, Edificio.Golpeteo, Edificio.Hundimientos, Edificio.DañosPrevios, Edificio.FueReforzada, Edificio.CamposOpcVacios)

            Return Er

        Catch ex As Exception
            ' Without a ToString override, the message carries the class's full type name before
            ' the exception text.
            Er.Add(My.Resources.Mensajes.ErrorInstancia & ToString & vbNewLine & ex.Message)
            Return Er
        End Try
    End Function


    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Return HazardGrid.TipoAmenaza.Sismo
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Función del sistema R"
        End Get
    End Property

    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            ' Evaluated on each read, so the returned text follows whichever language IdiomaEsp()
            ' reports at that moment.
            If IdiomaEsp() Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            ' Always the current time at the moment of reading.
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.Mexico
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
    ''' Builds an array indexed 0 to 5 that uses slots 1 to 5 and leaves slot 0 at its default.
    ''' Param must have indices 0 and 1.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim Perd(5) As VariableAleatoria
        ' Structural damage from the cached building state, with storey height h_entrepiso(h) and
        ' B1B2 at the floor count.
        Perd(1) = DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo, mvarNoDePisos, mvarCs, mvarPeriodo, mvarModificador, Me.mvar_h_entrepiso(h), mvarFi, Me.Vmax, var_Gbar, var_alpha, Me.B1B2(mvarNoDePisos), 2)

        ' A zero Param(1) derives contents loss from structural loss as a Beta with m = half the
        ' structural central value and second parameter m(1 − m)·4·√Vmax. Example: central 0.6
        ' gives m = 0.3 and 0.3·0.7·4 = 0.84, so Vmax = 1 leaves 0.84.
        If Param(1) = 0 Then
            Perd(2).Llena(Perd(1).Central / 2.0, Perd(1).Central / 2.0 * (1 - Perd(1).Central / 2.0) * 4.0 * Math.Sqrt(Vmax), 0.0, 1.0, 1.0, TipoDistribucion.Beta, False)
        Else
            ' Otherwise the use-based contents model runs with the use code, Param(0) and the
            ' floor count.
            Perd(2) = DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If

        'Daño total
        Perd(3) = Perd(1)

        'Otras simple linea de tiempo
        Perd(4).Llena(Perd(1).Central / 2.0, Perd(1).Central / 2.0 * (1 - Perd(1).Central / 2.0) * 4.0 * Math.Sqrt(Vmax), 0.0, 1.0, 1.0, TipoDistribucion.Beta, False)

        'Colapso
        Perd(5) = Daño_VidasHumanas(Perd(1).Central, Me.mvar_Atrapados, Me.mvar_Fatalidad, Me.mvar_a, Me.mvar_b, Me.mvar_Vmax)

        ' Slot 3 copies the structural result. Slot 4 always uses the derived contents formula
        ' regardless of Param. Slot 5 comes from the structural central value plus the trapped,
        ' fatality, a, b and Vmax parameters.
        Return Perd
    End Function


    Public ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
        Get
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
            Return R.ClasesVarias.VulFactory.TiposFun.danioDirecto
        End Get
    End Property

    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        ' Uses the same h as PerdidaRelativa and is valid only after CreaInstancia.
        Return mvar_h_entrepiso(h)
    End Function


    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Velocidad máxima")> _
    Public Property Vmax() As Double
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Double)
            mvar_Vmax = value
        End Set
    End Property


    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Parámetro constante")> _
    Public Property D0() As Double
        Get
            Return mvar_D0
        End Get
        Set(ByVal value As Double)
            mvar_D0 = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Valores que dependen del periodo de construcción")> _
    Public Property Gbar() As Double()
        Get
            Return mvar_Gbar
        End Get
        Set(ByVal value As Double())
            mvar_Gbar = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros")> _
    Public Property Etha() As Double
        Get
            Return mvar_Etha
        End Get
        Set(ByVal value As Double)
            mvar_Etha = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros")> _
    Public Property Alpha() As Double
        Get
            Return mvar_alpha
        End Get
        Set(ByVal value As Double)
            mvar_alpha = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")> _
    Public Property h_entrepiso() As Single()
        Get
            Return mvar_h_entrepiso
        End Get
        Set(ByVal value As Single())
            mvar_h_entrepiso = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Corresponden a un Pointeralpha = 5 según el Sistema R. Depende del número de pisos")> _
    Public Property B1B2() As Double()
        Get
            Return mvar_B1B2
        End Get
        Set(ByVal value As Double())
            mvar_B1B2 = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida Humana")> _
    <System.ComponentModel.Description("Factor de fatalidad para el cálculo de pérdidas de vidas")> _
    Public Property Fatalidad() As Single
        Get
            Return mvar_Fatalidad
        End Get
        Set(ByVal value As Single)
            mvar_Fatalidad = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida Humana")> _
    <System.ComponentModel.Description("Factor de atrapados para el cálculo de pérdidas de vidas")> _
    Public Property Atrapados() As Single
        Get
            Return mvar_Atrapados
        End Get
        Set(ByVal value As Single)
            mvar_Atrapados = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida Humana")> _
    <System.ComponentModel.Description("Variable para el cálculo de colapso")> _
    Public Property a() As Single
        Get
            Return mvar_a
        End Get
        Set(ByVal value As Single)
            mvar_a = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida Humana")> _
    <System.ComponentModel.Description("Variable para el cálculo de colapso")> _
   Public Property b() As Single
        Get
            Return mvar_b
        End Get
        Set(ByVal value As Single)
            mvar_b = value
        End Set
    End Property

    ''' <summary>
    ''' Raises the base coefficient for buildings of 1 to 5 floors by factors 1.5, 1.4, 1.3, 1.2 and
    ''' 1.1 respectively, rounding through CSng. Other floor counts, zero included, leave it
    ''' unscaled. Example: base 0.3 with 5 floors gives about 0.33.
    ''' </summary>
    Private Function CoeficienteSismico(ByVal Coordenadas As PointType, ByVal ZonaDiseñoPorSismo As String, ByVal TipoSuelo As Byte, ByVal UsoInmueble As Integer, ByVal PeriodoConstr As Integer, ByVal NoPisos As Integer, ByVal SobrePeso As Boolean) As Double
        Dim Cs As Double
        Cs = CoeficienteSismicoMexico(Coordenadas, mvarAñoConstruccion, ZonaDiseñoPorSismo, TipoSuelo, UsoInmueble, PeriodoConstr, SobrePeso)

        Select Case NoPisos
            Case 1 : Cs = CSng(Cs * 1.5)
            Case 2 : Cs = CSng(Cs * 1.4)
            Case 3 : Cs = CSng(Cs * 1.3)
            Case 4 : Cs = CSng(Cs * 1.2)
            Case 5 : Cs = CSng(Cs * 1.1)
        End Select

        Return Cs
    End Function
#Region "IVul implementación and propierties"

    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property

#End Region
#Region "Pérdidas por Contenidos"

    ''' <summary>
    ''' The Cont_ properties index the contents tables by mvarUso, so read before CreaInstancia they
    ''' report use code 0.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos")> _
    <System.ComponentModel.Description("Variable para el cálculo de pérdidas por contenido")> _
    Public ReadOnly Property Cont_p() As Single
        Get
            Return p(mvarUso)
        End Get
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos")> _
        <System.ComponentModel.Description("Valor máximo del daño que se puede presentar para este uso")> _
    Public ReadOnly Property Cont_dmax() As Single
        Get
            Return Dmax(mvarUso)
        End Get
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos")> _
        <System.ComponentModel.Description("Uso que le corresponde al edificio seleccionado")> _
    Public ReadOnly Property Cont_Uso() As String
        Get
            Return Nombre(mvarUso)
        End Get
    End Property
    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos")> _
        <System.ComponentModel.Description("Parámetro en función de uso y número de pisos de edificio ")> _
    Public ReadOnly Property Cont_Ys() As Single
        Get
            Return Ys(mvarUso)
        End Get
    End Property

#End Region

End Class
