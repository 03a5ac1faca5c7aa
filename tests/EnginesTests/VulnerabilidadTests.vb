Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Crisis.Geometry
Imports R.ClasesVarias
Imports WELTEZO.FileTypes
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
Imports WELTEZO.Seguro
Imports WELTEZO.SiteEffects
Imports Xunit

''' <summary>
''' Part 013: the vulnerability classes as VulFactory loads them from the program folder, with the
''' parameters that Param.txt (System\System52) gives them, asked for the loss of one building.
''' </summary>
Public Class VulnerabilidadTests
    Implements IDisposable

    Private ReadOnly CulturaAntes As CultureInfo = Thread.CurrentThread.CurrentCulture
    Private ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "vul013_" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Clases As Hashtable

    ''' The fields a building needs for the classes below and for ValidacionCompleja.
    Private Shared ReadOnly NombresCampos As String() = {"RAMO", "CLAVE_PAIS", "NUM_REGISTRO", "LONGITUD", "LATITUD",
        "CODIGO_LOCALIZACION", "CLASE_SISMO", "CLASE_VIENTO", "CLASE_INUNDACIÓN", "FECHA_INICIO", "FECHA_FIN",
        "NUM_PISOS", "AÑO_CONSTRUCCION", "AÑO_REFUERZO", "FUE_REFORZADO", "FUE_REPARADO", "SOBREPESO", "DAÑOS_PREVIOS",
        "USO_INMUEBLE", "IRRE_PLANTA", "IRRE_ELEVACION", "GOLPETEO", "COLUMNAS_CORTAS", "ESQUINA", "HUNDIMIENTOS",
        "SOBREELEVACION_DESPLANTE", "PISO", "TIPO_CUBIERTA", "FORMA_CUBIERTA", "OBJETOS_CERCA", "AZOTEA", "TIPO_VENTANAS",
        "TAMAÑO_CRISTAL", "TIPO_DOMOS", "SOPORTE_VENTANA", "PORCENTAJE_CRISTAL_FACHADAS", "PORCENTAJE_DOMOS", "FACHADA",
        "TIPO_PRIMER_RIESGO", "PORCENTAJE_RETENCION", "INM_VALOR_ASEGURABLE", "INM_LIMITE_MAXIMO", "INM_DEDUCIBLE",
        "INM_COASEGURO", "CONT_VALOR_ASEGURABLE", "CONT_LIMITE_MAXIMO", "CONT_DEDUCIBLE", "CONT_COASEGURO",
        "CONSEC_VALOR_ASEGURABLE", "CONSEC_LIMITE_MAXIMO", "CONSEC_DEDUCIBLE", "CONSEC_COASEGURO",
        "CONVENIO_VALOR_ASEGURABLE", "CONVENIO_LIMITE_MAXIMO", "CONVENIO_DEDUCIBLE", "CONVENIO_COASEGURO",
        "COMB_LIMITE_MAXIMO", "COMB_DEDUCIBLE", "COMB_COASEGURO"}

    ''' <summary>
    ''' Loads the classes from the test's output folder and their parameters from the Param.txt
    ''' copied beside them, as the country does on start, and the building fields from a field table
    ''' written here.
    ''' </summary>
    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")
        Dim programa As String = AppDomain.CurrentDomain.BaseDirectory
        Clases = VulFactory.AgregaClases(programa)
        Dim io As New IOParametros
        io.LeerParametrosNewv2(Clases, Path.Combine(programa, "System", "System52", "Param.txt"))

        Directory.CreateDirectory(Path.Combine(Carpeta, "System"))
        Dim tabla As New List(Of String) From {"CAMPO,OBLIGATORIO,SECCION,GRUPO,TIPO,ORDEN,DEFECTO"}
        For i As Integer = 0 To NombresCampos.Length - 1
            tabla.Add(NombresCampos(i) & ",NUNCA,EDIFICIO,SIEMPRE,STRING," & i & ",NULL")
        Next
        File.WriteAllLines(Path.Combine(Carpeta, "System", "TablaDatos.csv"), tabla)
        For Each otra As String In {"TablaDatosGral.csv", "TablaCapas.csv", "TablaCumulos.csv", "TablaRiesgoNoValuables.csv"}
            File.WriteAllLines(Path.Combine(Carpeta, "System", otra), {tabla(0)})
        Next
        Dim fabrica As New FabricaDeCampos(False, Carpeta)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentCulture = CulturaAntes
        Directory.Delete(Carpeta, True)
    End Sub

    ''' A Mexican building of one policy with every field set: 10 floors of 1985, use 28, regular.
    Private Shared Function Edificio(pais As Integer) As DatosEdificio
        Dim ed As New DatosEdificio("EDIFICIO")
        For Each nombre As String In NombresCampos
            ed(nombre) = 0
        Next
        For Each nombre As String In {"FUE_REFORZADO", "FUE_REPARADO", "SOBREPESO", "DAÑOS_PREVIOS", "COLUMNAS_CORTAS", "ESQUINA", "HUNDIMIENTOS"}
            ed(nombre) = False
        Next
        ed("RAMO") = "EDIFICIO"
        ed("CLAVE_PAIS") = pais
        ed("LONGITUD") = -99.1
        ed("LATITUD") = 19.4
        ed("FECHA_INICIO") = New Date(2024, 1, 1)
        ed("FECHA_FIN") = New Date(2024, 12, 31)
        ed("TIPO_PRIMER_RIESGO") = "0000"
        ed("NUM_PISOS") = 10
        ed("AÑO_CONSTRUCCION") = 1985
        ed("USO_INMUEBLE") = 28
        Return ed
    End Function

    Private Function Cargada(nombre As String, ed As DatosEdificio) As IVul
        Dim vul As IVul = CType(Clases(nombre), IVul)
        Assert.Empty(vul.CreaInstancia(ed))
        Return vul
    End Function

    <Fact>
    Public Sub VulFactoryFindsEveryClassOfTheLibrary()
        Assert.Equal(113, Clases.Count)
        ' one of each peril, the two VB6-named files, the upper-case .VB file and an IVul_Base class
        For Each nombre As String In {"SMex_Marcos_01", "VMex_Industria_03", "IMex_Vivienda_01", "TMex_Hotel", "GMex_CubLigera",
                                      "VMex_Industria_01", "VMex_Marcos_01", "MMex_ExtDecorativo", "IMex_Bodega_02"}
            Assert.True(Clases.ContainsKey(nombre), nombre)
        Next
        Assert.Equal("Marcos de concreto reforzado", CType(Clases("SMex_Marcos_01"), IVul).Descrip_ESP)
    End Sub

    ''' <summary>
    ''' Zone C, soil 1, 10 floors of 1985 (construction period 3, storey height 300): the building
    ''' stays elastic at 400 cm/s², and the drift R against Gbar(3), Alpha(3) of Param.txt gives
    ''' the loss.
    ''' </summary>
    <Fact>
    Public Sub EarthquakeClassGivesTheLossOfItsParameters()
        Dim ed As DatosEdificio = Edificio(52)
        ed.ZonaDiseñoPorSismo = "C"
        ed.TipoDeSuelo = 1
        ed.PeriodoDeSitio = 0.5
        Dim vul As IVul = Cargada("SMex_Marcos_01", ed)
        Dim perdida As VariableAleatoria() = vul.PerdidaRelativa(400, {0, 0})

        Dim periodo As Double = 0.08 * 10 ^ 0.7
        Dim cs As Double = CSng(0.075 * (2 + Math.Exp(-16 * (0.075 - 0.06))))
        Assert.True(400 < 981 * cs * 2)
        Dim cr As Double = cs * 981 / 4
        Dim r As Double = 400 * periodo ^ 2 * cr / (4 * Math.PI ^ 2 * 300 * 10)
        Dim central As Double = 1 - Math.Exp(-0.6931 * (r / 0.03) ^ 3)
        Assert.Equal(periodo, vul.Periodo, 6)
        Assert.Equal(central, perdida(1).Central, 5)
        Assert.Equal(central * (1 - central) * 4 * Math.Sqrt(0.0625), perdida(1).Dispersion, 5)
        ' contents by cost: half the building's loss
        Assert.Equal(central / 2, perdida(2).Central, 5)
        ' human loss: trapped 0.1 by fatality 0.2 by a (100 D)^b
        Assert.Equal(0.1 * 0.2 * 0.000123 * (central * 100) ^ 2, perdida(5).Central, 5)
    End Sub

    ''' A building whose irregular plan adds 0.1 to the wind modifier, at 120 km/h against GammaBar 155, Ro 3.
    <Fact>
    Public Sub WindClassGivesTheLossOfItsParameters()
        Dim ed As DatosEdificio = Edificio(52)
        For Each neutro As String In {"TIPO_CUBIERTA", "TIPO_DOMOS"}
            ed(neutro) = 1
        Next
        For Each neutro As String In {"TAMAÑO_CRISTAL", "TIPO_VENTANAS", "SOPORTE_VENTANA", "PORCENTAJE_CRISTAL_FACHADAS", "PORCENTAJE_DOMOS", "FACHADA"}
            ed(neutro) = 2
        Next
        ed("OBJETOS_CERCA") = True
        ed("AZOTEA") = True
        ed("IRRE_PLANTA") = 3
        Dim vul As IVul = Cargada("VMex_Industria_03", ed)
        Dim perdida As VariableAleatoria() = vul.PerdidaRelativa(120, {0, 0})

        Dim central As Double = (1 - 0.5 ^ ((120 / 155) ^ 3)) * 1.1
        Assert.Equal(central, perdida(1).Central, 5)
        Assert.Equal(4 * Math.Sqrt(0.0625) * central * (1 - central), perdida(1).Dispersion, 5)
        Assert.Equal(central * 2, perdida(4).Central, 5)
        Assert.Equal(6.0F, vul.AlturaEntrepiso)
    End Sub

    ''' <summary>
    ''' Wind classes that scale the structure loss by up to 2 for their other items: at 120 km/h
    ''' against GammaBar 155, Ro 3 the doubled loss (0.55, dispersion 0.40) still never passes a
    ''' total loss.
    ''' </summary>
    <Fact>
    Public Sub WindLossesOfScaledItemsStayWithinATotalLoss()
        For Each nombre As String In {"VMex_Muros_03", "VMex_Canchas", "VMex_ExtDecorativo", "VMex_Luminarias", "VMex_Tanque", "VMex_Palapas", "VMex_SistRiego"}
            Dim vul As Object = Cargada(nombre, Edificio(52))
            vul.GammaBar = 155
            vul.Ro = 3
            vul.Vmax = 0.0625
            Dim perdida As VariableAleatoria() = CType(vul, IVul).PerdidaRelativa(120, {0, 0})
            Assert.Equal(0.55, perdida(4).Central, 2)
            Assert.Equal(1.0, perdida(4).ProbNoEx(1.0), 6)
        Next
    End Sub

    ''' A one-floor house raised 0.25 m, under 1.5 m of water: half its 2.5 m storey is wet.
    <Fact>
    Public Sub FloodClassGivesTheLossOfItsParameters()
        Dim ed As DatosEdificio = Edificio(52)
        ed("NUM_PISOS") = 1
        ed("SOBREELEVACION_DESPLANTE") = 0.25
        Dim vul As IVul = Cargada("IMex_Vivienda_01", ed)
        Dim perdida As VariableAleatoria() = vul.PerdidaRelativa(1.5, {0, 0})

        ' 0.6 (A x^3 + B x^2 + C x) at x = 1/2 with A 0.5, B -1, C 1.5
        Dim central As Double = 0.6 * (0.5 / 8 - 1 / 4 + 1.5 / 2)
        Assert.Equal(central, perdida(1).Central, 5)
        Assert.Equal(4 * Math.Sqrt(0.0625) * central * (1 - central), perdida(1).Dispersion, 5)
        Assert.Equal(central * 1.45, perdida(2).Central, 5)
        ' no water above the raised floor, no loss
        Assert.Equal(0.0, vul.PerdidaRelativa(0.2, {0, 0})(1).Central)
    End Sub

    ''' <summary>
    ''' The building's validation takes the flood class of its CLASE_INUNDACIÓN field: the Mexican
    ''' class serves a Mexican building and is refused for a Peruvian one.
    ''' </summary>
    <Fact>
    Public Sub ClassIsRefusedForABuildingOfAnotherCountry()
        Dim modelos As New Hashtable From {{"EDIFICIO", New ModeloPrueba}}
        Dim poliza As New CabezaPoliza(TiposPoliza.Independiente, "P", "EDIFICIO", False)
        Dim errores As New Dictionary(Of ID_Pais, ArrayList)
        For Each pais As ID_Pais In {ID_Pais.México, ID_Pais.Perú}
            Dim ed As DatosEdificio = Edificio(pais)
            ed("NUM_PISOS") = 1
            ed("CLASE_INUNDACIÓN") = "IMex_Vivienda_01"
            Dim autorizados As New Hashtable From {{CInt(pais), New PaisPrueba(pais)}}
            errores(pais) = ed.ValidacionCompleja(autorizados, modelos, New Date(2024, 6, 1), poliza).Errores
        Next
        Dim deLaClase = Function(e As ArrayList) e.Cast(Of String).Where(Function(m) m.Contains("IMex_Vivienda_01")).ToList
        Assert.Empty(deLaClase(errores(ID_Pais.México)))
        Assert.Single(deLaClase(errores(ID_Pais.Perú)))
    End Sub

    ''' The flood model of the building's line, with flood active.
    Private Class ModeloPrueba
        Implements IModeloWELTEZO
        Public ReadOnly Property ListaDeAmenazas As ArrayList Implements IModGeneral.ListaDeAmenazas
            Get
                Return ListaDeAmenazasActivas
            End Get
        End Property
        Public ReadOnly Property Temporalidad As CTempo Implements IModGeneral.Temporalidad
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property ListaDeAmenazasActivas As ArrayList Implements IModGeneral.ListaDeAmenazasActivas
            Get
                Return New ArrayList From {TipoAmenaza.Inundación}
            End Get
        End Property
        Public ReadOnly Property Nombre As String Implements IModParticular.Nombre
            Get
                Return "EDIFICIO"
            End Get
        End Property
        Public Sub Asegunes(ByRef Ed As DatosEdificio) Implements IModParticular.Asegunes
        End Sub
    End Class

    ''' A country that finds every building where its coordinates say and has no site effects.
    Private Class PaisPrueba
        Implements Ipais
        Private ReadOnly Id As ID_Pais
        Public Sub New(id As ID_Pais)
            Me.Id = id
        End Sub
        Public ReadOnly Property Clave As ID_Pais Implements IPaisParticular.Clave
            Get
                Return Id
            End Get
        End Property
        Public ReadOnly Property Nombre As String Implements IPaisParticular.Nombre
            Get
                Return Id.ToString
            End Get
        End Property
        Public Function Localiza(posicion As PointType, claveLocalizacion As Object, PrimeraLineaMar As Object, primeraLineaLago As Object,
                                 ramo As String, ByRef errores As ArrayList, ByRef advertencias As ArrayList) As PointType Implements IPaisParticular.Localiza
            errores = New ArrayList
            Return posicion
        End Function
        Public ReadOnly Property ZonaAgrupacion(claveModelo As String, punto As PointType) As String Implements IPaisGeneral.ZonaAgrupacion
            Get
                Return ""
            End Get
        End Property
        Public ReadOnly Property EfectosDeSitio(amenaza As TipoAmenaza, punto As PointType, Parametros() As Double) As IREfectosSitio Implements IPaisGeneral.EfectosDeSitio
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property NumEstados As Integer Implements IPaisParticular.NumEstados
        Public ReadOnly Property zonaAgrupSismo As String Implements IPaisParticular.zonaAgrupSismo
        Public ReadOnly Property PeriodoDeSitio(posicion As PointType) As Double Implements IPaisGeneral.PeriodoDeSitio
            Get
                Return 0
            End Get
        End Property
        Public ReadOnly Property ZonaDiseñoPorSismo(punto As PointType) As String Implements IPaisGeneral.ZonaDiseñoPorSismo
            Get
                Return ""
            End Get
        End Property
        Public ReadOnly Property ShapePais As Shape Implements IPaisGeneral.ShapePais
        Public ReadOnly Property TipoDeSuelo(Ts As Double) As Byte Implements Ipais.TipoDeSuelo
            Get
                Return 1
            End Get
        End Property
        Public Sub Close() Implements IPaisGeneral.Close
        End Sub
        Public Sub CierraTablasMaestras() Implements IPaisGeneral.CierraTablasMaestras
        End Sub
        Public Function ContainsPoint(p As PointType) As Boolean Implements IPaisGeneral.ContainsPoint
            Return True
        End Function
        Public Function SacaEdificiosDeCumulo(c As DatosCumulo, paisesAutorizados As Hashtable, modelosAutorizados As Hashtable, fechaDeCorte As Date,
                                              poliza As CabezaPoliza, Ramo As String, Optional ByRef mvarErrores As ArrayList = Nothing) As ArrayList Implements IPaisGeneral.SacaEdificiosDeCumulo
            Return New ArrayList
        End Function
    End Class
End Class
