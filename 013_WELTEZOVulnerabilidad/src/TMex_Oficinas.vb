' Tsunami vulnerability model for Mexican buildings that turns three constants, two story heights
' and a maximum velocity into damage random variables. CreaInstancia must run first. It reads the
' building's floor count, elevation, floor and z coordinate, picks the story height that applies,
' and stores the derived coefficients a, b, c and Dmax in instance fields. PerdidaRelativa then
' passes those fields, with each intensity, to the VulParametrica tsunami damage functions, while
' the remaining IVul members return fixed values.
Imports System.ComponentModel
Imports WELTEZO.HazardGrid.TipoAmenaza
Imports R.ClasesVarias
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions

<Serializable()> Public Class TMex_Oficinas
    Implements IVul

    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    ''' <summary>
    ''' Index 0 holds the story height for buildings of up to three floors and index 1 the height
    ''' for taller ones, so a second element is needed before a building of four or more floors is
    ''' instanced.
    ''' </summary>
    Private mvar_Hentrepiso() As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String

    Private a As Double
    Private b As Double
    Private c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Coordz As Double
    Private Piso As Byte

    Private mvar_ParamGraf As New ClaseGrafica
    Private NP As Integer = 0

    #Region "Implementación IVul"

    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function


    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso(NP)
    End Function

    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Return TipoAmenaza.Tsunami
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property


    ''' <summary>
    ''' Prepares the instance for one building and returns the error messages it met; an empty list
    ''' means the fields PerdidaRelativa reads are set.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements IVul.CreaInstancia
        Dim ListError As New ArrayList()
        Dim Cultura As Globalization.CultureInfo

        Cultura = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(Cultura)
        My.Resources.Mensajes.Culture = Cultura


        Try
            mvarNoDePisos = Edificio.NoPisos
            ' NP is reset on every call, so a low-rise building instanced after a taller one goes
            ' back to index 0.
            NP = 0
            If mvarNoDePisos > 3 Then NP = 1

            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso
            Dim Coords As Crisis.Geometry.PointType = Edificio.Coordenadas
            Coordz = Coords.z


            ' Scaling each constant by 0.6 and dividing by the height raised to its term's power
            ' makes a*H^3, b*H^2 and c*H each equal 0.6 times one constant.
            a = 0.6 * mvar_cte_a / (mvar_Hentrepiso(NP) ^ 3)
            b = 0.6 * mvar_cte_b / (mvar_Hentrepiso(NP) ^ 2)
            c = 0.6 * mvar_cte_c / (mvar_Hentrepiso(NP))
            ' Dmax is the cubic evaluated at the story height, i.e. 0.6*(cte_a+cte_b+cte_c);
            ' constants 1, 2 and 3 with H = 3 give a ≈ 0.0222, b ≈ 0.1333, c = 0.6 and Dmax = 0.6
            ' + 1.2 + 1.8 = 3.6.
            Dmax = a * mvar_Hentrepiso(NP) ^ 3 + b * mvar_Hentrepiso(NP) ^ 2 + c * mvar_Hentrepiso(NP)

            Return ListError

        Catch Err As Exception
            ' Any exception, such as an unset height array or a missing second height, becomes one
            ' message naming this instance; fields assigned before the failure keep their new
            ' values.
            ListError.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbCrLf & Err.Message)
            Return ListError
        End Try

    End Function


    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp() Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements IVul.Pais
        Get
            Return R.ClasesVarias.ID_Pais.MEX
        End Get
    End Property

    Public Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal Value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = Value
        End Set
    End Property


    Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        ' An upper bound of 5 gives slots 0 to 5, and slot 0 is left unassigned.
        Dim v(5) As VariableAleatoria
        v(1) = VulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)
        ' Slot 2 is triangular, with both of its first two arguments set to half of slot 1's
        ' central value; a central value of 0.4 gives 0.2 and 0.2, and slot 3 takes the same
        ' value.
        v(2).Llena(v(1).Central / 2.0, v(1).Central / 2.0, 0, 1, 1, TipoDistribucion.Triangular, False)
        v(3) = v(2)

        ' Slots 4 and 5 come from the convenio damage function, which receives the same inputs as
        ' slot 1 except the floor count.
        v(4) = VulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvar_Vmax, SobreElevacion, Piso, Coordz)
        v(5) = v(4)

        Return v
    End Function

    Public ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return R.ClasesVarias.VulFactory.TiposFun.Param
        End Get
    End Property


#End Region


    #Region "Parámetros"
    <Category("Parámetros"), Description("Constante A")> Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal Value As Double)
            mvar_cte_a = Value
        End Set
    End Property

    <Category("Parámetros"), Description("Constante B")> Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal Value As Double)
            mvar_cte_b = Value
        End Set
    End Property

    <Category("Parámetros"), Description("Constante C")> Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal Value As Double)
            mvar_cte_c = Value
        End Set
    End Property

    <Category("Parámetros"), Description("Velocidad máxima")> Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Single)
            mvar_Vmax = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored array itself; changed heights reach a, b, c and Dmax only when
    ''' CreaInstancia runs again.
    ''' </summary>
    <Category("Parámetros"), Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")> Public Property H_entrepiso() As Single()
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single())
            mvar_Hentrepiso = Value
        End Set
    End Property
    #End Region

    #Region "Descripciones"
    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property

    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property
    #End Region

End Class
