' Tsunami vulnerability model for one building class, exposed through IVul with Mexico as its
' country. Three coefficients, a maximum velocity and an inter-story height are edited as
' properties. CreaInstancia combines them with a building's elevation data and stores the results
' in the instance fields a, b, c and Dmax. PerdidaRelativa passes those fields to vulParametrica
' to get loss distributions for an intensity. CreaInstancia must therefore run first, and again
' after any parameter change.
Imports System.Globalization
Imports WELTEZO.RandomFunctions
Imports R.ClasesVarias
Imports WELTEZO.HazardGrid
Imports System.ComponentModel
Imports Crisis.Geometry
Imports WELTEZO.CopiaProfunda

<Serializable()> Public Class MMex_Autos
    Implements IVul
    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    ''' <summary>
    ''' Inter-story height in metres, per its property description. It is the divisor for a, b and
    ''' c, and is also passed directly to both damage functions.
    ''' </summary>
    Private mvar_Hentrepiso As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String

    '----------------------------------------------
    'Estimaciones previas
    '----------------------------------------------
    'Estimaciones con respecto al problema
    Dim a As Double
    ''' <summary>
    ''' Written by CreaInstancia and read by PerdidaRelativa; these hold zero until the first
    ''' CreaInstancia call.
    ''' </summary>
    Dim b As Double
    Dim c As Double
    ''' <summary>
    ''' Declared Single, so the Double sum assigned to it in CreaInstancia is narrowed when stored.
    ''' </summary>
    Dim Dmax As Single
    'Declaracion de variables constantes para una aplicación
    Dim mvarNoDePisos As Integer
    Dim SobreElevacion As Double
    Dim Coordz As Double
    Dim Piso As Byte
    Private mvar_ParamGraf As New ClaseGrafica
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Of MMex_Autos)(Me)
    End Function
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function

    Public ReadOnly Property Amenaza() As TipoAmenaza Implements IVul.Amenaza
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
    ''' Returns an empty list when nothing throws, or a list with one error text when the Try fails.
    ''' Only SobreElevacion and Coordz come from Edificio; the floor count and the floor are fixed
    ''' at 1 and 0.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements IVul.CreaInstancia
        Dim Salida As New ArrayList
        Dim CultOriginal As CultureInfo
        ' The Mensajes culture is read before CargarIdioma and written back after it, so loading
        ' the language leaves that culture as it was on entry.
        CultOriginal = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(CultOriginal)
        My.Resources.Mensajes.Culture = CultOriginal
        Try
            mvarNoDePisos = 1
            SobreElevacion = Edificio.SobreElevacion
            Coordz = Edificio.Coordenadas.z
            Piso = 0
            '//////////////////////////////////
            '// Calculos previos
            '/////////////////////////////////

            a = 0.6 * (mvar_cte_a) / (mvar_Hentrepiso ^ 3)
            ' estimación sin respecto al tiempo para evaluar la Dmax 
            b = 0.6 * (mvar_cte_b) / (mvar_Hentrepiso ^ 2)
            ' Each constant is scaled by 0.6 and divided by the height raised to the power of its
            ' term. For A=1, B=2, C=3 and H=3 this gives a=0.6/27≈0.0222, b=1.2/9≈0.1333 and
            ' c=1.8/3=0.6.
            c = 0.6 * (mvar_cte_c) / mvar_Hentrepiso
            ' The height powers cancel, so Dmax equals 0.6*(A+B+C), here 0.6+1.2+1.8=3.6. A zero
            ' height throws nothing: Double division yields infinities or NaN, and Dmax comes out
            ' as NaN.
            Dmax = (a * (mvar_Hentrepiso ^ 3)) + (b * (mvar_Hentrepiso ^ 2)) + (c * mvar_Hentrepiso)

            Return Salida
        Catch e As Exception
            ' Joins the localized ErrorInstancia text, this object's ToString and, on a new line,
            ' the exception message.
            Salida.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbCrLf & e.Message)
            Return Salida
        End Try
    End Function

    <Browsable(False)> Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get

    End Property

    <Browsable(False)> Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            ' Gives the current time on each read.
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    <Browsable(False)> Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        ' Indices run from 0 to 5, and index 0 stays unset. Building damage is computed first
        ' because the contents values derive from it; Param is not read.
        Dim Resultado(5) As VariableAleatoria
        'calcula la vulnerabilidad de inmuebles
        Resultado(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, _
                                                          a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, _
                                                          SobreElevacion, Piso, Coordz)
        'calcula la vulnerabilidad de contenidos
        Resultado(2).Llena(Resultado(1).Central / 2, Resultado(1).Central / 2, 0, 1, 1, TipoDistribucion.Uniforme, False)
        ' Contents use half of the building's central value, passed twice to Llena with a uniform
        ' distribution; slot 3 repeats slot 2.
        Resultado(3) = Resultado(2)
        'calcula la vulnerabilidad de convenio
        Resultado(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, _
                                                          a, b, c, mvar_Hentrepiso, mvar_Vmax, _
                                                          SobreElevacion, Piso, Coordz)
        ' The convenio call takes the same inputs as the building call except the floor count;
        ' slot 5 repeats slot 4.
        Resultado(5) = Resultado(4)
        Return Resultado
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

    Public ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.Ind
        End Get
    End Property
    ''' <summary>
    ''' Description and Category show these properties under Parámetros in a property grid. Edits
    ''' reach PerdidaRelativa only after CreaInstancia runs again.
    ''' </summary>
    <Description("Constante A"), Category("Parámetros")> _
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property

    <Description("Constante B"), Category("Parámetros")> _
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property

    <Description("Constante C"), Category("Parámetros")> _
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
        End Set
    End Property

    <Description("Velocidad máxima"), Category("Parámetros")> _
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property

    <Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos"), Category("Parámetros")> _
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            mvar_Hentrepiso = value
        End Set
    End Property

    ''' <summary>
    ''' Browsable(False) hides the stored texts from the grid; Descripcion returns one of them
    ''' according to VulUtilerias.IdiomaEsp.
    ''' </summary>
    <Browsable(False)> Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property
    <Browsable(False)> Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property
    
End Class
