' Tsunami vulnerability model for Mexico, exposed through IVul. Properties hold three
' coefficients, a maximum velocity and an inter-story height. CreaInstancia turns these, plus a
' building's elevation and z coordinate, into the fields a, b, c and Dmax. PerdidaRelativa then
' gives those fields and an intensity to vulParametrica for building, contents and convenio loss
' distributions. The call order matters: CreaInstancia first, and again whenever a parameter
' changes.
Imports System.Globalization
Imports WELTEZO.RandomFunctions
Imports R.ClasesVarias
Imports WELTEZO.HazardGrid
Imports System.ComponentModel
Imports Crisis.Geometry
Imports WELTEZO.CopiaProfunda

<Serializable()> Public Class MMex_Palapas
    Implements IVul
    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    ''' <summary>
    ''' Inter-story height in metres, per its description. It sets the scale of a, b and c and is
    ''' passed as-is to both vulParametrica calls.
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
    ''' CreaInstancia writes these and PerdidaRelativa reads them; they are zero before
    ''' CreaInstancia first runs.
    ''' </summary>
    Dim b As Double
    Dim c As Double
    ''' <summary>
    ''' Storing the Double sum into this Single narrows it.
    ''' </summary>
    Dim Dmax As Single
    'Declaracion de variables constantes para una aplicación
    Dim mvarNoDePisos As Integer
    Dim SobreElevacion As Double
    Dim Coordz As Double
    Dim Piso As Byte
    Private mvar_ParamGraf As New ClaseGrafica
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Of MMex_Palapas)(Me)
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
    ''' The list comes back empty on success, or with one error text if anything inside the Try
    ''' throws. Edificio contributes only SobreElevacion and Coordz, and the floor count and floor
    ''' are set to 1 and 0.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements IVul.CreaInstancia
        Dim Salida As New ArrayList
        Dim CultOriginal As CultureInfo
        CultOriginal = My.Resources.Mensajes.Culture
        ' The culture is captured before CargarIdioma and put back afterwards, so the language
        ' load does not alter the Mensajes culture.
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
            ' Each constant is multiplied by 0.6 and divided by the height to its term's power.
            ' Taking A=3, B=0, C=1 and H=1 gives a=1.8, b=0 and c=0.6.
            c = 0.6 * (mvar_cte_c) / mvar_Hentrepiso
            ' The powers of the height cancel, leaving Dmax=0.6*(A+B+C): 1.8+0+0.6=2.4 for the
            ' values above. A zero height raises no exception, since the Double divisions produce
            ' infinities or NaN, and Dmax is then NaN.
            Dmax = (a * (mvar_Hentrepiso ^ 3)) + (b * (mvar_Hentrepiso ^ 2)) + (c * mvar_Hentrepiso)

            Return Salida
        Catch e As Exception
            ' The error text combines the localized ErrorInstancia message, this object's ToString
            ' and, after a line break, the exception message.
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
            ' Returns the current time whenever read.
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
        ' Valid indices are 0 to 5, with index 0 left unset. The building value is computed before
        ' contents because contents depend on it; Param is ignored.
        Dim Resultado(5) As VariableAleatoria
        'calcula la vulnerabilidad de inmuebles
        Resultado(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, _
                                                          a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, _
                                                          SobreElevacion, Piso, Coordz)
        'calcula la vulnerabilidad de contenidos
        Resultado(2).Llena(Resultado(1).Central / 2, Resultado(1).Central / 2, 0, 1, 1, TipoDistribucion.Uniforme, False)
        ' Contents come from half of the building's central value, passed twice to Llena as a
        ' uniform distribution; slot 3 copies slot 2.
        Resultado(3) = Resultado(2)
        'calcula la vulnerabilidad de convenio
        Resultado(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, _
                                                          a, b, c, mvar_Hentrepiso, mvar_Vmax, _
                                                          SobreElevacion, Piso, Coordz)
        ' The convenio damage uses every building input except the floor count; slot 5 copies slot
        ' 4.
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
    ''' Shown under Parámetros with these captions in a property grid. A change only takes effect in
    ''' PerdidaRelativa after CreaInstancia is run again.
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
    ''' Browsable(False) keeps these texts out of the grid; Descripcion returns the Spanish or
    ''' English one according to VulUtilerias.IdiomaEsp.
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
