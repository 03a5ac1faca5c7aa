' Tsunami vulnerability entry for Mexico, exposed through IVul, built from three editable curve
' constants, a storey height and a maximum velocity. CreaInstancia reads the building's water
' elevation and z coordinate and caches the scaled coefficients a, b, c and Dmax, so it has to run
' before PerdidaRelativa. PerdidaRelativa hands those cached fields to vulParametrica for the
' building and agreement slots and derives the other slots from them.
Imports WELTEZO.HazardGrid
Imports System.ComponentModel
Imports R.ClasesVarias
Imports System.Globalization
Imports WELTEZO.RandomFunctions
Imports Crisis.Geometry

<Serializable>
Public Class TMex_Caminos
    Implements IVul

#Region "Parámetros para parte paramétrica"
    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single
#End Region

    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    Dim Piso As Byte
    Dim mvar_ParamGraf As New ClaseGrafica


    Dim a, b, c As Double
    Dim Dmax As Single

    ''' <summary>
    ''' CreaInstancia fixes this at 1; it is the storey count given to DañoTsunamiInmueble.
    ''' </summary>
    Dim mvarNoDePisos As Integer
    Dim SobreElevacion As Double 'Elevación del agua
    Dim Coordz As Double  'Elevación del edificio

    Public Function SuperClon() As IVul Implements IVul.SuperClon
        'Devuelve una copia del objeto actual  
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function
    ReadOnly Property Amenaza() As TipoAmenaza Implements IVul.Amenaza
        Get
            Return TipoAmenaza.Tsunami
        End Get

    End Property
    ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim ResError As New ArrayList

        ' The culture goes through CargarIdioma and is written back, so the ErrorInstancia text in
        ' the Catch uses whatever culture that call leaves.
        Dim Idioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        CargarIdioma(Idioma)
        My.Resources.Mensajes.Culture = Idioma

        'Asignar valores al centro de la curva
        Try
            ' A failure anywhere in this block, for instance a Nothing Edificio, ends up as a
            ' single message in the returned list; an empty list means the curve was set.
            mvarNoDePisos = 1
            SobreElevacion = Edificio.SobreElevacion
            Coordz = Edificio.Coordenadas.z

            Piso = 0
            'Curva para inmueble
            a = (0.6 * mvar_cte_a) / (mvar_Hentrepiso ^ 3)
            b = (0.6 * mvar_cte_b) / (mvar_Hentrepiso ^ 2)
            c = (0.6 * mvar_cte_c) / (mvar_Hentrepiso)

            ' Example: cte_A = 2, cte_B = 0, cte_C = 1 and H = 2 give a = 0.15, b = 0, c = 0.3 and
            ' Dmax = 1.2 + 0 + 0.6 = 1.8, i.e. 0.6 × 3; the Double result is narrowed to Single.
            Dmax = a * (mvar_Hentrepiso ^ 3) + b * (mvar_Hentrepiso ^ 2) + c * (mvar_Hentrepiso)
            Return ResError

        Catch ex As Exception
            ResError.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbCrLf & ex.Message)
            Return ResError
        End Try

    End Function
    ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If IdiomaEsp() Then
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
            Return ID_Pais.Mexico
        End Get
    End Property

    Property ParamGraf As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set
            mvar_ParamGraf = Value
        End Set
    End Property

    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As RandomFunctions.VariableAleatoria() Implements IVul.PerdidaRelativa
        ' Index 0 is left at its default. Slot 1 holds the building damage, slot 2 the contents
        ' using half of slot 1's central value for both of its first two Llena arguments (0.5
        ' gives 0.25 and 0.25), slot 3 repeats slot 2, slot 4 is the agreement method, which is
        ' not given the storey count, and slot 5 repeats slot 4.
        Dim Danios(5) As VariableAleatoria

        'Inmueble
        Danios(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)

        'Contenido
        'Metodo paramétrico
        Danios(2).Llena(Danios(1).Central / 2, Danios(1).Central / 2, 0, 1, 1, TipoDistribucion.Normal, False)

        'Metodo Blake
        Danios(3) = Danios(2)

        'Metodo con convenio
        Danios(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvar_Vmax, SobreElevacion, Piso, Coordz)

        'Otros Miltiples      
        Danios(5) = Danios(4)
        Return Danios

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
            Return VulFactory.TiposFun.Tsunami
        End Get
    End Property

#Region "Parámetros para parte paramétrica"
    ''' <summary>
    ''' Only the scaled copies a, b, c and Dmax reach the damage calls, so a new value takes effect
    ''' after the next CreaInstancia.
    ''' </summary>
    <CategoryAttribute("Parámetros"),
        Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal Value As Double)
            mvar_cte_a = Value
        End Set
    End Property

    <CategoryAttribute("Parámetros"),
    Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal Value As Double)
            mvar_cte_b = Value
        End Set
    End Property

    <CategoryAttribute("Parámetros"),
        Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal Value As Double)
            mvar_cte_c = Value
        End Set
    End Property

    <CategoryAttribute("Parámetros"),
       Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Single)
            mvar_Vmax = Value
        End Set
    End Property

    ''' <summary>
    ''' Read both when scaling the constants and directly by the damage calls.
    ''' </summary>
    <CategoryAttribute("Parámetros"),
     Description("Altura de entrepiso en metros")>
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single)
            mvar_Hentrepiso = Value
        End Set
    End Property
#End Region

    <Browsable(False)> 'no hacerla editable 
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set
            mvar_DescripEspañol = Value
        End Set
    End Property

    <Browsable(False)> 'no hacerla editable 
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set
            mvar_DescripIngles = Value
        End Set
    End Property
End Class
