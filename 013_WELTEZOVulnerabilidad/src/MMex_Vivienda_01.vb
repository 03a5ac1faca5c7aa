' Parametric tsunami vulnerability model for Mexican dwellings. CreaInstancia reads the building's
' storey count, floor, elevation and Z coordinate, and picks the storey height for low or tall
' buildings. It then stores the derived coefficients a, b, c and Dmax in the instance.
' PerdidaRelativa depends on that state. It gets one damage variable from DañoTsunamiInmueble and
' another from DañoTsunamiConvenio, and fills the remaining slots from those two. cte_C starts at
' a preset value, while cte_A and cte_B start at zero.
Imports R.ClasesVarias
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions

<Serializable()> _
Public Class MMex_Vivienda_01
    Implements IVul
    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    ''' <summary>
    ''' Starting value of cte_C for a new instance. The other two constants have no initializer and
    ''' start at zero.
    ''' </summary>
    Private mvar_cte_c As Double = 1.0858
    Private mvar_Vmax As Single
    ''' <summary>
    ''' Element 0 holds the height for buildings up to three storeys and element 1 the height for
    ''' taller ones.
    ''' </summary>
    Private mvar_Hentrepiso() As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    'Variable comunes en todas las funciones
    Private a, b, c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    ''' <summary>
    ''' Z coordinate of the building. CreaInstancia stores it and both tsunami damage functions
    ''' receive it.
    ''' </summary>
    Private CoordZ As Double
    Private Piso As Byte
    Private mvar_ParamGraf As New ClaseGrafica

    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Dim temp As MMex_Vivienda_01
        temp = CopiaProfunda.CopiaProfunda.SuperClon(Me)

        Return temp
    End Function
    ''' <summary>
    ''' Reads at NP, which is 0 until CreaInstancia has seen a building with more than three
    ''' storeys.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso(NP)
    End Function
    ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Return WELTEZO.HazardGrid.TipoAmenaza.Tsunami
        End Get
    End Property
    ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property
    ''' <summary>
    ''' Index chosen in CreaInstancia and reused by AlturaEntrepiso and PerdidaRelativa.
    ''' </summary>
    Private NP As Int32
    ''' <summary>
    ''' Returns an empty list when the instance is ready, or one message naming the class and the
    ''' exception otherwise. The fields set before a failing line keep their new values.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements IVul.CreaInstancia
        Dim coll As New System.Collections.ArrayList


        ' CargarIdioma receives the culture, and the result is written back so the ErrorInstancia
        ' text matches it.
        Dim CI As System.Globalization.CultureInfo
        CI = My.Resources.Mensajes.Culture
        R.ClasesVarias.VulUtilerias.CargarIdioma(CI)
        My.Resources.Mensajes.Culture = CI

        Try
            ' Storey counts 1 to 3 use element 0 and 4 or more use element 1. A building above
            ' three storeys therefore needs a two-element array, or the read below throws into the
            ' Catch.
            mvarNoDePisos = Edificio.NoPisos
            NP = 0
            If mvarNoDePisos > 3 Then NP = 1
            SobreElevacion = Edificio.SobreElevacion
            ' The building's floor is stored in a Byte field and passed to both damage functions.
            Piso = Edificio.Piso
            CoordZ = Edificio.Coordenadas.z
            ' Dividing each constant by the matching power of the chosen height means the
            ' polynomial at that height sums to 0.6 times the constants.
            a = 0.6 * mvar_cte_a / (mvar_Hentrepiso(NP) ^ 3)
            b = 0.6 * mvar_cte_b / (mvar_Hentrepiso(NP) ^ 2)
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso(NP)
            ' With cte_A and cte_B left at zero and the preset cte_C of 1.0858, Dmax is 0.6 ·
            ' 1.0858 = 0.65148 for any nonzero height.
            Dmax = a * (mvar_Hentrepiso(NP)) ^ 3 + b * (mvar_Hentrepiso(NP)) ^ 2 + c * (mvar_Hentrepiso(NP))

            Return coll
        Catch ex As Exception
            coll.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & ControlChars.NewLine & ex.Message)
            Return coll
        End Try

    End Function
    ''' <summary>
    ''' The language check happens at every read.
    ''' </summary>
    ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get

    End Property
    ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property
    ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.MEXICO
        End Get
    End Property
    Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property
    ''' <summary>
    ''' Slots 1 to 5 are filled. Slot 0 keeps its default.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim vEdif(5) As VariableAleatoria
        ' Slot 1 is the building damage for the given intensity, using storey count, floor,
        ' elevation, Z coordinate and the stored coefficients.
        vEdif(1) = WELTEZO.Vulnerabilidad.vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, CoordZ)
        ' Slot 2 takes half of slot 1's central value as both its central value and its
        ' dispersion, not using slot 1's dispersion. A central value of 0.5 gives 0.25 and 0.25.
        vEdif(2).Llena(vEdif(1).Central / 2, vEdif(1).Central / 2, 0, 1, 1, TipoDistribucion.lognormal_t, False)
        ' Slot 3 is assigned the same value as slot 2.
        vEdif(3) = vEdif(2)
        ' Slot 4 comes from DañoTsunamiConvenio, which takes the same inputs except the storey
        ' count. Slot 5 repeats it.
        vEdif(4) = WELTEZO.Vulnerabilidad.vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvar_Vmax, SobreElevacion, Piso, CoordZ)
        vEdif(5) = vEdif(4)
        Return vEdif


    End Function
    ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property
    ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.Parametrica
        End Get
    End Property
    <System.ComponentModel.Category("Parámetros"), _
    System.ComponentModel.Description("Constante A")> _
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros"), _
    System.ComponentModel.Description("Constante B")> _
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros"), _
    System.ComponentModel.Description("Constante C")> _
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros"), _
    System.ComponentModel.Description("Velocidad máxima")> _
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property
    ''' <summary>
    ''' Replacing the heights affects losses only after CreaInstancia recomputes the coefficients.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), _
    System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")> _
    Public Property H_entrepiso() As Single()
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value() As Single)
            mvar_Hentrepiso = value
        End Set
    End Property
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property
End Class
