Imports System.IO
Imports Crisis.Attenuation.Attenuation
Imports Crisis.GeneralClasses.Clases
Imports Crisis.GeneralFunctions
Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
Imports Xunit

Public Class HazardTests
    ''' <summary>
    ''' Each call creates and returns a new empty directory under the temp path, named with a GUID
    ''' in its 32-digit "N" form, so every test writes its files where no other test looks.
    ''' </summary>
    Private Shared Function Carpeta() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "hazard_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' One earthquake scenario on a 3 x 3 grid over -100..-98, 18..20: mean 100 i + j, dispersion 0.5.
    ''' With a mean given, every scenario holds that mean everywhere instead.
    Friend Shared Sub EscribeAMENormal(ByVal archivo As String, Optional ByVal tipo As TipoAmenaza = TipoAmenaza.Sismo,
                                        Optional ByVal frecuencias() As Double = Nothing, Optional ByVal media As Double = 0)
        ' Scenario grids are indexed (intensity, moment): one intensity whose moment 1 holds the
        ' mean and moment 2 the dispersion, the sizes 1 and 2 given here and filled by the loops
        ' below.
        Dim ame As New AMENormal(tipo, 1, 2, TipoDistribucion.LogNormal, Enumeraciones.TipoVariable.TipoDouble, New WELTEZO.MetadatosCAPRA.MetaDatosCAPRA)
        ame.OpenWrite(archivo)
        ' A Nothing list of frequencies gives a single scenario of frequency 0.01; otherwise one
        ' scenario is added per frequency, every one with the same name and the same grids.
        For Each f As Double In If(frecuencias, {0.01})
            Dim esc As New EscenarioNormal
            esc.Name = "M8 costa"
            esc.Frecuencia = f
            ' Only index 1 of the first dimension and indices 1 and 2 of the second are filled
            ' below; index 0 is left Nothing.
            ReDim esc.mvarGrids(1, 2)
            For m As Integer = 1 To 2
                ' Three nodes each way between -100 and -98 and between 18 and 20 put a node every
                ' 1 degree, so node (i, j) lies at x = -101 + i, y = 17 + j.
                esc.mvarGrids(1, m) = New ModGRN(Enumeraciones.TipoVariable.TipoDouble, 3, 3, -100, -98, 18, 20, 1.0E+20, -1.0E+20)
                For i As Integer = 1 To 3
                    For j As Integer = 1 To 3
                        ' Moment 2 is the constant dispersion 0.5; moment 1 is media when
                        ' positive, else 100 i + j, so node (2, 2) at (-99, 19) holds 202 and its
                        ' west neighbour at (-100, 19) holds 102.
                        esc.mvarGrids(1, m).SetZValue(i, j, If(m = 2, 0.5, If(media > 0, media, 100 * i + j)))
                    Next
                Next
            Next
            ame.AddScenario(esc)
        Next
        ' Every scenario is added between OpenWrite and this Close, and the callers read the file
        ' only after it returns.
        ame.Close()
    End Sub

    <Fact>
    Public Sub HazardFileIsFoundByThePluginScanAndReadBackAtASite()
        Dim archivo As String = Path.Combine(Carpeta(), "sismo.ame")
        EscribeAMENormal(archivo)

        ' The plug-in scan of the program folder registered the classes of both hazard DLLs
        Assert.True(AMEFactory.ClasesAdmitidas.ContainsKey("WELTEZO.HazardGrid.AMENormal"))
        Assert.True(AMEFactory.ClasesAdmitidas.ContainsKey("AMESVarios.AMETortuga"))

        ' getAME picks the implementation from the file rather than from the caller, here giving
        ' AMENormal for the file just written.
        Dim ame As IAME = AMEFactory.getAME(archivo)
        Assert.IsType(Of AMENormal)(ame)
        Assert.True(ame.OpenRead(archivo))
        Assert.Equal(TipoAmenaza.Sismo, ame.HazardType)
        Assert.Equal(1, ame.NumScenarios)
        Assert.Equal("M8 costa", ame.ScenarioName(1))
        Assert.Equal(0.01, ame.Frequency(1))
        ' At a node the written value, between nodes the interpolated one, outside the grid NaN
        Assert.Equal(202.0, ame.GetIntensidad(1, 1, 1, New PointType(-99, 19, 0), Nothing), 9)
        Assert.Equal(0.5, ame.GetIntensidad(1, 1, 2, New PointType(-99, 19, 0), Nothing), 9)
        ' Halfway from x = -100 (102) to x = -99 (202) along y = 19, linear interpolation gives
        ' (102 + 202) / 2 = 152.
        Assert.Equal(152.0, ame.GetIntensidad(1, 1, 1, New PointType(-99.5, 19, 0), Nothing), 9)
        ' x = -97 lies a degree beyond the grid's east edge at -98, which yields NaN.
        Assert.True(Double.IsNaN(ame.GetIntensidad(1, 1, 1, New PointType(-97, 19, 0), Nothing)))
        ame.Close()
        ' The same instance opened again reads the file again
        Assert.True(ame.OpenRead(archivo))
        Assert.Equal(202.0, ame.GetIntensidad(1, 1, 1, New PointType(-99, 19, 0), Nothing), 9)
        ame.Close()

        Dim desconocido As String = Path.Combine(Path.GetDirectoryName(archivo), "otro.ame")
        ' A file whose first line names a class absent from ClasesAdmitidas makes getAME throw
        ' InvalidCastException.
        File.WriteAllText(desconocido, "Clase.Inexistente" & vbCrLf)
        Assert.Throws(Of InvalidCastException)(Function() AMEFactory.getAME(desconocido))
    End Sub

    <Fact>
    Public Sub XmlIndexOfGridsGoesToTheTortugaPlugin()
        Dim d As String = Carpeta()
        Dim normal As String = Path.Combine(d, "sismo.ame")
        EscribeAMENormal(normal)
        Dim origen As IAME = AMEFactory.getAME(normal)
        origen.OpenRead(normal)
        ' CovertToTortuga reads through the source while it is open, so origen is closed only
        ' after it returns; its output goes to the xml subfolder under the base name sismo.
        AMESVarios.AMETortuga.CovertToTortuga(origen, Path.Combine(d, "xml"), "sismo")
        origen.Close()

        ' The index it writes is sismo.AME in that subfolder, and getAME resolves it to
        ' AMETortuga.
        Dim indice As String = Path.Combine(d, "xml", "sismo.AME")
        Dim ame As IAME = AMEFactory.getAME(indice)
        Assert.Equal("AMESVarios.AMETortuga", ame.MyClassName)
        Assert.True(ame.OpenRead(indice))
        Assert.Equal("M8 costa", ame.ScenarioName(1))
        ' Only 4 decimals are compared here, looser than the 9 used for the AMENormal read of the
        ' same node.
        Assert.Equal(202.0, ame.GetIntensidad(1, 1, 1, New PointType(-99, 19, 0), Nothing), 4)
        Assert.Equal(3, ame.GetOnlyScenarioGridHeader(1).Nx)
        ' x = -101 is west of the -100 edge, so the converted grid returns NaN as well.
        Assert.True(Double.IsNaN(ame.GetIntensidad(1, 1, 1, New PointType(-101, 19, 0), Nothing)))
        ame.Close()
    End Sub

    <Fact>
    Public Sub LinealScenarioInterpolatesInsideItsTrianglesOnly()
        ' Two sections of three nodes, z = 10 + 2x + 4y; the second section is shorter, so (2, 1) is
        ' inside the bounds but outside every triangle
        Dim x() As Double = {0, 0, 1, 2, 0, 1, 1.5}
        Dim y() As Double = {0, 0, 0, 0, 1, 1, 1}
        ' v holds per node intensity 1, moment 1 the mean and moment 2 the dispersion; since z is
        ' linear in x and y, interpolation inside any triangle reproduces it exactly.
        Dim v(6, 1, 2) As Double
        For n As Integer = 1 To 6
            v(n, 1, 1) = 10 + 2 * x(n) + 4 * y(n)
            v(n, 1, 2) = 0.3
        Next
        Dim archivo As String = Path.Combine(Carpeta(), "marea.ame")
        Dim lin As New AMELineal(1, 2, TipoAmenaza.MareaDeTormenta, TipoDistribucion.LogNormal, New WELTEZO.MetadatosCAPRA.MetaDatosCAPRA)
        lin.OpenWrite(archivo)
        ' The 3 is the number of nodes per section, then the frequency and the name; both
        ' scenarios share nodes and values and differ only in frequency and name.
        lin.AddScenario(New EscenarioLineal(x, y, v, 3, 0.002, "Ciclón"))
        lin.AddScenario(New EscenarioLineal(x, y, v, 3, 0.004, "Ciclón 2"))
        lin.Close()

        Dim ame As IAME = AMEFactory.getAME(archivo)
        Assert.IsType(Of AMELineal)(ame)
        Assert.True(ame.OpenRead(archivo))
        Assert.Equal(2, ame.NumScenarios)
        Assert.Equal(0.004, ame.Frequency(2))
        ' (0.25, 0.5) lies in the triangle (0, 0), (1, 0), (0, 1), since 0.25 + 0.5 < 1; the plane
        ' gives 10 + 0.5 + 2 = 12.5.
        Assert.Equal(10 + 2 * 0.25 + 4 * 0.5, ame.GetIntensidad(2, 1, 1, New PointType(0.25, 0.5, 0), Nothing), 9)
        ' (1.2, 0.7) falls between the nodes x = 1..2 at y = 0 and x = 1..1.5 at y = 1; the plane
        ' gives 10 + 2.4 + 2.8 = 15.2.
        Assert.Equal(10 + 2 * 1.2 + 4 * 0.7, ame.GetIntensidad(2, 1, 1, New PointType(1.2, 0.7, 0), Nothing), 9)
        ' At node 2, (1, 0), moment 2 returns the stored dispersion 0.3 unchanged.
        Assert.Equal(0.3, ame.GetIntensidad(1, 1, 2, New PointType(1, 0, 0), Nothing), 9)
        Assert.True(Double.IsNaN(ame.GetIntensidad(1, 1, 1, New PointType(2, 1, 0), Nothing)))
        ' (3, 0) is beyond the bounds altogether, the other way to get NaN.
        Assert.True(Double.IsNaN(ame.GetIntensidad(1, 1, 1, New PointType(3, 0, 0), Nothing)))
        ' Xhi is the largest node x, 2, the same for both scenarios since they share their nodes.
        Assert.Equal(2.0, ame.GetOnlyScenarioGridHeader(2).Xhi)
        ame.Close()
        Assert.True(ame.OpenRead(archivo))
        Assert.Equal(10 + 2 * 0.25 + 4 * 0.5, ame.GetIntensidad(1, 1, 1, New PointType(0.25, 0.5, 0), Nothing), 9)
        ame.Close()
    End Sub

    <Fact>
    Public Sub ParametricScenarioGivesTheAttenuationOfItsSourceAtEachSite()
        Dim modelos(1) As ModeloAtenuacion
        modelos(1).Initialize(0, 0, 0)
        modelos(1).TipoBuiltIn = 4
        modelos(1).CoefUnidades = 1
        modelos(1).NombreModelo = "Youngs"
        ' periodos(0) is unused; periods 1 and 2 are 0 and 1, which is why NumIntensities is 2
        ' when read back.
        Dim periodos() As Double = {0, 0.0, 1.0}
        Dim extra As New DatosExtraParametrico(modelos, periodos)

        ' Point source at the surface, 30 km east and 40 km north of the origin (-99, 19)
        Dim origen As New PointType(-99, 19, 0)
        ' The focus offset (30, 40, 0) from origen puts the site at origen sqrt(30² + 40²) = 50 km
        ' from the source, the distance passed to Calaca below.
        Dim foco As New ParamJB(Triangulo.LlenaConVertices(New PointType(1, 0, 0), New PointType(0, 1, 0), New PointType(0, 0, 1)),
                                New PointType(30, 40, 0), 0, 0, 1, 1)
        ' The 11 x 11 header spans the same bounds as the AMENormal grids, with nodes 0.2 degree
        ' apart; sites outside it come back NaN.
        Dim cabeza As New GridHeader(11, 11, -100, -98, 18, 20, 0, 0)
        ' 7.0 is the magnitude reused in the Calaca checks, 0.003 the frequency and "M7" the name
        ' read back.
        Dim esc As New EscenarioParametrico(cabeza, foco, origen, 7.0, Enumerations.TipoSource.Point, 0.005642, 1.1513,
                                            0, New Short() {1}, New Poligono() {Nothing}, extra, 0.003, "M7")

        Dim archivo As String = Path.Combine(Carpeta(), "parametrico.ame")
        ' The writer gets the same models and periods, and read back it gives at origen exactly
        ' what Calaca computes from the stored source.
        Dim ame As New AMEParametrico(New WELTEZO.MetadatosCAPRA.MetaDatosCAPRA, modelos, periodos)
        ame.OpenWrite(archivo)
        ame.AddScenario(esc)
        ame.Close()

        Dim leido As IAME = AMEFactory.getAME(archivo)
        Assert.IsType(Of AMEParametrico)(leido)
        Assert.True(leido.OpenRead(archivo))
        Assert.Equal(2, leido.NumIntensities)
        Assert.Equal("M7", leido.ScenarioName(1))
        ' The site at the origin is 50 km from the source
        For T As Integer = 1 To 2
            ' Calaca(period, magnitude, distance, 0) gives the expected distribution straight from
            ' model 1, compared with the file's central value to 6 decimals and dispersion to 9.
            Dim esperada As VariableAleatoria = modelos(1).Calaca(periodos(T), 7.0, 50.0, 0)
            Assert.Equal(esperada.Central, leido.GetIntensidad(1, T, 1, origen, Nothing), 6)
            Assert.Equal(esperada.Dispersion, leido.GetIntensidad(1, T, 2, origen, Nothing), 9)
        Next
        ' Between the two periods the intensity is interpolated linearly
        Dim mitad As VariableAleatoria = CType(leido, AMEParametrico).GetIntensidadInterpolada(1, 0.5, origen)
        Assert.Equal((modelos(1).Calaca(0.0, 7.0, 50.0, 0).Central + modelos(1).Calaca(1.0, 7.0, 50.0, 0).Central) / 2, mitad.Central, 6)
        ' x = -95 is 3 degrees east of the grid's -98 edge, so no intensity is given.
        Assert.True(Double.IsNaN(leido.GetIntensidad(1, 1, 1, New PointType(-95, 19, 0), Nothing)))
        leido.Close()
        Assert.True(leido.OpenRead(archivo))
        Assert.Equal(modelos(1).Calaca(periodos(1), 7.0, 50.0, 0).Central, leido.GetIntensidad(1, 1, 1, origen, Nothing), 6)
        leido.Close()
    End Sub

    <Fact>
    Public Sub OldHazardGridKeepsItsScenarioNamesAndBoundsAndItsCopyReadsTheGrids()
        Dim archivo As String = Path.Combine(Carpeta(), "antiguo.ame")
        Dim hg As New HazardGridAntiguo
        ' Element 0 of the frequency and name arrays is unused, so two scenarios are declared:
        ' Ciclón at 0.01 and Sur at 0.002.
        hg.OpenWrite(archivo, Enumeraciones.TipoVariable.TipoDouble, TipoAmenaza.Sismo, TipoDistribucion.LogNormal, 1, 2, 1,
                     {0, 0.01, 0.002}, {Nothing, "Ciclón", "Sur"}, New WELTEZO.MetadatosCAPRA.MetaDatosCAPRA)
        For esc As Integer = 1 To 2
            Dim g As New ModGRN(Enumeraciones.TipoVariable.TipoDouble, 3, 3, -100, -98, 18, 20, 1.0E+20, -1.0E+20)
            For i As Integer = 1 To 3
                For j As Integer = 1 To 3
                    ' Grid esc holds 100 esc + 10 i + j, so node (2, 2) at (-99, 19) is 122 in the
                    ' first grid and 222 in the second.
                    g.SetZValue(i, j, 100 * esc + 10 * i + j)
                Next
            Next
            ' The first AddGRN call becomes scenario 1 and the second scenario 2, as the reads of
            ' 122 and 222 show.
            hg.AddGRN(g)
        Next
        hg.UpdateBounds(New BoundingBox(-100, -98, 18, 20))
        hg.Close()

        Assert.True(hg.OpenRead(archivo))
        Assert.Equal(2, hg.NumScenarios)
        Assert.Equal({"Ciclón", "Sur"}, {hg.ScenarioName(1), hg.ScenarioName(2)})
        Assert.Equal(0.002, hg.Frequency(2))
        Dim copia As New HazardGridAntiguo
        ' IgualaCon is called on the open hg, and the copy then reads scenario 1 itself.
        copia.IgualaCon(hg)
        Assert.Equal(122.0, copia.GetIntensidad(1, 1, 1, New PointType(-99, 19, 0), Nothing), 9)
        Assert.Equal(222.0, hg.GetIntensidad(2, 1, 1, New PointType(-99, 19, 0), Nothing), 9)
        hg.Close()
    End Sub

    <Fact>
    Public Sub OldParametricGridReadsBackTheEarthquakesItWrites()
        ' Youngs model at one period; a point source 30 km east and 40 km north of the origin
        Dim modelos(1) As ModeloAtenuacion
        modelos(1).Initialize(0, 0, 0)
        modelos(1).TipoBuiltIn = 4
        modelos(1).CoefUnidades = 1
        modelos(1).NombreModelo = "Youngs"
        Dim fuente As New RegionSismo(1, 0)
        fuente.TipoFuente = Enumerations.TipoSource.Point
        fuente.Imo(0) = 1
        ' The third vertex (0, 0, 1) of this triangle is what comes back as VectorUnitario(3).z =
        ' 1.
        Dim foco As New ParamJB(Triangulo.LlenaConVertices(New PointType(1, 0, 0), New PointType(0, 1, 0), New PointType(0, 0, 1)),
                                New PointType(30, 40, 0), 0, 0, 1, 1)
        Dim origen As New PointType(-99, 19, 0)
        Dim d As String = Carpeta()
        Dim hg As New HazardGridAntiguo
        ' One intensity, two moments, frequency 0.01 and name M7 at index 1, and a single period 0
        ' at index 1 of {0, 0.0}.
        hg.OpenWriteParametrico(Path.Combine(d, "prm.ame"), Enumeraciones.TipoVariable.TipoDouble, TipoAmenaza.Sismo, TipoDistribucion.LogNormal,
                                1, 2, {0, 0.01}, {Nothing, "M7"}, modelos, {0, 0.0}, New WELTEZO.MetadatosCAPRA.MetaDatosCAPRA)
        hg.AddSismoParFromCRISIS(New GridHeader(11, 11, -100, -98, 18, 20, 0, 0), 7.0, foco, origen, fuente)
        hg.Close()
        Assert.True(hg.OpenRead(Path.Combine(d, "prm.ame")))
        ' The earthquake as read is written again into a second file
        Dim copia As New HazardGridAntiguo
        copia.OpenWriteParametrico(Path.Combine(d, "copia.ame"), Enumeraciones.TipoVariable.TipoDouble, TipoAmenaza.Sismo, TipoDistribucion.LogNormal,
                                   1, 2, {0, 0.01}, {Nothing, "M7"}, modelos, {0, 0.0}, New WELTEZO.MetadatosCAPRA.MetaDatosCAPRA)
        ' The scenario read from prm.ame is written as is through AddSismoPar, so both files must
        ' give the same magnitude, focus and intensities.
        copia.AddSismoPar(hg.EscenarioParametrico)
        copia.Close()
        Assert.True(copia.OpenRead(Path.Combine(d, "copia.ame")))
        ' The site at the origin is 50 km from the focus
        Dim esperada As VariableAleatoria = modelos(1).Calaca(0.0, 7.0, 50.0, 0)
        For Each leido As HazardGridAntiguo In {hg, copia}
            Assert.Equal(7.0, leido.EscenarioParametrico.Magnitud)
            Assert.Equal(1.0, leido.EscenarioParametrico.Foco.VectorUnitario(3).z)
            Assert.Equal(esperada.Central, leido.GetIntensidad(1, 1, 1, origen, Nothing), 6)
            Assert.Equal(esperada.Dispersion, leido.GetIntensidad(1, 1, 2, origen, Nothing), 9)
            leido.Close()
        Next
    End Sub

    <Fact>
    Public Sub RiskOfEachTemporalityAddsTheLossesOfItsOwnHazards()
        Dim d As String = Carpeta()
        ' Wind in temporality 1, flood in temporality 2, each with two scenarios
        Dim viento As String = Path.Combine(d, "viento.ame")
        ' Media 200 makes every wind node 200 and media 500 every flood node 500, so each asset
        ' sees a constant intensity, with two scenarios per hazard.
        EscribeAMENormal(viento, TipoAmenaza.Viento, {0.01, 0.02}, 200)
        Dim inunda As String = Path.Combine(d, "inunda.ame")
        EscribeAMENormal(inunda, TipoAmenaza.Inundación, {0.005, 0.001}, 500)
        ' Physical loss I / 1000 of the value, human loss I / 100000 of the occupants
        File.WriteAllText(Path.Combine(d, "muro.fvu"), "Muro" & vbCrLf & "2" & vbCrLf & "0 0 0 0 0" & vbCrLf & "1000, 1, 0, 0.01, 0" & vbCrLf)
        ' vul.dat lists one class, key MUR, pointing to muro.fvu by a path relative to the folder.
        File.WriteAllText(Path.Combine(d, "vul.dat"), "Muros" & vbCrLf & "1" & vbCrLf & "MUR,1,muro.fvu" & vbCrLf)

        Dim base As String = Path.Combine(d, "expo")
        Dim shp As New Shape
        ' Field slot 0 is Nothing, so fields 1 to 5 are VALFIS, VALHUM, SE_VIENTO, SE_INUNDA and
        ' CLAVE_DEPE, the order the DBF records fill below.
        shp.OpenCreate(base, TiposShape.Point, {Nothing, New DBFFieldDescriptor("VALFIS", "N"c, 12, 2), New DBFFieldDescriptor("VALHUM", "N"c, 12, 2),
                       New DBFFieldDescriptor("SE_VIENTO", "C"c, 10, 0), New DBFFieldDescriptor("SE_INUNDA", "C"c, 10, 0), New DBFFieldDescriptor("CLAVE_DEPE", "C"c, 10, 0)})
        ' Both points, (-99, 19) and (-98.5, 18.5), lie inside the -100..-98 by 18..20 grids.
        For Each e In {(-99.0, 19.0, "A"), (-98.5, 18.5, "B")}
            Dim punto As New ShapeRecord(TiposShape.Point)
            punto.AddPoint(New PointType(e.Item1, e.Item2, 0))
            Dim dbf As New DBFRecord(True, 5)
            ' Each asset has value 1000 and 10 occupants, class MUR for both wind and flood, and
            ' key A or B.
            dbf(1) = 1000 : dbf(2) = 10 : dbf(3) = "MUR" : dbf(4) = "MUR" : dbf(5) = e.Item3
            shp.AddRecord(dbf, punto)
        Next
        shp.Close()

        Dim proyecto As New WELTEZO.Capra2.ClaseProyectoCapra
        proyecto.FileName = Path.Combine(d, "proyecto.txt")
        For Each a In {(viento, 1), (inunda, 2)}
            Dim ame As IAME = AMEFactory.getAME(a.Item1)
            Assert.True(ame.OpenRead(a.Item1))
            Dim vul As New WELTEZO.Capra2.VulnerabilidadCAPRA
            Assert.True(vul.Lee(Path.Combine(d, "vul.dat")))
            ' DefaultTemporalidad(2, Item2) places wind in the first and flood in the second of
            ' two temporalities, which is where PF_T1 and PF_T2 come from.
            proyecto.AddAmenaza(ame, vul, WELTEZO.Capra2.Temporalidad.DefaultTemporalidad(2, a.Item2))
        Next
        proyecto.AddExpo(base & ".shp")
        proyecto.ArchExpoEval = New Boolean(1) {}
        ' The loss results take their language from the culture, which a bare machine leaves invariant
        Dim cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-MX")
        Try
            ' The test requires an empty collection from ComputeRisk; the culture is restored even
            ' if it throws.
            Assert.Empty(proyecto.ComputeRisk(1.0))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try

        ' Two-point estimate of the lognormal intensity (dispersion 0.5): mean loss ratio I cosh(0.5) / 1000
        Dim riesgo As New Shape
        ' The results go to a shapefile named from the exposure base with _Riesgo appended; record
        ' 1 is read.
        Assert.True(riesgo.OpenRead(base & "_Riesgo"))
        riesgo.LeeRecord(1)
        ' Worked: per scenario the loss is 1000 × 200 cosh(0.5) / 1000 ≈ 225.5; weighted by
        ' frequencies 0.01 + 0.02 that is 6 × 1.1276 ≈ 6.77.
        Assert.Equal((0.01 + 0.02) * 200 * Math.Cosh(0.5), CDbl(riesgo.GetCurrentValueOfField("PF_T1")), 3)
        ' Flood: 0.006 × 500 × 1.1276 ≈ 3.38.
        Assert.Equal((0.005 + 0.001) * 500 * Math.Cosh(0.5), CDbl(riesgo.GetCurrentValueOfField("PF_T2")), 3)
        Assert.Equal((0.01 + 0.02) * 200 * Math.Cosh(0.5) / 10000, CDbl(riesgo.GetCurrentValueOfField("PH_T1")), 4)
        riesgo.Close()
        proyecto.Close()
    End Sub
End Class
