Imports System.IO
Imports Crisis.Geometry
Imports Microsoft.Data.Sqlite
Imports R.ClasesVarias
Imports WELTEZO.FileTypes
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
Imports Xunit

' The libraries keep their catalogues in shared tables (VulFactory's classes, which the part 013 tests
' reload, the countries, the field tables): the tests of this assembly run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A vulnerability of the test (part 013's classes are loaded only from their own DLL): the building
''' loses intensity / 1000 of its value, the contents half of that, with no dispersion.
''' </summary>
<Serializable> Public Class VulPrueba
    Implements IVul

    Public Function PerdidaRelativa(Intensidad As Double, Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim v(5) As VariableAleatoria
        v(1).Central = Intensidad / 1000
        v(2).Central = Intensidad / 2000
        Return v
    End Function
    Public ReadOnly Property Amenaza As TipoAmenaza Implements IVul.Amenaza
        Get
            Return TipoAmenaza.Sismo
        End Get
    End Property
    Public ReadOnly Property Descripcion As String = "Prueba" Implements IVul.Descripcion
    Public ReadOnly Property Proyecto As String = "" Implements IVul.Proyecto
    Public ReadOnly Property Creador As String = "" Implements IVul.Creador
    Public ReadOnly Property Fecha As Date Implements IVul.Fecha
    Public ReadOnly Property TipoFuncion As VulFactory.TiposFun = VulFactory.TiposFun.Parámetros Implements IVul.TipoFuncion
    Public ReadOnly Property Pais As ID_Pais = ID_Pais.México Implements IVul.Pais
    Public ReadOnly Property Periodo As Double = 0.3 Implements IVul.Periodo
    Public Property Descrip_ESP As String Implements IVul.Descrip_ESP
    Public Property Descrip_ING As String Implements IVul.Descrip_ING
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return 3
    End Function
    Public Function CreaInstancia(Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Return New ArrayList
    End Function
    Public Property ParamGraf As ClaseGrafica = New ClaseGrafica Implements IVul.ParamGraf
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Of VulPrueba)(Me)
    End Function
End Class

''' <summary>
''' The data the R libraries read, made once for all their tests: the field tables shipped in the
''' output's System folder, and in a temporary system folder Mexico's limits and zones (one square of
''' 0.1 degrees around -99, 19: claseRegion draws it at 10000 pixels a degree, which libgdiplus must
''' hold), its location catalogue and the seismic model's hazard file (one scenario of frequency 0.01,
''' intensity 200 everywhere on the square, no dispersion).
''' </summary>
Friend Module RCoreDatos
    Private _listo As Boolean
    Public Carpeta As String
    Public Paises As Hashtable
    Public Modelos As Hashtable
    Public ReadOnly FechaCorte As New Date(2026, 6, 30)

    Public Sub Prepara()
        ' The program starts in es-MX or en-US (R_Core's setCulture); the libraries read the language from it
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-MX")
        Globalization.CultureInfo.DefaultThreadCurrentCulture = Threading.Thread.CurrentThread.CurrentCulture
        SyncLock _cerrojo
            If Not _listo Then PreparaUnaVez()
        End SyncLock
        ' The field tables and VulFactory's classes are shared, and part 013's tests put their own there
        Dim fc As New FabricaDeCampos(False, AppDomain.CurrentDomain.BaseDirectory)
        If Not VulFactory.ClasesAdmitidas.ContainsKey("VulPrueba") Then VulFactory.ClasesAdmitidas.Add("VulPrueba", New VulPrueba)
    End Sub

    Private ReadOnly _cerrojo As New Object

    Private Sub PreparaUnaVez()
        Carpeta = Path.Combine(Path.GetTempPath(), "rcore_" & Guid.NewGuid().ToString("N"))
        Dim sis As String = Path.Combine(Carpeta, "System", "System52")
        Directory.CreateDirectory(sis)
        EscribeCuadro(Path.Combine(sis, "Limites"), {New DBFFieldDescriptor("OID_1", "N"c, 10, 0)}, {1})
        EscribeCuadro(Path.Combine(sis, "AGSismo"), {New DBFFieldDescriptor("ZONA_AMIS", "C"c, 5, 0), New DBFFieldDescriptor("ZONA_SISMO", "C"c, 5, 0)}, {"B", "Z1"})
        File.WriteAllLines(Path.Combine(sis, "CUL_52.dat"), {"Efecto|X1|Y1|X2|Y2", "101|-99.01|19.01|-99.03|19.04"})
        File.WriteAllText(Path.Combine(sis, "Param.txt"), "")
        Dim modSismo As String = Path.Combine(Carpeta, "System", "ModSismo")
        Directory.CreateDirectory(modSismo)
        EscribeAME(Path.Combine(modSismo, "SM3_ConDF_Arroyo_GarciaAnaliticaBHG V2_Parametrico.AME"))

        Dim fp As New FabricaDePaises(Carpeta)
        Paises = FabricaDePaises.paisesDisponibles()
        Dim sismo As New Sismo(Carpeta)
        Modelos = New Hashtable From {{sismo.Nombre, sismo}}
        _listo = True
    End Sub

    Private Sub EscribeCuadro(ByVal base As String, ByVal campos() As DBFFieldDescriptor, ByVal valores() As Object)
        Dim shp As New Shape
        Dim c(campos.Length) As DBFFieldDescriptor
        campos.CopyTo(c, 1)
        shp.OpenCreate(base, TiposShape.Polygon, c)
        Dim rec As New ShapeRecord(TiposShape.Polygon)
        For Each p In {(-99.05, 18.95), (-99.05, 19.05), (-98.95, 19.05), (-98.95, 18.95), (-99.05, 18.95)}
            rec.AddPoint(New PointType(p.Item1, p.Item2, 0))
        Next
        Dim dbf As New DBFRecord(True, valores.Length)
        For i As Integer = 1 To valores.Length
            dbf(i) = valores(i - 1)
        Next
        shp.AddRecord(dbf, rec)
        shp.Close()
    End Sub

    Private Sub EscribeAME(ByVal archivo As String)
        Dim ame As New AMENormal(TipoAmenaza.Sismo, 1, 2, TipoDistribucion.LogNormal, Enumeraciones.TipoVariable.TipoDouble, New WELTEZO.MetadatosCAPRA.MetaDatosCAPRA)
        ame.OpenWrite(archivo)
        Dim esc As New EscenarioNormal
        esc.Name = "Costa"
        esc.Frecuencia = 0.01
        ReDim esc.mvarGrids(1, 2)
        For m As Integer = 1 To 2
            esc.mvarGrids(1, m) = New ModGRN(Enumeraciones.TipoVariable.TipoDouble, 3, 3, -99.05, -98.95, 18.95, 19.05, 1.0E+20, -1.0E+20)
            For i As Integer = 1 To 3
                For j As Integer = 1 To 3
                    esc.mvarGrids(1, m).SetZValue(i, j, If(m = 1, 200.0, 0.0))
                Next
            Next
        Next
        ame.AddScenario(esc)
        ame.Close()
    End Sub
End Module

Public Class RCoreClasesVariasTests

    <Fact>
    Public Sub LocationCatalogueIsEncryptedAndReadBackThroughItsOwnCalls()
        Dim d As String = Path.Combine(Path.GetTempPath(), "cul_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Dim dat As String = Path.Combine(d, "CUL_52.dat")
        File.WriteAllLines(dat, {"Efecto|X1|Y1|X2|Y2", "7|-99.5|19.25|-99.75|19.5", "8|-90|15|-91|16"})
        Dim cul As New CULEncrypt
        cul.EncryptCUL(dat, Path.Combine(d, "CUL_52.bin"))
        Assert.DoesNotContain("-99.5", File.ReadAllText(Path.Combine(d, "CUL_52.bin")))
        Dim tabla As Hashtable = cul.DecryptCUL(Path.Combine(d, "CUL_52.bin"))
        Assert.Equal(2, tabla.Count)
        Dim puntos() As PointType = tabla(7)
        Assert.Equal(2, puntos.Length)
        Assert.Equal(-99.5, puntos(0).x) : Assert.Equal(19.25, puntos(0).y)
        Assert.Equal(-99.75, puntos(1).x) : Assert.Equal(19.5, puntos(1).y)
    End Sub

    <Fact>
    Public Sub BuildingWithoutCoordinatesIsLocatedByItsCatalogueCode()
        RCoreDatos.Prepara()
        Dim mexico As Ipais = RCoreDatos.Paises(52)
        Dim errores As New ArrayList, advertencias As New ArrayList
        ' inland, on the sea front and on the lake front: the catalogue holds the inland point and the front line
        Dim tierra As PointType = mexico.Localiza(Nothing, 101, False, False, "SISMO", errores, advertencias)
        Assert.Equal(-99.01, tierra.x)
        Dim lago As PointType = mexico.Localiza(Nothing, 101, False, True, "SISMO", errores, advertencias)
        Assert.Empty(errores)
        Assert.Equal(-99.03, lago.x) : Assert.Equal(19.04, lago.y)
        mexico.Localiza(Nothing, 555, False, False, "SISMO", errores, advertencias)
        Assert.Single(errores)
        ' a point inside the country is kept; the zones of the model and of the seismic design are read there
        Dim p As New PointType(-99, 19, 0)
        Assert.Same(p, mexico.Localiza(p, Nothing, Nothing, Nothing, "SISMO", errores, advertencias))
        Assert.Equal("Z1", mexico.ZonaAgrupacion("SISMO", p).Trim())
        Assert.Equal("B", mexico.ZonaDiseñoPorSismo(p).Trim())
    End Sub

    ''' The residential master table holds two buildings of zone CU1, the second in a country that is not authorised
    Friend Shared Sub EscribeTablaMaestraCU1()
        RCoreDatos.Prepara()
        Dim archivo As String = Path.Combine(RCoreDatos.Carpeta, "System", "System52", "TMSismoResidencial.mdb")
        File.Delete(archivo)
        RCoreCarteraTests.EscribeCartera(archivo, RCoreCarteraTests.Registro(1, 52), RCoreCarteraTests.Registro(2, 99))
        Using con As New SqliteConnection("Data Source=" & archivo & ";Pooling=False")
            con.Open()
            Dim cmd = con.CreateCommand()
            cmd.CommandText = "ALTER TABLE TB_INCISOS ADD COLUMN ZONA TEXT DEFAULT 'CU1'; ALTER TABLE TB_INCISOS RENAME COLUMN A_O_CONSTRUCCION TO AÑO_CONSTRUCCION; " &
                "ALTER TABLE TB_INCISOS RENAME COLUMN A_O_REFUERZO TO AÑO_REFUERZO; ALTER TABLE TB_INCISOS RENAME COLUMN DA_OS_PREVIOS TO DAÑOS_PREVIOS"
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub CumulusKeepsItsValidBuildingsAndReportsTheOthers()
        EscribeTablaMaestraCU1()
        Dim c As New DatosCumulo
        For Each v In {("NUM_REGISTRO", "1"), ("NUM_CUMULO", "CU1"), ("RAMO", "SISMO"), ("GIRO", "Residencial"), ("CLAVE_PAIS", "52"), ("INM_VALOR_ASEGURABLE", "1"),
                       ("CONT_VALOR_ASEGURABLE", "1"), ("CONSEC_VALOR_ASEGURABLE", "0"), ("CONVENIO_VALOR_ASEGURABLE", "0"), ("DEDUCIBLE", "2"), ("COASEGURO", "10")}
            c(v.Item1) = v.Item2
        Next
        Dim errores As New ArrayList
        Dim poliza As New WELTEZO.Seguro.CabezaPoliza(WELTEZO.Seguro.TiposPoliza.Agrupada, "C-1", "SISMO", True)
        poliza.SetFechas(New Date(2026, 1, 1), New Date(2026, 12, 31))
        Dim edificios As ArrayList = CType(RCoreDatos.Paises(52), Ipais).SacaEdificiosDeCumulo(c, RCoreDatos.Paises, RCoreDatos.Modelos, RCoreDatos.FechaCorte, poliza, "SISMO", errores)
        Assert.True(edificios.Count = 1, String.Join(vbLf, errores.ToArray()))
        Assert.Equal(1, CType(edificios(0), DatosEdificio).NumeroDeRegistro)
        Assert.Contains("99", String.Join(vbLf, errores.ToArray()))
    End Sub

    <Fact>
    Public Sub CountriesAreLoadedAgainUnderTheInvariantCulture()
        RCoreDatos.Prepara()
        Dim cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Try
            ' R_Core loads the countries at each start of a step, and a server may run under the invariant culture
            Dim fp As New FabricaDePaises(RCoreDatos.Carpeta)
            Dim paises As Hashtable = FabricaDePaises.paisesDisponibles()
            Assert.Equal(1, paises.Count)
            Dim mexico As Ipais = paises(52)
            Assert.Equal("Z1", mexico.ZonaAgrupacion("SISMO", New PointType(-99, 19, 0)).Trim())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub
End Class
