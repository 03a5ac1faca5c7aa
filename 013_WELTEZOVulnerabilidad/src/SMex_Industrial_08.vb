' Seismic vulnerability function for Mexican buildings that converts a ground-motion intensity
' into relative loss distributions. The caller must first run CreaInstancia with a building
' record. That call derives the construction period, period, Fi, seismic coefficient and penalty
' modifier and keeps them in private fields along with the floor count, use, zone and site period.
' PerdidaRelativa then reads those fields together with the editable parameters to produce the
' structural, contents and life-loss slots. The Cont_ properties expose table values keyed by the
' stored use.
Imports R.ClasesVarias
Imports WELTEZO.RandomFunctions
<Serializable()> Public Class SMex_Industrial_08
    Implements IVul
    Private mvar_Vmax As Double 'Velocidad máxima
    Private mvar_D0 As Double 'Parámetro constante
    ''' <summary>
    ''' Indexed by PC in PerdidaRelativa, so every construction period value needs a matching
    ''' element.
    ''' </summary>
    Private mvar_Gbar() As Double 'Valores que definen los periodos (1974-85),(1985-93)(1993<)
    Private mvar_Etha As Double
    Private mvar_alpha As Double
    Private mvar_h_entrepiso As Single 'En metros
    ''' <summary>
    ''' Indexed by the floor count in PerdidaRelativa; the array must extend to that index.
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
    ''' Filled through PeriodoMexico together with mvarFi during CreaInstancia.
    ''' </summary>
    Private mvarPeriodo As Double
    Private mvarFi As Double
    ''' <summary>
    ''' Stores the coefficient after the 1.3 increase and the Single conversion.
    ''' </summary>
    Private mvarCs As Double
    Private mvarPeriodoDeSitio As Double
    ''' <summary>
    ''' Byte floor count used directly as the B1B2 index.
    ''' </summary>
    Private mvarNoDePisos As Byte
    Private mvarModificador As Double
    Private mvarZonaDiseñoSismo As String
    ''' <summary>
    ''' Construction period code from PeriodoConstruccion_Mexico; it picks the Gbar element and
    ''' feeds the Etha and coefficient calculations.
    ''' </summary>
    Private PC As Integer

    ''' <summary>
    ''' Use code, 0 until CreaInstancia runs; it keys the contents calculations and the Cont_
    ''' tables.
    ''' </summary>
    Private mvarUso As Integer

    ''' <summary>
    ''' Cloning is handed to CopiaProfunda.SuperClon, so the clone receives both the parameters and
    ''' any per-building state through that routine.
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
    ''' Prepares the per-building state for PerdidaRelativa. An empty list signals success and a
    ''' one-message list signals failure. Because fields are written step by step, an exception
    ''' midway leaves the earlier fields updated.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim theError As New ArrayList
        ' The resource culture goes through CargarIdioma and is written back, so messages below
        ' use the language it settles on.
        Dim currentCulture As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(currentCulture)
        My.Resources.Mensajes.Culture = currentCulture
        Try
            ' Called first, with the raw floor count and the B1B2 table, before any field is
            ' stored.
            vulParametrica.LimitePisos(Edificio.NoPisos, mvar_B1B2)

            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble

            mvarAñoConstruccion = Edificio.FechaConstruccion
            ' When the building was reinforced, the reinforcement year replaces the construction
            ' year for all later period and coefficient lookups.
            If (Edificio.FueReforzada = True) Then mvarAñoConstruccion = Edificio.FechaRefuerzo
            ' Must precede the Etha and coefficient calls, which take PC as input.
            PC = vulParametrica.PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)
            ' Kept local so the Etha parameter itself is never changed by an instance; each
            ' building starts from the same base value.
            Dim Etha As Double = vulParametrica.Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)

            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo

            ' mvarPeriodo and mvarFi are handed over as arguments here and are not set elsewhere
            ' in the class.
            vulParametrica.PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, Etha, mvarPeriodo, mvarFi)
            mvarCs = vulParametrica.CoeficienteSismicoMexico(Edificio.Coordenadas, mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo, Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, Edificio.SobrePeso)
            ' Multiplies by 1.3 and rounds to Single precision; a coefficient of 0.15 becomes
            ' about 0.195.
            mvarCs = CSng(mvarCs * 1.3)

            ' Combines the building's irregularity, pounding, settlement, prior-damage and
            ' reinforcement flags into one modifier for DañoSismoMexico.
            mvarModificador = vulParametrica.Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion, _
                                                Edificio.Golpeteo, Edificio.Hundimientos, Edificio.DañosPrevios, Edificio.FueReforzada, Edificio.CamposOpcVacios)


            Return theError
        Catch ex As Exception
            ' Same message layout: localized header, the class name, a new line and the exception
            ' text.
            theError.Add(My.Resources.Mensajes.ErrorInstancia & ToString & vbCrLf & ex.Message)
            Return theError
        End Try
    End Function
    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            ' The language is checked on every read, so the returned text follows the current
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
            ' Each read gives the current time.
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
    ''' Needs CreaInstancia to have run. Slots 1 to 5 are filled and slot 0 is left unassigned.
    ''' Param(1) chooses the contents method, and Param(0) is read only when that method is
    ''' DañoContenidos.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim Perdida(5) As VariableAleatoria
        ' Slot 1 comes from DañoSismoMexico with all stored building values, Gbar at index PC and
        ' B1B2 at the floor count. Its Central value is reused by the later slots.
        Perdida(1) = vulParametrica.DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo, mvarNoDePisos, mvarCs, mvarPeriodo, mvarModificador, mvar_h_entrepiso, mvarFi, Me.Vmax, Me.Gbar(PC), mvar_alpha, mvar_B1B2(mvarNoDePisos), 2)
        ' A zero flag derives slot 2 from half of slot 1's Central. For example, Central = 0.6 and
        ' Vmax = 1 give a center of 0.3 and a spread of 0.3 × 0.7 × 4 × 1 = 0.84.
        If (Param(1) = 0) Then
            Perdida(2).Llena(Perdida(1).Central / 2, Perdida(1).Central / 2 * (1 - Perdida(1).Central / 2) * 4 * Math.Sqrt(Vmax), 0, 1, 1)
        Else
            ' A nonzero flag uses the use code, Param(0) and the floor count instead.
            Perdida(2) = vulParametrica.DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If
        ' Slot 3 is assigned from slot 1.
        Perdida(3) = Perdida(1)
        ' Slot 4 uses the half-of-Central formula unconditionally.
        Perdida(4).Llena(Perdida(1).Central / 2, Perdida(1).Central / 2 * (1 - Perdida(1).Central / 2) * 4 * Math.Sqrt(Vmax), 0, 1, 1)
        ' The life-loss slot uses only slot 1's Central plus the trapped, fatality, a, b and Vmax
        ' factors.
        Perdida(5) = vulParametrica.Daño_VidasHumanas(Perdida(1).Central, mvar_Atrapados, mvar_Fatalidad, mvar_a, mvar_b, mvar_Vmax)
        Return Perdida
    End Function
    ''' <summary>
    ''' Value from the last CreaInstancia call, or 0 if none has run.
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
    ''' Same value as the h_entrepiso property.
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
    ''' The element read is selected by PC.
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
    ''' The element read is selected by the floor count.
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
    ''' These Cont_ properties look up tables by the use code stored in CreaInstancia, or by 0
    ''' before it runs.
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
