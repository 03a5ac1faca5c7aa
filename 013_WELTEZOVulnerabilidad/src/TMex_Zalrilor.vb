Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
Imports R.ClasesVarias


''' <summary>
''' Flood vulnerability for social housing. The storey height is an array indexed by floor range.
''' CreaInstancia must run before PerdidaRelativa, since that is where a, b, c, Dmax, NP,
''' SobreElevacion and Coordz are set.
''' </summary>
<Serializable()> _
Public Class TMex_Zalrilor
    Implements R.ClasesVarias.IVul

    Private mvar_cte_a As Double 'variable local para guardar los valores que se reciben antes de pasarlos a las variables privadas
    Private mvar_cte_b As Double 'variable local para guardar los valores que se reciben antes de pasarlos a las variables privadas
    Private mvar_cte_c As Double 'variable local para guardar los valores que se reciben antes de pasarlos a las variables privadas
    Private mvar_Vmax As Single 'variable local para guardar los valores que se reciben antes de pasarlos a las variables privadas
    ''' <summary>
    ''' Index 0 holds the height for up to 3 floors and index 1 the height for more than 3, as
    ''' CreaInstancia selects through NP.
    ''' </summary>
    Private mvar_Hentrepiso() As Single 'variable local para guardar los valores que se reciben antes de pasarlos a las variables privadas
    Private mvar_DescripEspañol As String     'Guarda el nombre de la función
    Private mvar_DescripIngles As String     'Guarda la descripcion de la función

    Dim a As Double              'Variable privada para guardar el parámetro a de la función empírica
    Dim b As Double              'Variable privada para guardar el parámetro b de la función empírica
    Dim c As Double              'Variable privada para guardar el parámetro c de la función empírica
    Dim Dmax As Single
    Dim mvarNoDePisos As Integer
    Dim SobreElevacion As Double
    Dim Coordz As Double
    Dim Piso As Byte
    Private mvar_ParamGraf As New ClaseGrafica   'Objeto que se utiliza para imprimir cosas en la gráfica
    Dim NP As Integer

    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        ' This uses NP from the last CreaInstancia, or 0 if it has not run. A Nothing or empty
        ' array throws here, outside any Try.
        Return mvar_Hentrepiso(NP)
    End Function

    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Return 8
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        'Identifica el creador de la vulnerabilidad
            Get
                Creador = "Sistema R"
            End Get
    End Property

    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        'Esta función se usa para inicializar algunas variables que se calculan antes de iniciar la simulación,
        'actualmente no la estoy usando

        Dim MsgSalida As New ArrayList 'variable que guarda los mensajes de salida del programa

        'Carga los mensajes de salida
        Dim actual As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        ' This runs before the Try, so a failure while loading the language reaches the caller
        ' instead of being added to MsgSalida.
        R.ClasesVarias.VulUtilerias.CargarIdioma(actual)
        My.Resources.Mensajes.Culture = actual

        Try

            ' The floor count and floor index are fixed here whatever the building data holds.
            ' Only the elevation and z come from Edificio.
            mvarNoDePisos = 1
            SobreElevacion = Edificio.SobreElevacion
            Coordz = Edificio.Coordenadas.z
            Piso = 0

            NP = 0
            ' mvarNoDePisos is set to 1 just above, so this test never passes here. NP stays 0 and
            ' only mvar_Hentrepiso(0) is read.
            If mvarNoDePisos > 3 Then NP = 1

            ' A Nothing or too short height array throws inside the Try and comes back as an
            ' ErrorInstancia message. A zero height instead yields infinity or NaN with no
            ' message.
            a = 0.6 * mvar_cte_a / mvar_Hentrepiso(NP) ^ 3 'se multiplica por 0.6 para calibrar
            b = 0.6 * mvar_cte_b / mvar_Hentrepiso(NP) ^ 2
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso(NP)
            ' The height powers cancel, so Dmax is 0.6 times (cte_a + cte_b + cte_c), narrowed to
            ' Single. Example: constants 2, 1 and 0.5 with height 3 give a = 0.0444, b = 0.0667, c
            ' = 0.1, and Dmax = 1.2 + 0.6 + 0.3 = 2.1.
            Dmax = a * mvar_Hentrepiso(NP) ^ 3 + b * mvar_Hentrepiso(NP) ^ 2 + c * mvar_Hentrepiso(NP)

            Return MsgSalida

        Catch ex As Exception

            ' Hubo un error que impide ejecutar la función
            MsgSalida.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbCrLf & ex.Message)
            Return MsgSalida

        End Try

    End Function

    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        'Descripción de la función de fragilidad.
        Get
            ' The language is read from the shared IdiomaEsp flag on every call, so the same
            ' object can answer in either language.
            If R.ClasesVarias.VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property


    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        'Fecha de elaboración de la función
            Get
                ' Each read returns the current clock time, not a stored creation date.
                Fecha = Date.Now
            End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        'Clave del país donde se ubica la construcción
            Get
                Return R.ClasesVarias.ID_Pais.Mex
            End Get
    End Property

    Public Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        'Información con fines gráficos relativa a parámetros de visualización de la curva de fragilidad
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' Slot 0 of the returned array is never assigned; only slots 1 to 5 are filled. The height
    ''' used is the one chosen by NP in CreaInstancia.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        'Función de vulnerabilidad para inundación
        Dim res(5) As VariableAleatoria
        ' Only this call receives the floor count. DañoTsunamiConvenio below takes the same values
        ' without it.
        res(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, _
                                a, b, c, mvar_Hentrepiso(NP), mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)
        ' Both leading arguments are half of res(1).Central, so 0.4 gives 0.2 and 0.2. That equal
        ' pair is what gives the cv of 1 noted at the end of the line.
        res(2).Llena(res(1).Central / 2, res(1).Central / 2, 0, 1, 1, TipoDistribucion.Normal, False)        'Construcción temporal, la desviación estándar la fijo para un cv de 1

        ' Slots 3 and 5 repeat slots 2 and 4, with no calculation of their own.
        res(3) = res(2)

        res(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, _
                                a, b, c, mvar_Hentrepiso(NP), mvar_Vmax, SobreElevacion, Piso, Coordz)

        res(5) = res(4)

        Return res
    End Function

    Public ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
        'Retorna el periodo de recurrencia calculado para una vulnerabilidad. En vulenerabilidades geofísicas M
        'depende del área y de la intensidad del que se calcule, por ello el retorno será siempre 0 para ésta
        'función
        Get
            Periodo = 0    'No hace falta especificarlo en ésta F.V. El periodo de retorno se calculó de manera general
            'para cada intensidad empleada en el cálculo
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        'Identifica el proyecto para el cual se elaboró la curva de fragilidad
            Get
                Proyecto = "Sistema R"
            End Get
    End Property

    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        'Identifica si la función es para un edificio o para contenido, hora se usa para separar las
        'curvas de fragilidad, más adelante se usará para clasificar los edificios (si son estándar, si son
        'hospitales, si son escuelas, etc)
            Get
                Return VulFactory.TiposFun.inmueble 'Si es contenido pondré Contenido1
            End Get
    End Property

    ''' <summary>
    ''' The constants and H_entrepiso only feed CreaInstancia. Changing them afterwards leaves a, b,
    ''' c and Dmax as they were until CreaInstancia runs again.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante A")> _
Public Property cte_A() As Double
        'Constante a de la función empírica
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante B")> _
    Public Property cte_B() As Double
        'Constante b de la función empírica
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante C")> _
    Public Property cte_C() As Double
        'Constante c de la función empírica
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
            Vmax = mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps the caller's array itself, not a copy. Later edits to that array change
    ''' what AlturaEntrepiso returns at once, but reach a, b, c and Dmax only after CreaInstancia
    ''' runs again.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), _
System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")> _
    Public Property H_entrepiso() As Single()
        Get
            H_entrepiso = mvar_Hentrepiso
        End Get
        Set(ByVal value As Single())
            mvar_Hentrepiso = value
        End Set
    End Property
    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        'Descripción en español de la función de vulnerabilidad
        Get
            Descrip_ESP = mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property
    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        'Descripción en inglés de la función de vulnerabilidad
        Get
            Descrip_ING = mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property
End Class
