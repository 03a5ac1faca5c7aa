Imports System.IO
Imports Xunit

''' <summary>
''' Part 028 (SistemaR.exe): the settings reader and the rules of the merged modules that the jobs
''' rest on, called through the program's own code.
''' </summary>
<Collection("GaldeNor")>
Public Class GaldeNorTests

    Private Shared Function Ajustes(json As String) As String
        Dim archivo = Path.Combine(Path.GetTempPath(), $"galdenor_{Guid.NewGuid():N}.json")
        File.WriteAllText(archivo, json)
        Return archivo
    End Function

    <Fact>
    Public Sub CheckConfig_ReadsGoodSettings_AndRejectsBadOnes()
        Dim bueno = Ajustes("{""CutOffDate"":""2024-06-30T00:00:00"",""Portfolios"":[{""Type"":1,""FileName"":""cartera.sqlite""}]," &
                            """ResultsPath"":""/tmp/res"",""SystemPath"":""/tmp/sys"",""Scenario"":""esc.est""}")
        ' checkConfig returns True for a readable file and leaves the parsed settings in
        ' Program._analysis, which the asserts below read.
        Assert.True(CBool(GaldeNorEjecutor.Programa("checkConfig", bueno)))
        Dim analisis = GaldeNor.Program._analysis
        Assert.Equal(New Date(2024, 6, 30), analisis.CutOffDate)
        ' The Type value 1 in the JSON is read as portfolioType.ind.
        Assert.Equal(GaldeNor.portfolioType.ind, analisis.Portfolios(0).Type)
        Assert.Equal("cartera.sqlite", analisis.Portfolios(0).FileName)
        Assert.Equal("/tmp/sys", analisis.SystemPath)

        ' System.Text.Json takes ISO-8601 dates only, and a missing file is a bad settings file too.
        Assert.False(CBool(GaldeNorEjecutor.Programa("checkConfig", Ajustes("{""CutOffDate"":""30/06/2024""}"))))
        Assert.False(CBool(GaldeNorEjecutor.Programa("checkConfig", Path.Combine(Path.GetTempPath(), "no_existe_galdenor.json"))))
    End Sub

    <Fact>
    Public Sub CheckPortfolios_PicksTheLoaderByExtension_AndRefusesMixedTypes()
        ' The settings are set directly, without checkConfig, so only the portfolio names matter
        ' here.
        Dim analisis As New GaldeNor.Assessment With {.Portfolios = New List(Of GaldeNor.Portfolio) From {
            New GaldeNor.Portfolio With {.FileName = "a.db"}, New GaldeNor.Portfolio With {.FileName = "b.db"}}}
        GaldeNor.Program._analysis = analisis
        ' Two portfolios with the same extension give one loader, and the call returns 1.
        Assert.Equal(1, CInt(GaldeNorEjecutor.Programa("checkPortfolios")))

        ' The second name now has a different extension from the first, and checkPortfolios throws
        ' on a mix of loaders instead of returning one.
        analisis.Portfolios(1).FileName = "b.csv"
        Assert.ThrowsAny(Of Exception)(Sub() GaldeNorEjecutor.Programa("checkPortfolios"))
    End Sub

    <Fact>
    Public Sub ChunksEscenarios_SplitsScenariosForLC_KeepingAtLeastTenPerChunk()
        ' 25 scenarios in two chunks: 1 to 12 and 13 to 25, and both chunks keep at least ten.
        ' With 15 scenarios, two chunks would hold about 7 each, so a single chunk of 1 to 15 is
        ' returned.
        Assert.Equal({Tuple.Create(1, 12), Tuple.Create(13, 25)}, GaldeNor.modComunes.chunksEscenarios(1, 25, 2))
        ' Fewer than ten scenarios a chunk: the chunks are halved until each holds ten.
        Assert.Equal({Tuple.Create(1, 15)}, GaldeNor.modComunes.chunksEscenarios(1, 15, 2))
    End Sub

    <Fact>
    Public Sub SacaAltitud_WithoutInterpolation_ReturnsTheNearestNode()
        ' A 2 x 2 byte grid over [0,1]²: 1 at the origin, 2 to its right, 4 above it, 3 at the far corner.
        Dim carpeta = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"galdenor_topo_{Guid.NewGuid():N}")).FullName
        Using w As New BinaryWriter(File.Create(Path.Combine(carpeta, "malla.grd")))
            w.Write(New Byte(3) {}) : w.Write(2S) : w.Write(2S)
            For Each d In {0.0, 1.0, 0.0, 1.0, 1.0, 4.0} : w.Write(d) : Next
            ' The node bytes are written row by row: 1 and 2 on the bottom row, then 4 and 3 on
            ' the top row.
            w.Write(New Byte() {1, 2, 4, 3})
        End Using
        File.WriteAllText(Path.Combine(carpeta, "indice.dat"), "1" & vbLf & "0,1,1" & vbLf & "0,1,1" & vbLf & "malla.grd" & vbLf)
        Dim mapa As New GaldeNor.modTopo.Mapa_Topo()
        mapa.IniciaTopo(Path.Combine(carpeta, "indice.dat"), 1)
        ' Each query point lies 0.1 from one corner, so the nearest-node lookup returns that
        ' corner's byte, and the four queries hit all four nodes.
        Assert.Equal({1.0F, 2.0F, 4.0F, 3.0F}, {mapa.SacaAltitud(0.1, 0.1, False), mapa.SacaAltitud(0.9, 0.1, False),
                                                mapa.SacaAltitud(0.1, 0.9, False), mapa.SacaAltitud(0.9, 0.9, False)})
    End Sub

    <Fact>
    Public Sub CalPerViento_UsesWithoutAWindCurve_TakeNoWindLoss()
        ' Uses 26 and 34 have no wind curve: as in CalPerHuracan, a wind of 30 gives them no loss.
        Dim viento As Type = GetType(GaldeNor.modTopo).Assembly.GetType("GaldeNor.modViento")
        Dim privado = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        Dim malla As New GaldeNor.modTopo.Tipo_MALLA With {.Dx = 1, .Dy = 1}
        malla.Cabeza.Xhi = 1 : malla.Cabeza.Yhi = 1
        ' This grid header with Dx = Dy = 1 and upper bounds of 1 spans two nodes on each axis,
        ' matching the 2 × 2 arrays set below.
        viento.GetField("M_Cabeza_E", privado).SetValue(Nothing, malla)
        ' A wind of 30 with a deviation of 5 at every node, so the building's position gives the
        ' same wind wherever it falls.
        viento.GetField("M_EV", privado).SetValue(Nothing, New Short(1, 1) {{30, 30}, {30, 30}})
        viento.GetField("M_DesvV", privado).SetValue(Nothing, New Short(1, 1) {{5, 5}, {5, 5}})
        For Each uso As Byte In {26, 34}
            Dim edificio As New GaldeNor.modTiposComunes.DATOS_EDIFICIO With {.UsoInmueble = uso, .NoPisos = 1, .PesoInm = 1}
            edificio.Equivalente.Asegurable = 1000
            edificio.Posicion.FE = 10
            Dim argumentos As Object() = {edificio, 1, New GaldeNor.modTiposComunes.DIST_RUBRO With {.rubro = New GaldeNor.modTiposComunes.DIST_PERDIDA(4) {}},
                                          New GaldeNor.modTiposComunes.DIST_PERDIDA, CShort(1)}
            ' Reflection's Invoke copies ByRef arguments back into the array, so the loss is read
            ' from argumentos(3) after the call.
            viento.GetMethod("CalPerViento").Invoke(Nothing, argumentos)
            Assert.Equal(0.0, CDbl(CType(argumentos(3), GaldeNor.modTiposComunes.DIST_PERDIDA).EP))
        Next
    End Sub

    <Fact>
    Public Sub CincoEscenarios_SourcesFilesWithoutRows_GiveAReportOfHeadersOnly()
        For Each tipo In {3, 4}
            ' The source files of hazards 3 and 4 get only a header line and no rows.
            File.WriteAllText(GaldeNor.Funciones_Generales.obtenerRutaArchivo(tipo, False), "Peligro" & vbLf)
        Next
        Dim reporte = Path.GetTempFileName()
        GaldeNor.modComunes.EscribeArchivoCincoEscenarios(reporte)
        ' Only the report's header survives; no scenario row is written.
        Assert.Single(File.ReadAllLines(reporte).Where(Function(l) l.Length > 0))
    End Sub

    <Fact>
    Public Sub ClsCSV_ToDataTable_AFieldOfTheWrongType_FailsTheRead()
        Dim csv = Path.Combine(Path.GetTempPath(), $"galdenor_{Guid.NewGuid():N}.csv")
        ' The third record's NUM_REGISTRO is 2.5, which does not fit the integer field, so the
        ' whole read must fail.
        File.WriteAllText(csv, "NUM_POLIZA,NUM_REGISTRO" & vbLf & "POL-001,1" & vbLf & "POL-001,2.5" & vbLf)
        Dim lector As New GaldeNor.ClsCSV(Globalization.CultureInfo.InvariantCulture, True, Text.Encoding.UTF8)
        Assert.ThrowsAny(Of CsvHelper.CsvHelperException)(Function() lector.toDataTable(csv))
    End Sub

End Class
