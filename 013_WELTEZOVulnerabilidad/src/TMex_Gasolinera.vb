' Implements a parametric tsunami vulnerability model for Mexico via IVul, configured by three
' constants, a maximum velocity and a storey height. CreaInstancia must be called before
' PerdidaRelativa: it captures the building's floor count, elevation, floor number and z
' coordinate, and computes coefficients a, b, c and their total Dmax. PerdidaRelativa hands these,
' with the intensity, to DañoTsunamiInmueble and DañoTsunamiConvenio and gathers the results into
' a six-slot array. The remaining members expose fixed metadata or stored values.
Imports System.Globalization
Imports R.ClasesVarias
Imports WELTEZO.Vulnerabilidad.VulParametricas
Imports WELTEZO.RandomFunctions
Imports WELTEZO.HazardGrid
Imports Crisis.Geometry


<Serializable()>
Public Class TMex_Gasolinera
    Implements IVul

#Region "Parametros funcion TMex_TipoD"
    ''' <summary>
    ''' Listed under Parámetros in a property grid. CreaInstancia derives a as 0.6 times this value
    ''' over H_entrepiso cubed.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Constante A")> _
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal Value As Double)
            mvar_cte_a = Value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Constante B")> _
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal Value As Double)
            mvar_cte_b = Value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Constante C")> _
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal Value As Double)
            mvar_cte_c = Value
        End Set
    End Property

    ''' <summary>
    ''' Vmax plays no part in CreaInstancia; PerdidaRelativa forwards it to both damage functions.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Velocidad máxima")> _
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Single)
            mvar_Vmax = Value
        End Set
    End Property

    ''' <summary>
    ''' All three coefficients are divided by this value. A zero makes them infinite or NaN under
    ''' Double rules without throwing, so the Catch does not report it.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")> _
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single)
            mvar_Hentrepiso = Value
        End Set
    End Property
#End Region

#Region " Variables privadas "
    ''' <summary>
    ''' a, b and c are filled in by CreaInstancia and remain zero until then.
    ''' </summary>
    Private a As Double
    Private b As Double
    Private c As Double
    ''' <summary>
    ''' Dmax is a Single, so the Double total from CreaInstancia is rounded on assignment.
    ''' </summary>
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Coordz As Double
    ''' <summary>
    ''' As a Byte, Piso can only hold 0 to 255.
    ''' </summary>
    Private Piso As Byte
#End Region

    Public Function SuperClon() As R.ClasesVarias.IVul Implements IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public ReadOnly Property Amenaza() As HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Return TipoAmenaza.Tsunami
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Creador = "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Readies the model for one building. The returned list is empty on success and holds one
    ''' message on failure; no exception reaches the caller.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim mlocStr As New ArrayList

        ' The message resource culture goes through VulUtilerias.CargarIdioma and back, so the
        ' Catch builds its error text in that culture.
        Dim cultAct As CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(cultAct)
        My.Resources.Mensajes.Culture = cultAct

        ' When Edificio is Nothing, reading its first property throws and the Catch reports it as
        ' a message. Fields set before the failure are not rolled back.
        Try
            'no hay que hacer nada solo pasar la propiedad
            mvarNoDePisos = Edificio.NoPisos
            'numero de pisos sobre nivel del piso
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso
            Dim p As Crisis.Geometry.PointType = Edificio.Coordenadas
            ' Only the elevation coordinate z of the building point is kept.
            Coordz = p.z
            'obtiene las cosntantes
            ' Conversión cte pasto
            a = 0.6 * cte_A / (H_entrepiso ^ 3)
            ' Each constant is scaled by 0.6 and divided by the power of H_entrepiso used with it,
            ' so that a*H^3, b*H^2 and c*H recover 0.6 times each constant.
            b = 0.6 * cte_B / (H_entrepiso ^ 2)
            c = 0.6 * cte_C / H_entrepiso
            ' Dmax works out to 0.6*(cte_A+cte_B+cte_C) for any height. Constants 2, 1, 0 with H=2
            ' give a=0.15, b=0.15, c=0 and Dmax=1.2+0.6+0=1.8.
            Dmax = a * (H_entrepiso ^ 3) + b * (H_entrepiso ^ 2) + c * H_entrepiso
            Return mlocStr
        Catch exc As Exception
            ' The message is the localized error prefix, the type name from ToString, a line break
            ' and the exception text.
            mlocStr.Add(My.Resources.Mensajes.ErrorInstancia & ToString() & vbCrLf & exc.Message)
            Return mlocStr
        End Try

    End Function


    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            ' Returns the Spanish or English text depending on the VulUtilerias language flag.
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gives the same stored value as H_entrepiso.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function

    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            ' Produces the current time every time it is read.
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.Mexico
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
    ''' <summary>
    ''' Created with the instance, so ParamGraf is not Nothing until a caller assigns Nothing.
    ''' </summary>
    Private mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica

    ''' <summary>
    ''' Reads the fields CreaInstancia sets. Without that call, all coefficients, Dmax and building
    ''' values passed on are zero.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As RandomFunctions.VariableAleatoria() Implements IVul.PerdidaRelativa
        ' Indices 0 to 5 exist, and index 0 is never filled here.
        Dim Res(5) As RandomFunctions.VariableAleatoria

        ' The building damage call is the only one here that receives the floor count.
        Res(1) = DañoTsunamiInmueble(Intensidad,
            Dmax, a, b, c, H_entrepiso, mvarNoDePisos, Vmax, SobreElevacion, Piso, Coordz)

        ' Uses half of Res(1).Central as both leading arguments, then 0, 1, 1, a Beta type and
        ' False. A Central of 0.5 gives 0.25 and 0.25.
        Res(2).Llena(Res(1).Central / 2, Res(1).Central / 2, 0, 1, 1, TipoDistribucion.Beta, False)

        ' Res(3) is set to the same value as Res(2).
        Res(3) = Res(2)

        ' Gets the same inputs as the building call except the floor count. Res(5) duplicates
        ' Res(4).
        Res(4) = DañoTsunamiConvenio(Intensidad,
            Dmax, a, b, c, H_entrepiso, Vmax, SobreElevacion, Piso, Coordz)
        Res(5) = Res(4)

        Return Res
    End Function


    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            ' Proyecto shares its fixed label with Creador.
            Proyecto = "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            ' Identifies this model to VulFactory as a parametric function.
            TipoFuncion = R.ClasesVarias.VulFactory.TiposFun.Parametricas
        End Get
    End Property

    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property

    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property

    ''' <summary>
    ''' None of these fields is initialized, so the constants, Vmax and H_entrepiso are zero until
    ''' set.
    ''' </summary>
    Private mvar_cte_a As Double 'copia local
    Private mvar_cte_b As Double 'copia local
    Private mvar_cte_c As Double 'copia local
    Private mvar_Vmax As Single 'copia local
    Private mvar_Hentrepiso As Single 'copia local
    Private mvar_DescripEspañol As String 'copia local
    Private mvar_DescripIngles As String 'copia local


End Class
