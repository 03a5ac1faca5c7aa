' Represents a flood vulnerability curve for one building type in Mexico and serves it through
' IVul. The coefficients cte_A, cte_B and cte_C, plus Vmax and H_entrepiso, are set through
' properties. CreaInstancia records the building's storeys, elevation and floor, and turns the
' coefficients into the cached a, b, c and Dmax. PerdidaRelativa uses only the cached values, so
' it must be called after CreaInstancia; before that every coefficient is zero. The remaining
' members return constants: the flood hazard, Mexico, a curve-type function and "Sistema R".
Imports R.ClasesVarias
Imports WELTEZO.RandomFunctions

<Serializable()> Public Class IMex_Bodega_03
    Implements R.ClasesVarias.IVul, IVul_Base

    'Coeficientes 
    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String

    'Otras variables propias
    Private a, b, c As Double
    ''' <summary>
    ''' The derived fields a, b, c and Dmax are overwritten on every CreaInstancia call. Dmax is
    ''' declared Single, so the Double result is narrowed when it is stored.
    ''' </summary>
    Private Dmax As Single

    Function SuperClon() As IVul Implements R.ClasesVarias.IVul.SuperClon
        SuperClon = WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function


    Public ReadOnly Property Amenaza As HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Return HazardGrid.TipoAmenaza.Inundación
        End Get
    End Property

    Public ReadOnly Property Creador As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property


    Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim MSGsalida As New ArrayList
        ' The culture goes through VulUtilerias.CargarIdioma and back into the message resources
        ' before any work, so the Catch text below comes out in that language.
        Dim Idioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(Idioma)
        My.Resources.Mensajes.Culture = Idioma
        Try
            '**********CODIGO OBLIGATORIO************
            mvarNoDePisos = Edificio.NoPisos
            ' These building values are assigned first and stay set even if the rescaling below
            ' throws. PerdidaRelativa reads them later.
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso
            '****************************************
            'CONSTANTES PARA LA CURVA DE VULNERABILIDAD DE INUNDACION
            a = 0.6 * mvar_cte_a / (mvar_Hentrepiso ^ 3)
            ' All three coefficients are scaled by 0.6 and divided by H_entrepiso to the power 3,
            ' 2 and 1. A zero height yields infinity or NaN rather than an exception.
            b = 0.6 * mvar_cte_b / (mvar_Hentrepiso ^ 2)
            c = 0.6 * mvar_cte_c / (mvar_Hentrepiso)
            ' Dmax simplifies to 0.6 × (cte_A + cte_B + cte_C). For example, cte_A = 2, cte_B = 0,
            ' cte_C = 1 and H = 2 give a = 0.15, b = 0, c = 0.3 and Dmax = 1.2 + 0 + 0.6 = 1.8.
            Dmax = a * mvar_Hentrepiso ^ 3 + b * mvar_Hentrepiso ^ 2 + c * mvar_Hentrepiso
            Return MSGsalida
        Catch EXC As Exception
            ' Errors come back as a single text entry rather than an exception: the ErrorInstancia
            ' resource, the type name, a line break and the exception message.
            MSGsalida.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbCrLf & EXC.Message)
            Return MSGsalida
        End Try
    End Function

    Public ReadOnly Property Descripcion As String Implements IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp = True Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha As System.DateTime Implements IVul.Fecha
        Get
            Return DateTime.Now
        End Get
    End Property

    Public ReadOnly Property Pais As R.ClasesVarias.ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    Public Property ParamGraf As R.ClasesVarias.ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    'Para el reporte
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Piso As Byte
    Private mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica

    ''' <summary>
    ''' Slot 1 comes from DañoInundacionInmueble, fed with Intensidad, the cached curve fields, Vmax
    ''' and the saved building data. Slots 2 to 5 are derived from slot 1, and slot 0 is left
    ''' unassigned.
    ''' </summary>
    Public Function PerdidaRelativa(Intensidad As Double, Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa

        'LA PRIMERA DEBE SER LA DE DAÑO
        Dim VA(5) As VariableAleatoria
        VA(1) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, Me.mvar_Hentrepiso, Me.mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso)

        'LLENA TODAS LAS VARIABLES SECUNDARIAS COMO VA(2)...
        VA(2).Llena(VA(1).Central * 1.45, VA(1).Dispersion * 1.45, 0, 1, 1, TipoDistribucion.Beta, False)
        ' Slots 2, 3 and 4 multiply both the central value and the dispersion of slot 1 by 1.45,
        ' 1.25 and 1.55. A slot 1 of 0.4/0.2 gives 0.58/0.29, 0.5/0.25 and 0.62/0.31.
        VA(3).Llena(VA(1).Central * 1.25, VA(1).Dispersion * 1.25, 0, 1, 1, TipoDistribucion.Beta, False)
        VA(4).Llena(VA(1).Central * 1.55, VA(1).Dispersion * 1.55, 0, 1, 1, TipoDistribucion.Beta, False)
        ' Slot 5 is fixed at zero central value and zero dispersion on every call.
        VA(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta, False)
        Return VA
    End Function

    Public ReadOnly Property Periodo As Double Implements IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Proyecto As String Implements IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion As R.ClasesVarias.VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.Curva
        End Get
    End Property

#Region "PROPIEDADES ESPECIALES"
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(value As Double)
            mvar_cte_a = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(value As Double)
            mvar_cte_b = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(value As Double)
            mvar_cte_c = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(value As Single)
            mvar_Vmax = value
        End Set
    End Property

    ''' <summary>
    ''' This height is the divisor for a, b and c and the point at which Dmax is evaluated, so
    ''' changing it after CreaInstancia has no effect until CreaInstancia runs again.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(value As Single)
            mvar_Hentrepiso = value
        End Set
    End Property

    Public Property Descrip_ESP() As String Implements IVul_Base.Descrip_ESP, IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    Public Property Descrip_ING() As String Implements IVul_Base.Descrip_ING, IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(value As String)
            mvar_DescripIngles = value
        End Set
    End Property

#End Region
End Class
