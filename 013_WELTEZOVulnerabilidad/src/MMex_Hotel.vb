' Tsunami damage model for Mexican buildings, plugged into the host system through the IVul
' interface. CreaInstancia must run first for each building: it reads the building data, picks
' which storey height to use, and stores the cubic coefficients a, b, c and the ceiling Dmax in
' private fields. PerdidaRelativa then reads those fields for every intensity it is asked about.
' The cached fields are the only link between the two calls. SuperClon deep-copies the whole
' object, those cached fields included, through in-memory serialization.
Imports WELTEZO.CopiaProfunda

<Serializable()> _
Public Class MMex_Hotel
    Implements R.ClasesVarias.IVul

    'Este metodo nos sencilla crear una copia exacta de nuestra clase
    '  usando serialización en la memoria (requiere los siguientes "Imports" 
    '  y que todas las variables sean "serializables").
    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return CopiaProfunda.SuperClon(Me)
    End Function

    'Parámetros modificables por el usuario-----------------------------------------------------------------------
    Private mvar_cte_a As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante A")> _
    Public Property cte_A() As Double
        Get
            cte_A = mvar_cte_a
        End Get
        Set(ByVal Value As Double)
            mvar_cte_a = Value
        End Set
    End Property

    Private mvar_cte_b As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante B")> _
    Public Property cte_B() As Double
        Get
            cte_B = mvar_cte_b
        End Get
        Set(ByVal Value As Double)
            mvar_cte_b = Value
        End Set
    End Property

    Private mvar_cte_c As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante C")> _
    Public Property cte_C() As Double
        Get
            cte_C = mvar_cte_c
        End Get
        Set(ByVal Value As Double)
            mvar_cte_c = Value
        End Set
    End Property

    Private mvar_Vmax As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")> _
    Public Property Vmax() As Single
        Get
            Vmax = mvar_Vmax
        End Get
        Set(ByVal Value As Single)
            mvar_Vmax = Value
        End Set
    End Property

    ''' <summary>
    ''' Element 0 is read for buildings of up to 3 storeys and element 1 for taller ones. The array
    ''' therefore needs two elements before a building taller than 3 storeys reaches CreaInstancia.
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

    Private mvar_DescripEspañol As String
    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Descrip_ESP = mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property
    Private mvar_DescripIngles As String
    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Descrip_ING = mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property

    'Parámetros para la gráfica---------------------------------------------------------------------------------
    Private mvar_ParamGraf As R.ClasesVarias.ClaseGrafica = New R.ClasesVarias.ClaseGrafica
    'Esta función regresa los parámetros para graficar la función: hay dos métodos disponibles:
    '  para funciones de una sola variable usando R.ClasesVarias.IVul.ClasesVarias.vulParametrica.DibujaPuntos2D(
    '  y para funciones de dos variables usando R.ClasesVarias.IVul.ClasesVarias.vulParametrica.DibujaPuntos3D(
    Public Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            ParamGraf = mvar_ParamGraf
        End Get
        Set(ByVal Value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = Value
        End Set
    End Property

#Region "FuncionesProgramador"
    ''' <summary>
    ''' Per-building state written by CreaInstancia and read by PerdidaRelativa and AlturaEntrepiso.
    ''' A second CreaInstancia call overwrites it.
    ''' </summary>
    Private a As Double
    Private b As Double
    Private c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Coordz As Double
    Private Piso As Byte

    'Para calculos externos
    Private NP As Integer = 0

    ''' <summary>
    ''' Returns the height chosen by the last CreaInstancia. Before any call NP is 0, so the first
    ''' element is returned.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        AlturaEntrepiso = mvar_Hentrepiso(NP)
    End Function
#End Region

#Region "Funciones del Sistema R"

    'Función de amenaza soportada por el método, el usuario escoge cual implementar
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Amenaza = HazardGrid.TipoAmenaza.Tsunami
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Creador = "Sistema R"
        End Get
    End Property

    'Función que crea una nueva instancia de la clase y checa el estado del modelo
    '  -recibe como parámetros: un objeto de tipo R.ClasesVarias.DatosEdificio
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        ' An empty list on return means the building was loaded without error.
        Dim Mensajes As New ArrayList
        Dim tempCultureInfo As System.Globalization.CultureInfo

        'Guardamos temporalmente la actual Cultura (para reporte de errores)
        tempCultureInfo = My.Resources.Mensajes.Culture
        'Asignamos la definida por el usuario
        R.ClasesVarias.VulUtilerias.CargarIdioma(tempCultureInfo)
        My.Resources.Mensajes.Culture = tempCultureInfo

        Try

            ' NP is reset on every call so a previous tall building does not leak into this one.
            ' For example, 3 storeys gives NP 0 and 4 storeys gives NP 1.
            mvarNoDePisos = Edificio.NoPisos
            NP = 0
            If mvarNoDePisos > 3 Then NP = 1
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso()
            Dim Coordinates As Crisis.Geometry.PointType = Edificio.Coordenadas
            Coordz = Coordinates.z

            ' Each constant is scaled by 0.6 and divided by the matching power of the storey
            ' height H. With constant A = 1 and H = 3, a = 0.6 / 27 ≈ 0.0222. A zero height yields
            ' infinite or NaN values rather than an exception, so the Catch below does not see
            ' that case.
            a = 0.6 * mvar_cte_a / mvar_Hentrepiso(NP) ^ 3
            b = 0.6 * mvar_cte_b / mvar_Hentrepiso(NP) ^ 2
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso(NP)
            ' The powers of H cancel, so Dmax always equals 0.6 × (A + B + C). For example,
            ' constants 1, 2 and 3 give Dmax = 3.6 whatever H is. The result is stored as Single.
            Dmax = a * mvar_Hentrepiso(NP) ^ 3 + b * mvar_Hentrepiso(NP) ^ 2 + c * mvar_Hentrepiso(NP)

            CreaInstancia = Mensajes
        Catch ex As Exception
            ' Any exception, such as an unset or too short height array, becomes one message here.
            ' Fields assigned before the failure keep their new values.
            Mensajes.Add(My.Resources.Mensajes.ErrorInstancia + Me.ToString + vbNewLine + ex.Message)
            CreaInstancia = Mensajes
        End Try

    End Function
    'La descripcion
    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            ' The language flag is read on every access, so the text follows the current language
            ' without reloading the model.
            If R.ClasesVarias.VulUtilerias.IdiomaEsp Then
                Descripcion = mvar_DescripEspañol
            Else
                Descripcion = mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            ' Yields the current clock time on each read, not a stored date.
            Fecha = System.DateTime.Now
        End Get

    End Property
    'Función que regresa el país al cual pertenece el método
    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Pais = R.ClasesVarias.ID_Pais.MEX
        End Get
    End Property
    'Función que regresa los daños como FRACCIÓN DE LA UNIDAD en cada categoria [0 a 1]

    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa

        ' Declared with upper bound 5, so the array has slots 0 to 5. Slot 0 is never filled.
        Dim Indices(5) As WELTEZO.RandomFunctions.VariableAleatoria


        ' Structure damage comes from the shared parametric routine, fed with the coefficients and
        ' building data cached by CreaInstancia.
        Indices(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)
        ' Slot 2 is filled as a Beta variable. Its first two arguments are both half of slot 1's
        ' Central value, with 0 and 1 as the remaining bounds. For example, a Central of 0.4 gives
        ' 0.2 and 0.2.
        Indices(2).Llena(Indices(1).Central / 2, Indices(1).Central / 2, 0, 1, 1, WELTEZO.RandomFunctions.TipoDistribucion.Beta, False)
        ' Slots 3 and 5 take the same values as slots 2 and 4.
        Indices(3) = Indices(2)
        ' Unlike the slot 1 call, this routine does not receive the storey count.
        Indices(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvar_Vmax, SobreElevacion, Piso, Coordz)
        Indices(5) = Indices(4)

        PerdidaRelativa = Indices
    End Function
    'Periodo natural
    Public ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
        Get
            ' A fixed zero is reported for every building.
            Periodo = 0
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Proyecto = "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            ' The same function type is reported for every building.
            TipoFuncion = R.ClasesVarias.VulFactory.TiposFun.D_dt
        End Get
    End Property
#End Region

End Class
