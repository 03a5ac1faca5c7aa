' Defines four flood vulnerability models for buildings in Mexico, each implementing IVul and
' reporting flood as both its hazard and its function type. A caller first fills in the constants,
' maximum velocity and storey height, then calls CreaInstancia with the building's data. That call
' derives the coefficients a, b and c and the capacity Dmax and stores them in private fields,
' along with the floor count, elevation and floor. PerdidaRelativa later reads only those stored
' fields, so it must follow a successful CreaInstancia on the same instance. IMex_Hotel,
' IMex_Escuela and IMex_Hospital share identical code and pick one of two storey heights by floor
' count, while IMex_Bodega_01 holds a single height.
Option Strict Off
Option Explicit On
Imports R.ClasesVarias
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
''' <summary>
''' Flood model whose storey height depends on whether the building has more than three floors. Its
''' fields carry the results of CreaInstancia into PerdidaRelativa, so one instance describes one
''' building at a time.
''' </summary>
<Serializable> _
Public Class IMex_Hotel
    Implements R.ClasesVarias.IVul


    ''' <summary>
    ''' Delegates to CopiaProfunda.SuperClon with this instance. How far the copy reaches is decided
    ''' there, and it matters because CreaInstancia writes per-building state into this object's
    ''' fields.
    ''' </summary>
    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    ''' <summary>
    ''' The three constants are not used directly in the loss calculation. CreaInstancia scales each
    ''' by 0.6 and divides it by a power of the storey height to produce a, b and c.
    ''' </summary>
    Private mvar_cte_a As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante A")> _
    Public Property cte_A() As Double
        Get
            cte_A = mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property
    Private mvar_cte_b As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante B")> _
    Public Property cte_B() As Double
        Get
            cte_B = mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property
    Private mvar_cte_c As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante C")> _
    Public Property cte_C() As Double
        Get
            cte_C = mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
        End Set
    End Property
    ''' <summary>
    ''' Passed unchanged to DañoInundacionInmueble in PerdidaRelativa; CreaInstancia does not read
    ''' it.
    ''' </summary>
    Private mvar_Vmax As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")> _
    Public Property Vmax() As Single
        Get
            Vmax = mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property
    ''' <summary>
    ''' Two-slot table of storey heights: index 0 is used for buildings of up to three floors and
    ''' index 1 for more than three, chosen through NP. The setter keeps the caller's array
    ''' reference, so later edits to that array change the heights seen here.
    ''' </summary>
    Private mvar_Hentrepiso() As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")> _
    Public Property H_entrepiso() As Single()
        Get
            H_entrepiso = mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single())
            mvar_Hentrepiso = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the height for the current NP. Before CreaInstancia has run, NP is 0, so the
    ''' low-rise height is returned. If H_entrepiso was never set, the array is Nothing and this
    ''' read throws.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        AlturaEntrepiso = Me.mvar_Hentrepiso(NP)
    End Function
    ''' <summary>
    ''' Text returned by Descripcion when VulUtilerias.IdiomaEsp is true.
    ''' </summary>
    Private mvar_DescripEspañol As String
    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Descrip_ESP = mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    ''' <summary>
    ''' Text returned by Descripcion when VulUtilerias.IdiomaEsp is false.
    ''' </summary>
    Private mvar_DescripIngles As String
    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Descrip_ING = mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property
    Public ReadOnly Property Amenaza() As HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Amenaza = HazardGrid.TipoAmenaza.Inundación
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Creador = "Sistema R"
        End Get
    End Property
    ''' <summary>
    ''' Coefficients of the cubic height relation, written by CreaInstancia and read by
    ''' PerdidaRelativa; they stay 0 until CreaInstancia assigns them.
    ''' </summary>
    Private a, b, c As Double
    ''' <summary>
    ''' Kept as Single, so the Double sum computed in CreaInstancia is narrowed when stored.
    ''' </summary>
    Private Dmax As Single
    ''' <summary>
    ''' Floor count, elevation and floor are copied from the building in CreaInstancia and handed
    ''' unchanged to the damage function.
    ''' </summary>
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Piso As Byte

    ''' <summary>
    ''' Prepares this instance for one building and reports problems in a list instead of throwing:
    ''' an empty list means success, otherwise it holds one localized message. Fields already
    ''' assigned before an exception keep their new values, so a failed call can leave a mix of old
    ''' and new state.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim SalidaEr As New ArrayList
        ' The message culture is read, passed to VulUtilerias.CargarIdioma and written back, so
        ' the ErrorInstancia text in the Catch block is looked up with whatever culture ci holds
        ' after that call.
        Dim ci As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        R.ClasesVarias.VulUtilerias.CargarIdioma(ci)
        My.Resources.Mensajes.Culture = ci
        Try
            mvarNoDePisos = Edificio.NoPisos
            ' NP is reset on every call so a building with three or fewer floors does not inherit
            ' index 1 from a previous taller building. For example, 3 floors gives NP 0 and 4
            ' floors gives NP 1.
            NP = 0
            If mvarNoDePisos > 3 Then NP = 1
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso()
            ' With H the chosen storey height, a, b and c are 0.6 times the constants divided by H
            ' cubed, H squared and H. Example: constants 1, 2 and 3 with H 3 give a = 0.6/27 ≈
            ' 0.0222, b = 1.2/9 ≈ 0.1333 and c = 1.8/3 = 0.6. A height of 0 does not throw here,
            ' since Double division yields infinity or NaN instead.
            a = 0.6 * mvar_cte_a / (Me.mvar_Hentrepiso(NP) ^ 3)
            b = 0.6 * mvar_cte_b / (Me.mvar_Hentrepiso(NP) ^ 2)
            c = 0.6 * mvar_cte_c / Me.mvar_Hentrepiso(NP)

            ' Evaluating the cubic at H cancels the divisions, so Dmax equals 0.6 times the sum of
            ' the three constants: in the example above, 0.6 + 1.2 + 1.8 = 3.6.
            Dmax = a * Me.mvar_Hentrepiso(NP) ^ 3 + b * Me.mvar_Hentrepiso(NP) ^ 2 + c * Me.mvar_Hentrepiso(NP)
            Return SalidaEr
        Catch ex As Exception
            SalidaEr.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbNewLine & ex.Message)
            Return SalidaEr
        End Try
    End Function


    ''' <summary>
    ''' Created along with the instance, so ParamGraf is not Nothing unless a caller assigns
    ''' Nothing.
    ''' </summary>
    Private mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica
    Public Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            ParamGraf = mvar_ParamGraf
        End Get
        Set(ByVal value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' Selects the H_entrepiso slot. It is declared here but also read by AlturaEntrepiso and
    ''' CreaInstancia, and it stays 0 until CreaInstancia sees more than three floors.
    ''' </summary>
    Private NP As Integer = 0
    ''' <summary>
    ''' Computes the loss distributions for one intensity from the fields stored by CreaInstancia.
    ''' Calling it before CreaInstancia passes zero a, b, c, Dmax and floor count to the damage
    ''' function. The result has six slots, 0 to 5, and only slots 1 to 5 are filled here.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim Perdida(5) As WELTEZO.RandomFunctions.VariableAleatoria

        ' Slot 1 is the base damage distribution, returned by
        ' vulParametrica.DañoInundacionInmueble from the intensity and the stored building
        ' parameters. Slots 2 to 4 are derived from it.
        Perdida(1) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso)
        ' Slots 2, 3 and 4 rescale both the central value and the dispersion of slot 1 by 1.45,
        ' 1.25 and 1.55, and fill them as BetaPert with the same remaining arguments. Example:
        ' central 0.2 and dispersion 0.1 give 0.29/0.145, 0.25/0.125 and 0.31/0.155.
        Perdida(2).Llena(Perdida(1).Central * 1.45, Perdida(1).Dispersion * 1.45, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Perdida(3).Llena(Perdida(1).Central * 1.25, Perdida(1).Dispersion * 1.25, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Perdida(4).Llena(Perdida(1).Central * 1.55, Perdida(1).Dispersion * 1.55, 0, 1, 1, TipoDistribucion.BetaPert, False)
        ' Slot 5 is set to central value 0 and dispersion 0 whatever the intensity.
        Perdida(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Return Perdida
    End Function
    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return 0
        End Get
    End Property
    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Proyecto = "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Reports the flood function type, matching the flood hazard reported by Amenaza.
    ''' </summary>
    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            TipoFuncion = VulFactory.TiposFun.Inundacion
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    ''' <summary>
    ''' Returns the current time on each read rather than a stored date, so two reads can differ.
    ''' </summary>
    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Fecha = Date.Now
        End Get
    End Property

    ''' <summary>
    ''' Chooses the Spanish or English description on each read according to VulUtilerias.IdiomaEsp;
    ''' either one may be Nothing if it was never set.
    ''' </summary>
    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp() Then
                Descripcion = Descrip_ESP
            Else
                Descripcion = Descrip_ING
            End If
        End Get
    End Property

End Class
''' <summary>
''' Same code as IMex_Hotel line for line, only the class name differs, so edits to one class do not
''' reach the other.
''' </summary>
<Serializable> _
Public Class IMex_Escuela
    Implements R.ClasesVarias.IVul


    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Private mvar_cte_a As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante A")> _
    Public Property cte_A() As Double
        Get
            cte_A = mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property
    Private mvar_cte_b As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante B")> _
    Public Property cte_B() As Double
        Get
            cte_B = mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property
    Private mvar_cte_c As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante C")> _
    Public Property cte_C() As Double
        Get
            cte_C = mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
        End Set
    End Property
    Private mvar_Vmax As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")> _
    Public Property Vmax() As Single
        Get
            Vmax = mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property
    Private mvar_Hentrepiso() As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")> _
    Public Property H_entrepiso() As Single()
        Get
            H_entrepiso = mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single())
            mvar_Hentrepiso = Value
        End Set
    End Property
    ''' <summary>
    ''' As in IMex_Hotel, the result depends on the NP set by the last CreaInstancia call.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        AlturaEntrepiso = Me.mvar_Hentrepiso(NP)
    End Function
    Private mvar_DescripEspañol As String
    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Descrip_ESP = mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    Private mvar_DescripIngles As String
    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Descrip_ING = mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property
    Public ReadOnly Property Amenaza() As HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Amenaza = HazardGrid.TipoAmenaza.Inundación
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Creador = "Sistema R"
        End Get
    End Property
    Private a, b, c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Piso As Byte

    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim SalidaEr As New ArrayList
        Dim ci As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        R.ClasesVarias.VulUtilerias.CargarIdioma(ci)
        My.Resources.Mensajes.Culture = ci
        Try
            mvarNoDePisos = Edificio.NoPisos
            ' NP is reset on each call and becomes 1 only above three floors; for example, 4
            ' floors picks the second height.
            NP = 0
            If mvarNoDePisos > 3 Then NP = 1
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso()
            a = 0.6 * mvar_cte_a / (Me.mvar_Hentrepiso(NP) ^ 3)
            b = 0.6 * mvar_cte_b / (Me.mvar_Hentrepiso(NP) ^ 2)
            c = 0.6 * mvar_cte_c / Me.mvar_Hentrepiso(NP)

            ' Dmax collapses to 0.6 times (cte_A + cte_B + cte_C), because the height factors
            ' cancel for any nonzero finite height.
            Dmax = a * Me.mvar_Hentrepiso(NP) ^ 3 + b * Me.mvar_Hentrepiso(NP) ^ 2 + c * Me.mvar_Hentrepiso(NP)
            Return SalidaEr
        Catch ex As Exception
            SalidaEr.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbNewLine & ex.Message)
            Return SalidaEr
        End Try
    End Function


    Private mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica
    Public Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            ParamGraf = mvar_ParamGraf
        End Get
        Set(ByVal value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 0, so the first height is used until CreaInstancia sees more than three floors.
    ''' </summary>
    Private NP As Integer = 0
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim Perdida(5) As WELTEZO.RandomFunctions.VariableAleatoria

        ' Base distribution built from the stored fields; slots 2 to 4 below are scaled copies of
        ' it.
        Perdida(1) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso)
        ' The factors 1.45, 1.25 and 1.55 apply to the central value and the dispersion alike.
        Perdida(2).Llena(Perdida(1).Central * 1.45, Perdida(1).Dispersion * 1.45, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Perdida(3).Llena(Perdida(1).Central * 1.25, Perdida(1).Dispersion * 1.25, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Perdida(4).Llena(Perdida(1).Central * 1.55, Perdida(1).Dispersion * 1.55, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Perdida(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Return Perdida
    End Function
    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return 0
        End Get
    End Property
    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Proyecto = "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            TipoFuncion = VulFactory.TiposFun.Inundacion
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Fecha = Date.Now
        End Get
    End Property

    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp() Then
                Descripcion = Descrip_ESP
            Else
                Descripcion = Descrip_ING
            End If
        End Get
    End Property

End Class
''' <summary>
''' Identical to IMex_Hotel apart from the name. Its state also flows from CreaInstancia into
''' PerdidaRelativa through the private fields.
''' </summary>
<Serializable> _
Public Class IMex_Hospital
    Implements R.ClasesVarias.IVul


    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Private mvar_cte_a As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante A")> _
    Public Property cte_A() As Double
        Get
            cte_A = mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property
    Private mvar_cte_b As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante B")> _
    Public Property cte_B() As Double
        Get
            cte_B = mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property
    Private mvar_cte_c As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante C")> _
    Public Property cte_C() As Double
        Get
            cte_C = mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
        End Set
    End Property
    Private mvar_Vmax As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")> _
    Public Property Vmax() As Single
        Get
            Vmax = mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property
    Private mvar_Hentrepiso() As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")> _
    Public Property H_entrepiso() As Single()
        Get
            H_entrepiso = mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single())
            mvar_Hentrepiso = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads the slot chosen by NP; a one-element array is enough only while NP stays 0.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        AlturaEntrepiso = Me.mvar_Hentrepiso(NP)
    End Function
    Private mvar_DescripEspañol As String
    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Descrip_ESP = mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    Private mvar_DescripIngles As String
    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Descrip_ING = mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property
    Public ReadOnly Property Amenaza() As HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Amenaza = HazardGrid.TipoAmenaza.Inundación
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Creador = "Sistema R"
        End Get
    End Property
    Private a, b, c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Piso As Byte

    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim SalidaEr As New ArrayList
        Dim ci As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        R.ClasesVarias.VulUtilerias.CargarIdioma(ci)
        My.Resources.Mensajes.Culture = ci
        Try
            mvarNoDePisos = Edificio.NoPisos
            NP = 0
            ' The threshold is strictly greater than three, so a three-floor building still uses
            ' index 0.
            If mvarNoDePisos > 3 Then NP = 1
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso()
            a = 0.6 * mvar_cte_a / (Me.mvar_Hentrepiso(NP) ^ 3)
            b = 0.6 * mvar_cte_b / (Me.mvar_Hentrepiso(NP) ^ 2)
            c = 0.6 * mvar_cte_c / Me.mvar_Hentrepiso(NP)

            ' Example: cte_A 2, cte_B 0 and cte_C 0 give Dmax = 1.2 for any nonzero finite height.
            Dmax = a * Me.mvar_Hentrepiso(NP) ^ 3 + b * Me.mvar_Hentrepiso(NP) ^ 2 + c * Me.mvar_Hentrepiso(NP)
            Return SalidaEr
        Catch ex As Exception
            SalidaEr.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbNewLine & ex.Message)
            Return SalidaEr
        End Try
    End Function


    Private mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica
    Public Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            ParamGraf = mvar_ParamGraf
        End Get
        Set(ByVal value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' NP persists between calls until the next CreaInstancia, so AlturaEntrepiso reports the
    ''' height of the last building processed.
    ''' </summary>
    Private NP As Integer = 0
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim Perdida(5) As WELTEZO.RandomFunctions.VariableAleatoria

        ' mvar_Hentrepiso(NP) is read again here, so the array must still have that index when
        ' losses are computed.
        Perdida(1) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso)
        Perdida(2).Llena(Perdida(1).Central * 1.45, Perdida(1).Dispersion * 1.45, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Perdida(3).Llena(Perdida(1).Central * 1.25, Perdida(1).Dispersion * 1.25, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Perdida(4).Llena(Perdida(1).Central * 1.55, Perdida(1).Dispersion * 1.55, 0, 1, 1, TipoDistribucion.BetaPert, False)
        ' Slot 5 does not depend on the base damage in slot 1.
        Perdida(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Return Perdida
    End Function
    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return 0
        End Get
    End Property
    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Proyecto = "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            TipoFuncion = VulFactory.TiposFun.Inundacion
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Fecha = Date.Now
        End Get
    End Property

    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp() Then
                Descripcion = Descrip_ESP
            Else
                Descripcion = Descrip_ING
            End If
        End Get
    End Property

End Class
''' <summary>
''' Flood model with a single storey height for every building, so it has no NP and no floor-count
''' threshold. Otherwise its flow from CreaInstancia to PerdidaRelativa matches the other three
''' classes.
''' </summary>
<Serializable> _
Public Class IMex_Bodega_01
    Implements R.ClasesVarias.IVul


    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Private mvar_cte_a As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante A")> _
    Public Property cte_A() As Double
        Get
            cte_A = mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property
    Private mvar_cte_b As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante B")> _
    Public Property cte_B() As Double
        Get
            cte_B = mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property
    Private mvar_cte_c As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante C")> _
    Public Property cte_C() As Double
        Get
            cte_C = mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
        End Set
    End Property
    Private mvar_Vmax As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")> _
    Public Property Vmax() As Single
        Get
            Vmax = mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property
    ''' <summary>
    ''' A plain Single rather than an array, so the same height applies whatever the building's
    ''' NoPisos is.
    ''' </summary>
    Private mvar_Hentrepiso As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")> _
    Public Property H_entrepiso() As Single
        Get
            H_entrepiso = mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single)
            mvar_Hentrepiso = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored height directly; no CreaInstancia call is needed first.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        AlturaEntrepiso = Me.mvar_Hentrepiso
    End Function
    Private mvar_DescripEspañol As String
    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Descrip_ESP = mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    Private mvar_DescripIngles As String
    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Descrip_ING = mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property
    Public ReadOnly Property Amenaza() As HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Amenaza = HazardGrid.TipoAmenaza.Inundación
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Creador = "Sistema R"
        End Get
    End Property
    Private a, b, c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Piso As Byte

    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim SalidaEr As New ArrayList
        Dim ci As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        R.ClasesVarias.VulUtilerias.CargarIdioma(ci)
        My.Resources.Mensajes.Culture = ci
        Try
            ' There is no floor-count check here; NoPisos is stored only to be handed to the
            ' damage function.
            mvarNoDePisos = Edificio.NoPisos
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso()
            ' Same scaling as the other classes but with the single height. For example, H 2.5 and
            ' cte_A 1 give a = 0.6/15.625 = 0.0384. A zero height gives infinity or NaN here
            ' instead of an exception.
            a = 0.6 * mvar_cte_a / (Me.mvar_Hentrepiso ^ 3)
            b = 0.6 * mvar_cte_b / (Me.mvar_Hentrepiso ^ 2)
            c = 0.6 * mvar_cte_c / Me.mvar_Hentrepiso

            ' Again reduces to 0.6 times the sum of the constants, narrowed to Single when stored.
            Dmax = a * Me.mvar_Hentrepiso ^ 3 + b * Me.mvar_Hentrepiso ^ 2 + c * Me.mvar_Hentrepiso
            Return SalidaEr
        Catch ex As Exception
            SalidaEr.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbNewLine & ex.Message)
            Return SalidaEr
        End Try
    End Function


    Private mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica
    Public Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            ParamGraf = mvar_ParamGraf
        End Get
        Set(ByVal value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' Same slot layout as the other classes, with the single stored height passed to the damage
    ''' function.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim Perdida(5) As WELTEZO.RandomFunctions.VariableAleatoria

        ' Slot 1 comes from the damage function using the single height and the fields set by
        ' CreaInstancia.
        Perdida(1) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso)
        Perdida(2).Llena(Perdida(1).Central * 1.45, Perdida(1).Dispersion * 1.45, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Perdida(3).Llena(Perdida(1).Central * 1.25, Perdida(1).Dispersion * 1.25, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Perdida(4).Llena(Perdida(1).Central * 1.55, Perdida(1).Dispersion * 1.55, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Perdida(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.BetaPert, False)
        Return Perdida
    End Function
    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return 0
        End Get
    End Property
    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Proyecto = "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            TipoFuncion = VulFactory.TiposFun.Inundacion
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    ''' <summary>
    ''' Like the other classes, this gives the current time on every read.
    ''' </summary>
    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Fecha = Date.Now
        End Get
    End Property

    ''' <summary>
    ''' The language choice is made at read time, so changing the language setting changes the text
    ''' returned without touching the stored descriptions.
    ''' </summary>
    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp() Then
                Descripcion = Descrip_ESP
            Else
                Descripcion = Descrip_ING
            End If
        End Get
    End Property

End Class
