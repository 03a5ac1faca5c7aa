' Parametric flood vulnerability model for Mexico that takes its storey height from an array, with
' the index chosen by storey count. CreaInstancia must run before PerdidaRelativa. It sets the
' storey count to one, so the index NP is 0 and only the first height is used. It then stores the
' building elevation and the coefficients a, b, c and Dmax in the instance. PerdidaRelativa passes
' those to the flood damage function and derives scaled loss variables. AlturaEntrepiso reports
' the height at the same index.
Imports R.ClasesVarias
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions

<Serializable()> _
Public Class IMex_Zalrilor
    Implements IVul
    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    ''' <summary>
    ''' Storey heights: element 0 is for up to three storeys and element 1 for more, as NP selects.
    ''' Element 0 must exist for any call that reads a height.
    ''' </summary>
    Private mvar_Hentrepiso() As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    'Variable comunes en todas las funciones
    Private a, b, c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Piso As Byte
    Private mvar_ParamGraf As New ClaseGrafica

    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Dim temp As IMex_Zalrilor
        temp = CopiaProfunda.CopiaProfunda.SuperClon(Me)

        Return temp
    End Function
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        ' NP is 0 until CreaInstancia sets it, so this reads the first height. It throws if the
        ' array is Nothing or empty.
        Return mvar_Hentrepiso(NP)
    End Function
    ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Return WELTEZO.HazardGrid.TipoAmenaza.Inundación
        End Get
    End Property
    ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property
    ''' <summary>
    ''' Index into mvar_Hentrepiso chosen by CreaInstancia. AlturaEntrepiso and PerdidaRelativa
    ''' reuse it, so all three read the same height.
    ''' </summary>
    Private NP As Int32
    ''' <summary>
    ''' Returns an empty list on success or a single message on failure. A missing or empty height
    ''' array throws at its first read and is reported through the Catch. A zero height gives
    ''' infinite coefficients without an exception.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements IVul.CreaInstancia
        Dim coll As New System.Collections.ArrayList

        Dim CI As System.Globalization.CultureInfo
        ' The culture is routed through CargarIdioma and assigned back before the Try, so the
        ' error message below uses it.
        CI = My.Resources.Mensajes.Culture
        R.ClasesVarias.VulUtilerias.CargarIdioma(CI)
        My.Resources.Mensajes.Culture = CI

        Try
            mvarNoDePisos = 1
            SobreElevacion = Edificio.SobreElevacion
            Piso = 0
            ' The storey count was set to 1 just above, so the test below never passes and NP
            ' stays 0. A count of four or more would select element 1.
            NP = 0
            If mvarNoDePisos > 3 Then NP = 1
            ' Dividing by the cube, square and first power of the chosen height makes each term of
            ' the polynomial at that height equal 0.6 times its constant.
            a = 0.6 * mvar_cte_a / (mvar_Hentrepiso(NP) ^ 3)
            b = 0.6 * mvar_cte_b / (mvar_Hentrepiso(NP) ^ 2)
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso(NP)

            ' Dmax is 0.6·(cte_A + cte_B + cte_C) rounded to Single. For example, cte 2, 0, 1 with
            ' height 2.5 give 1.8.
            Dmax = a * (mvar_Hentrepiso(NP)) ^ 3 + b * (mvar_Hentrepiso(NP)) ^ 2 + c * (mvar_Hentrepiso(NP))

            Return coll
        Catch ex As Exception
            coll.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & ControlChars.NewLine & ex.Message)
            Return coll
        End Try

    End Function
    ''' <summary>
    ''' The language flag is read at every access, not fixed when the instance is prepared.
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
    ''' <summary>
    ''' Returns the current time on each read.
    ''' </summary>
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
    ''' Only slots 1 to 5 of the 0-to-5 array are assigned. All values come from fields set by the
    ''' last CreaInstancia.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim vEdif(5) As VariableAleatoria

        ' Base flood damage for the given intensity, using the height at index NP.
        vEdif(1) = WELTEZO.Vulnerabilidad.vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso)
        ' Slots 2 to 4 multiply slot 1's central value and dispersion by 1.45, 1.25 and 1.55. A
        ' dispersion of 0.4 becomes 0.58, 0.5 and 0.62.
        vEdif(2).Llena(vEdif(1).Central * 1.45, vEdif(1).Dispersion * 1.45, 0, 1, 1, TipoDistribucion.lognormal_t, False)
        vEdif(3).Llena(vEdif(1).Central * 1.25, vEdif(1).Dispersion * 1.25, 0, 1, 1, TipoDistribucion.lognormal_t, False)
        vEdif(4).Llena(vEdif(1).Central * 1.55, vEdif(1).Dispersion * 1.55, 0, 1, 1, TipoDistribucion.lognormal_t, False)
        ' Slot 5 is fixed at zero central value and zero dispersion.
        vEdif(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.lognormal_t, False)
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
    ''' The setter keeps the caller's array reference, so later edits to that array are seen here.
    ''' The coefficients follow only after CreaInstancia runs again.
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
