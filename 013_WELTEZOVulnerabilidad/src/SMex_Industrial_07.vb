' Seismic vulnerability function for Mexican buildings that turns a ground-motion intensity into
' an array of relative loss distributions. CreaInstancia must run first. It reads one building
' record and stores the construction period, site period, seismic zone, floor count, use, period,
' Fi, seismic coefficient and penalty modifier in private fields. PerdidaRelativa then combines
' that stored state with the editable parameters (Vmax, Gbar, Alpha, h_entrepiso, B1B2 and the
' life-loss factors) to fill the loss slots. The Cont_ properties read tables keyed by the stored
' use, and the remaining IVul members return fixed values or the description in the active
' language.
Imports R.ClasesVarias
Imports WELTEZO.RandomFunctions
<Serializable()> Public Class SMex_Industrial_07
    Implements IVul
    Private mvar_Vmax As Double 'Velocidad máxima
    Private mvar_D0 As Double 'Parámetro constante
    ''' <summary>
    ''' Indexed by PC in PerdidaRelativa, so it needs an element for every value
    ''' PeriodoConstruccion_Mexico can return.
    ''' </summary>
    Private mvar_Gbar() As Double 'Valores que definen los periodos (1974-85),(1985-93)(1993<)
    Private mvar_Etha As Double
    Private mvar_alpha As Double
    Private mvar_h_entrepiso As Single 'En metros
    ''' <summary>
    ''' Indexed directly by the stored floor count in PerdidaRelativa, so its upper bound must reach
    ''' the largest floor count used.
    ''' </summary>
    Private mvar_B1B2() As Double 'Pointer
    '   Variables para pérdida de vidas
    Private mvar_b As Single
    Private mvar_a As Single
    Private mvar_Fatalidad As Single
    Private mvar_Atrapados As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    Private mvar_ParamGraf As New ClaseGrafica
    '   Parámetros Varios
    Private mvarAñoConstruccion As Long
    ''' <summary>
    ''' Filled through PeriodoMexico in CreaInstancia together with mvarFi; read back through
    ''' Periodo.
    ''' </summary>
    Private mvarPeriodo As Double
    Private mvarFi As Double
    ''' <summary>
    ''' Holds the coefficient after the 1.3 factor and the Single rounding applied in CreaInstancia.
    ''' </summary>
    Private mvarCs As Double
    Private mvarPeriodoDeSitio As Double
    ''' <summary>
    ''' Held as a Byte and used unchanged as the B1B2 index.
    ''' </summary>
    Private mvarNoDePisos As Byte
    Private mvarModificador As Double
    Private mvarZonaDiseñoSismo As String
    ''' <summary>
    ''' Construction period from PeriodoConstruccion_Mexico; it selects the Gbar element and also
    ''' adjusts Etha and the seismic coefficient.
    ''' </summary>
    Private PC As Integer

    ''' <summary>
    ''' Use code of the building; it keys DañoContenidos and the Cont_ tables, and stays 0 until
    ''' CreaInstancia runs.
    ''' </summary>
    Private mvarUso As Integer

    ''' <summary>
    ''' Delegates cloning to CopiaProfunda.SuperClon, so both the parameters and the per-building
    ''' fields reach the clone by that routine.
    ''' </summary>
    Public Function SuperClon() As IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function
    Public ReadOnly Property Amenaza() As HazardGrid.TipoAmenaza Implements IVul.Amenaza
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
    ''' Fills the per-building fields that PerdidaRelativa needs and returns an empty list on
    ''' success or one message if any step throws. Fields assigned before the failing step keep
    ''' their new values, so a failed call can leave the instance partly updated.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim theError As New ArrayList
        ' The message culture is read, passed to CargarIdioma and written back, so the error text
        ' below uses whatever language that call chose.
        Dim currentCulture As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(currentCulture)
        My.Resources.Mensajes.Culture = currentCulture
        Try
            ' Runs before any building value is stored, receiving the raw floor count and the B1B2
            ' table.
            vulParametrica.LimitePisos(Edificio.NoPisos, mvar_B1B2)

            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble

            mvarAñoConstruccion = Edificio.FechaConstruccion
            ' A reinforced building is dated by its reinforcement year, so PC and the seismic
            ' coefficient follow that year instead of the original construction year.
            If (Edificio.FueReforzada = True) Then mvarAñoConstruccion = Edificio.FechaRefuerzo
            ' PC has to be computed here, before Modificar_Eta_Mexico and
            ' CoeficienteSismicoMexico, which both take it as input.
            PC = vulParametrica.PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)
            ' The adjusted Etha is a local value and the Etha parameter is left as set, so
            ' repeated calls for different buildings start from the same base.
            Dim Etha As Double = vulParametrica.Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)

            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo

            ' Uses the adjusted Etha; mvarPeriodo and mvarFi are passed as arguments and are not
            ' assigned anywhere else in this class.
            vulParametrica.PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, Etha, mvarPeriodo, mvarFi)
            mvarCs = vulParametrica.CoeficienteSismicoMexico(Edificio.Coordenadas, mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo, Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, Edificio.SobrePeso)
            ' Raises the coefficient by 30% and rounds it to Single precision; for example 0.2
            ' becomes 0.26 with Single accuracy.
            mvarCs = CSng(mvarCs * 1.3)

            ' Folds the corner, plan and elevation irregularity, pounding, settlement, prior
            ' damage and reinforcement flags into the single modifier later passed to
            ' DañoSismoMexico.
            mvarModificador = vulParametrica.Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion, _
                                                Edificio.Golpeteo, Edificio.Hundimientos, Edificio.DañosPrevios, Edificio.FueReforzada, Edificio.CamposOpcVacios)


            Return theError
        Catch ex As Exception
            ' The message joins the localized header, the class name and the exception text on a
            ' new line.
            theError.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbCrLf & ex.Message)
            Return theError
        End Try
    End Function
    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            ' Picks the Spanish or English text on each read, following the current language
            ' setting.
            If (VulUtilerias.IdiomaEsp() = True) Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property
    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            ' Returns the current time at each read, not a stored date.
            Return Date.Now
        End Get
    End Property
    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return R.ClasesVarias.ID_Pais.Mex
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
    ''' Relies on the state from CreaInstancia. The result has slots 0 to 5 and slot 0 is never
    ''' assigned. Param(1) selects how slot 2 is built, and Param(0) is read only in the
    ''' DañoContenidos branch.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim Perdida(5) As VariableAleatoria
        ' Slot 1 comes from DañoSismoMexico using every value stored by CreaInstancia, with Gbar
        ' picked by PC and B1B2 picked by the floor count. Its Central value drives slots 2, 4 and
        ' 5.
        Perdida(1) = vulParametrica.DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo, mvarNoDePisos, mvarCs, mvarPeriodo, mvarModificador, mvar_h_entrepiso, mvarFi, Me.Vmax, Me.Gbar(PC), mvar_alpha, mvar_B1B2(mvarNoDePisos), 2)
        ' With Param(1) = 0, slot 2 is derived from slot 1. For example, Central = 0.4 and Vmax =
        ' 0.25 give a center of 0.2 and a spread of 0.2 × 0.8 × 4 × 0.5 = 0.32.
        If (Param(1) = 0) Then
            Perdida(2).Llena(Perdida(1).Central / 2, Perdida(1).Central / 2 * (1 - Perdida(1).Central / 2) * 4 * Math.Sqrt(Vmax), 0, 1, 1)
        Else
            ' Otherwise slot 2 comes from the use code, Param(0) and the floor count.
            Perdida(2) = vulParametrica.DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If
        ' Slot 3 is assigned from slot 1.
        Perdida(3) = Perdida(1)
        ' Slot 4 always uses the half-of-Central formula, whatever Param holds.
        Perdida(4).Llena(Perdida(1).Central / 2, Perdida(1).Central / 2 * (1 - Perdida(1).Central / 2) * 4 * Math.Sqrt(Vmax), 0, 1, 1)
        ' Slot 5 takes only slot 1's Central value plus the trapped, fatality, a, b and Vmax
        ' factors.
        Perdida(5) = vulParametrica.Daño_VidasHumanas(Perdida(1).Central, mvar_Atrapados, mvar_Fatalidad, mvar_a, mvar_b, mvar_Vmax)
        Return Perdida
    End Function
    ''' <summary>
    ''' Reports the period computed by PeriodoMexico in the last CreaInstancia call, and 0 before
    ''' the first call.
    ''' </summary>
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
            Return VulFactory.TiposFun.Face
        End Get
    End Property

    ''' <summary>
    ''' Returns the same field that h_entrepiso exposes.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        Return mvar_h_entrepiso
    End Function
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
    ''' The element used is chosen by PC, not by the year directly.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Valores que dependen del periodo de construcción")> Public Property Gbar() As Double()
        Get
            Return mvar_Gbar
        End Get
        Set(ByVal Value() As Double)
            mvar_Gbar = Value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros")> Public Property Etha() As Double
        Get
            Return mvar_Etha
        End Get
        Set(ByVal Value As Double)
            mvar_Etha = Value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros")> Public Property Alpha() As Double
        Get
            Return mvar_alpha
        End Get
        Set(ByVal Value As Double)
            mvar_alpha = Value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros"), _
      System.ComponentModel.Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")> Public Property h_entrepiso() As Single
        Get
            Return mvar_h_entrepiso
        End Get
        Set(ByVal Value As Single)
            mvar_h_entrepiso = Value
        End Set
    End Property
    ''' <summary>
    ''' Read at the index equal to the floor count in PerdidaRelativa.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Corresponden a un Pointeralpha = 7 según el Sistema R. Depende del número de pisos")> Public Property B1B2() As Double()
        Get
            Return mvar_B1B2
        End Get
        Set(ByVal Value() As Double)
            mvar_B1B2 = Value
        End Set
    End Property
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
    ''' <summary>
    ''' Like the other Cont_ properties, it reads tables keyed by the use code from the last
    ''' CreaInstancia call, and entry 0 before any call.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), System.ComponentModel.Description("Variable para el cálculo de pérdidas por contenido")> Public ReadOnly Property Cont_p() As Single
        Get
            Return vulParametrica.p(mvarUso)
        End Get
    End Property
    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), System.ComponentModel.Description("Valor máximo del daño que se puede presentar para este uso")> Public ReadOnly Property Cont_dmax() As Single
        Get
            Return vulParametrica.Dmax(mvarUso)
        End Get
    End Property
    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), System.ComponentModel.Description("Uso que le corresponde al edificio seleccionado")> Public ReadOnly Property Cont_Uso() As String
        Get
            Return vulParametrica.Nombre(mvarUso)
        End Get
    End Property
    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), System.ComponentModel.Description("Parámetro en función de uso y número de pisos de edificio ")> Public ReadOnly Property Cont_Ys() As Single
        Get
            Return vulParametrica.Ys(mvarUso)
        End Get
    End Property
End Class
