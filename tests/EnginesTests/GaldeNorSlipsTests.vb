Imports System.Globalization
Imports System.IO
Imports GaldeNor.modTiposComunes
Imports Xunit
Imports T = EnginesTests.GaldeNorTrabajosTests

''' <summary>
''' Part 028 (SistemaR.exe): the loads of several portfolio files and the sums of LS, over the
''' chunks and the hazards, through the jobs as Main runs them.
''' </summary>
<Collection("GaldeNor")>
Public Class GaldeNorSlipsTests

    ''' <summary>The rows of the fixed-width per-location file, split into their fields.</summary>
    Private Shared Function Ubicaciones(ajustes As String) As List(Of String())
        Return File.ReadAllLines(T.Salida(ajustes, "Resultados por ubicación.res")).Skip(1).Where(Function(l) l.Trim().Length > 0).
            Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).ToList()
    End Function

    Private Shared Function Moneda(texto As String) As Double
        Return Double.Parse(texto.Trim("$"c).Replace(",", ""), CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Csv(ajustes As String, nombre As String) As List(Of String())
        Return File.ReadAllLines(T.Salida(ajustes, nombre)).Where(Function(l) l.Length > 0).Select(Function(l) l.Split(","c)).ToList()
    End Function

    <Fact>
    Public Sub LC_TwoIndividualPortfolioFiles_EvaluateEachBuildingOnce()
        ' The second file holds the sample's buildings under another policy number.
        Dim segunda = Path.Combine(Path.GetTempPath(), $"galdenor_cartera2_{Guid.NewGuid():N}.xml")
        File.WriteAllText(segunda, File.ReadAllText(T.Ejemplo("cartera.xml")).Replace("POL-001", "POL-002"))
        Dim a = T.Ajustes(Nothing, (1, "cartera.xml"), (1, segunda))
        T.Corre(a, "L")
        T.Corre(a, "LC")

        Dim filas = Ubicaciones(a)
        Assert.Equal(Enumerable.Repeat("POL-001", 4).Concat(Enumerable.Repeat("POL-002", 4)), filas.Select(Function(f) f(1)))
        ' The two policies hold the same buildings, so each keeps the same total and retained losses.
        Assert.Equal(filas.Take(4).Select(Function(f) (f(13), f(15))), filas.Skip(4).Select(Function(f) (f(13), f(15))))
    End Sub

    <Fact>
    Public Sub LS_Pml_IsThePmlOfTheSummedChunkScenariosOfEveryHazard()
        Dim a = T.Ajustes(Nothing, (1, "cartera.xml"))
        T.CargaYTrozos(a)
        T.Corre(a, "LS")

        ' The scenarios of each hazard added up over the chunk files, as LS reads them.
        Dim perdida(6) As RES_PEL, banPel(6) As Boolean
        For pel = 3 To 6
            perdida(pel).Initialize(1000)
            banPel(pel) = True
            For Each archivo In Directory.GetFiles(Path.GetDirectoryName(a), $"pRH{pel}_*.rhb")
                Dim res = DirectCast(T.Trozo(archivo).Res, RES_PEL)
                perdida(pel).NESC = res.NESC
                For k = 1 To res.NESC
                    perdida(pel).Frec(k) = res.Frec(k)
                    perdida(pel).EsceTotal(k).Agrega(res.EsceTotal(k))
                    perdida(pel).EsceRetenido(k).Agrega(res.EsceRetenido(k))
                    perdida(pel).EsceGUP(k).Agrega(res.EsceGUP(k))
                    perdida(pel).EsceCesion(k).Agrega(res.EsceCesion(k))
                Next
            Next
        Next
        Dim tr(7) As Double, pml(7) As TIPO_PRIMAS
        GaldeNor.modPML.sacaTR(tr)
        GaldeNor.modPML.PMLNuevo(500, perdida, tr, 7, pml, banPel, 0, 0)

        Dim escrito As New DataSet()
        escrito.ReadXml(T.Salida(a, "PML.xml"))
        Dim filas = escrito.Tables("PML").Rows.Cast(Of DataRow)().ToList()
        Assert.Equal(Enumerable.Range(1, 7).Select(Function(k) (tr(k), pml(k).Total)),
                     filas.Select(Function(r) (CDbl(r("TR")), CDbl(r("Total")))))
        ' Hail (hazard 4) keeps its premium in the project.
        Dim granizo = Directory.GetFiles(Path.GetDirectoryName(a), "pRH4_*.rhb").Sum(Function(f) CDbl(T.Trozo(f).Res.PPAnual.Total))
        Assert.True(granizo > 0)
        Dim proyecto = T.Salida(a, "ProyectoResultado.resrh")
        Assert.Equal(granizo, CDbl(T.EnDominio(Function(e) e.Consulta(proyecto, "SELECT PPAnualTot FROM TBPerdidaPeligro WHERE NumId = 4"))), 6)
    End Sub

    <Fact>
    Public Sub LS_PerLocationFile_AddsUpToTheTotalPremiumOfEveryChunk()
        Dim a = T.Ajustes(Nothing, (1, "cartera.xml"))
        T.CargaYTrozos(a)
        T.Corre(a, "LS")

        Dim filas = Ubicaciones(a)
        Assert.Equal(4, filas.Count)
        ' Premiums are written to the cent.
        Assert.Equal(T.ValorXml(T.Salida(a, "Resultados.xml"), 1), filas.Sum(Function(f) Moneda(f(5))), 0.01 * filas.Count)
    End Sub

    <Fact>
    Public Sub LS_OedResults_PerPerilLocationPremiumsAddUpToEachPerilsPremium()
        Dim a = T.Ajustes(Nothing, (1, "cartera.xml"))
        T.Corre(a, "L", resultadosOED:=True)
        T.Corre(a, "LC", 1, 2, resultadosOED:=True)
        T.Corre(a, "LC", 2, 2, resultadosOED:=True)
        T.Corre(a, "LS", resultadosOED:=True)

        ' AAL_Peril.csv: one row a hazard (3 to 6) and the total; PremiumsLocByPeril.csv: one row a
        ' building, four columns a hazard in the same order, the gross premium first.
        Dim aal = Csv(a, "AAL_Peril.csv").Skip(1).Select(Function(f) Double.Parse(f(1), CultureInfo.InvariantCulture)).ToList()
        Dim ubicaciones = Csv(a, "PremiumsLocByPeril.csv").Skip(1).ToList()
        Assert.Equal(5, aal.Count)
        Assert.Equal(4, ubicaciones.Count)
        For pel = 0 To 3
            Dim columna = 1 + 4 * pel
            Assert.Equal(aal(pel), ubicaciones.Sum(Function(f) Double.Parse(f(columna), CultureInfo.InvariantCulture)), 6)
        Next
        Assert.Equal(aal(4), aal.Take(4).Sum(), 6)
    End Sub

    <Fact>
    Public Sub EvalPerdidaEscEspecifico_KeepsEachBuildingsLossUnderItsPortfolioNumber()
        Dim a = T.Ajustes(Nothing, (2, "cartera_colectiva.sqlite"))
        T.Corre(a, "L")
        ' This domain, set up as the jobs set it: POL-C02 holds buildings 4 and 5, with the largest losses.
        GaldeNorEjecutor.Programa("checkConfig", a)
        GaldeNor.MDeclaracionesGlobales.systemPath = GaldeNor.Program._analysis.SystemPath
        GaldeNorEjecutor.Programa("loadHazard")
        GaldeNorEjecutor.Programa("loadPoliciesBin")
        GaldeNorEjecutor.Programa("loadPortfolioBin")
        ReDim GaldeNor.MDeclaracionesGlobales.G_PERDIDA(GaldeNor.MDeclaracionesGlobales.G_NUM_EDIFICIOS)
        Dim perdida(6) As RES_PEL, banPel(6) As Boolean
        banPel(4) = True
        For esc = 1 To 24
            GaldeNor.modComunes.EvalPerdidaEscEspecificoTot(4, esc, Nothing, perdida, 0, banPel, 0, 0)
            GaldeNor.modComunes.EvalPerdidaEscEspecificoRet(4, esc, Nothing, perdida, 0, banPel, 0, 0)
        Next
        Dim g = GaldeNor.MDeclaracionesGlobales.G_PERDIDA
        Assert.True(g(4).PerdidasInd.Total > 0 AndAlso g(5).PerdidasInd.Total > 0)
        Assert.True(g(4).PerdidasInd.Retenida > 0 AndAlso g(5).PerdidasInd.Retenida > 0)
    End Sub

    <Fact>
    Public Sub LS_TwoChunks_GiveEachBuildingTheMaximumLossOfOneChunk()
        ' A second policy: building 1 of the sample at three times its values, not the largest loss of
        ' the largest scenario, so LS keeps the maximum losses that the chunk files hold for it.
        Dim doc = XDocument.Load(T.Ejemplo("cartera.xml"))
        doc.Root.Elements("RRC1").Where(Function(f) f.Element("NUM_REGISTRO").Value <> "1").Remove()
        doc.Root.Element("RRC1").Element("NUM_POLIZA").Value = "POL-002"
        For Each valor In doc.Root.Element("RRC1").Elements().Where(Function(e) e.Name.LocalName.EndsWith("VALOR_ASEGURABLE"))
            valor.Value = (3 * Double.Parse(valor.Value, CultureInfo.InvariantCulture)).ToString(CultureInfo.InvariantCulture)
        Next
        Dim segunda = Path.Combine(Path.GetTempPath(), $"galdenor_cartera2_{Guid.NewGuid():N}.xml")
        doc.Save(segunda)
        Dim perdidas = Function(trozos As Integer)
                           Dim a = T.Ajustes(Nothing, (1, "cartera.xml"), (1, segunda))
                           T.Corre(a, "L")
                           For i = 1 To trozos
                               T.Corre(a, "LC", i, trozos)
                           Next
                           T.Corre(a, "LS")
                           Return Ubicaciones(a).Select(Function(f) (Moneda(f(13)), Moneda(f(15)))).ToList()
                       End Function
        Dim uno = perdidas(1)
        Assert.True(uno(4).Item1 > 0)
        Assert.Equal(uno, perdidas(2))
    End Sub

End Class
