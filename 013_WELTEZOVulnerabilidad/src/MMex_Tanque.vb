' Tsunami vulnerability model, tagged for Mexico, that converts a flow intensity into
' relative-loss random variables. The three constants, maximum velocity and storey height are set
' through the public properties, and CreaInstancia uses them with one building's data to derive
' the coefficients a, b, c and the cap Dmax. PerdidaRelativa depends only on that derived state,
' so CreaInstancia must be called first and repeated after any parameter change. Setup failures
' are handed back as text in a list instead of being thrown.
Imports R.ClasesVarias
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
Imports WELTEZO.CopiaProfunda

<Serializable()>
Public Class MMex_Tanque
    Implements IVul
    ''' <summary>
    ''' User-entered inputs; coefficients built from them stay as they were until CreaInstancia runs
    ''' again.
    ''' </summary>
    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single

    ''' <summary>
    ''' Derived state written by CreaInstancia and read by PerdidaRelativa; before the first
    ''' CreaInstancia call every one of these is zero.
    ''' </summary>
    Private a As Double
    Private b As Double
    Private c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Coordz As Double
    Private Piso As Byte

    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function
    Public ReadOnly Property Amenaza As TipoAmenaza Implements IVul.Amenaza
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
    ''' Prepares one building: the floor count is set to 1 and Piso to 0, elevation and the z
    ''' coordinate come from Edificio, and the constants are scaled. An empty list means success;
    ''' otherwise it contains one message combining the resource error text, this type's name and
    ''' the exception message.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim M As New ArrayList
        VulUtilerias.CargarIdioma(My.Resources.Mensajes.Culture)
        Try
            mvarNoDePisos = 1
            SobreElevacion = Edificio.SobreElevacion
            Coordz = Edificio.Coordenadas.z
            Piso = Byte.MinValue
            ' Each constant is multiplied by 0.6 and divided by the matching power of the storey
            ' height, so Dmax works out to 0.6 * (cte_A + cte_B + cte_C). Example: constants 1, 2,
            ' 3 and height 3 give a = 0.6/27 ≈ 0.0222, b = 1.2/9 ≈ 0.1333, c = 0.6 and Dmax = 3.6.
            a = 0.6 * mvar_cte_a / mvar_Hentrepiso ^ 3
            b = 0.6 * mvar_cte_b / mvar_Hentrepiso ^ 2
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso
            ' A zero height raises no exception, because Double division produces infinite or NaN
            ' values, and the returned list stays empty.
            Dmax = CSng(a * mvar_Hentrepiso ^ 3 + b * mvar_Hentrepiso ^ 2 + c * mvar_Hentrepiso)
            Return M

        Catch ex As Exception
            M.Add(My.Resources.Mensajes.ErrorInstancia & ToString() & vbNewLine & ex.Message)
            Return M
        End Try
    End Function
    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            ' Follows the shared VulUtilerias.IdiomaEsp flag, not any state of this instance.
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            ' Returns the current clock time on each read, not a stored date.
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    Dim mvar_ParamGraf As New ClaseGrafica
    Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param As Double()) As VariableAleatoria() Implements IVul.PerdidaRelativa
        ' Slots 1 through 5 are set: slot 1 from DañoTsunamiInmueble, which takes the floor count,
        ' and slot 4 from DañoTsunamiConvenio, which does not.
        Dim P(5) As VariableAleatoria
        P(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)
        ' Both of the first two arguments are half of slot 1's central value, with a Gaussian
        ' distribution; a central value of 0.4 yields 0.2 and 0.2.
        P(2).Llena(P(1).Central / 2, P(1).Central / 2, 0, 1, 1, TipoDistribucion.Gaussiana, False)
        ' Slot 3 takes what slot 2 holds; slot 5 takes what slot 4 holds.
        P(3) = P(2)
        P(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvar_Vmax, SobreElevacion, Piso, Coordz)
        P(5) = P(4)
        Return P
    End Function

    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.Param
        End Get
    End Property

    ''' <summary>
    ''' Category and Description group and label this value in a property grid; the constants only
    ''' feed the coefficient step in CreaInstancia.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"),
    System.ComponentModel.Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal Value As Double)
            mvar_cte_a = Value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros"),
    System.ComponentModel.Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal Value As Double)
            mvar_cte_b = Value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros"),
    System.ComponentModel.Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal Value As Double)
            mvar_cte_c = Value
        End Set
    End Property
    ''' <summary>
    ''' Passed unchanged to both damage functions in PerdidaRelativa.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"),
    System.ComponentModel.Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Single)
            mvar_Vmax = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Divides the constants in CreaInstancia, is returned by AlturaEntrepiso and goes to both
    ''' damage functions.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"),
    System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single)
            mvar_Hentrepiso = Value
        End Set
    End Property

    ''' <summary>
    ''' Descripcion selects one of these two texts.
    ''' </summary>
    Dim mvar_DescripEspañol As String
    Dim mvar_DescripIngles As String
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
