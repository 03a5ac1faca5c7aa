Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Xunit

' Part 008: XL layers over a .resrh that part 028's CProyecto writes. 028 and 008 both hold types
' named RES_PEL, DIST_PERDIDA and TIPO_PRIMAS, so every such name here is qualified.
<Collection("GaldeNor")>
Public Class RHMexTests
    ''' <summary>
    ''' One figure serves as insured value, retained indemnity and each scenario's cap, so a
    ''' retained PML percentage converts back to currency against it.
    ''' </summary>
    Private Const ValIndemRet As Double = 100000000.0
    Private Const L1 As Double = 20000000.0
    Private Const L2 As Double = 50000000.0

    Private ReadOnly systemPath As String = AppDomain.CurrentDomain.BaseDirectory

    ' One peril (index 1; index 0 stays empty as in 028) with three scenarios of known losses.
    Private Function EscribeResRH(ruta As String) As String
        Dim pel(1) As GaldeNor.modTiposComunes.RES_PEL
        pel(0).Initialize(0)
        pel(1).Initialize(3)
        pel(1).NESC = 3
        ' Mean annual loss, sum of Frec * EP: 1.5 * 2 M + 0.05 * 10 M + 0.005 * 30 M = 3.65 M, the
        ' premium checked below.
        Dim frec() As Double = {0, 1.5, 0.05, 0.005}
        Dim ep() As Double = {0, 2000000.0, 10000000.0, 30000000.0}
        Dim sd() As Double = {0, 3000000.0, 10000000.0, 20000000.0}
        For j As Integer = 1 To 3
            ' The second argument is the variance, sd squared; retained and total scenarios are
            ' filled identically, so gross equals retained before any layer.
            pel(1).EsceRetenido(j).Llena(ep(j), sd(j) ^ 2, 0, ValIndemRet, 0.1, 0)
            pel(1).EsceTotal(j).Llena(ep(j), sd(j) ^ 2, 0, ValIndemRet, 0.1, 0)
            pel(1).Frec(j) = frec(j)
        Next
        Dim pml(7) As GaldeNor.modTiposComunes.TIPO_PRIMAS
        ' Return periods follow the peril array's layout, with index 0 unused; the eight zeroed
        ' PML entries match them one for one.
        Dim tr() As Double = {0, 50, 100, 200, 500, 1000, 1500, 2500}

        Dim resrh As String = Path.Combine(ruta, "ProyectoResultado.resrh")
        ' The project is written into a copy of the System template, so the copy must exist before
        ' guardarProyecto runs.
        File.Copy(Path.Combine(systemPath, "System", "ProyectoRH_Mex.sys"), resrh)
        Dim proy As New GaldeNor.CProyecto
        proy.sRutaProyecto = resrh
        proy.pPerdidaPeligro = pel
        proy.pTR = tr
        proy.pPML = pml
        proy.pVal_Aseg_Total_G = ValIndemRet
        proy.pVal_Indem_Ret_G = ValIndemRet
        proy.pIndem_Ret_PC_G = 100
        ' One flag per peril index: only peril 1 is evaluated.
        proy.pBanPel_G = New Boolean() {False, True}
        proy.RutaCarteraIndep = "cartera.xml"
        proy.RutaCarteraColect = ""
        proy.FechaCorte = "31/12/2024"
        proy.guardarProyecto()
        proy.cerrarConexion()
        Return resrh
    End Function

    Friend Shared Function Moneda(s As Object) As Double
        ' Parsing uses the thread's current culture, so callers must switch to es-MX before
        ' reading tables.
        Return Double.Parse(CStr(s), NumberStyles.Currency)
    End Function

    Private Shared Function Primas(u As RH_Mex.Utils.Utils) As Double()
        Return u.getPrimas().Rows.Cast(Of DataRow)().Select(Function(r) Moneda(r("Prima"))).ToArray()
    End Function

    ' Net PML (currency) and gross retained PML (percent of the indemnity) per return period.
    Friend Shared Function PML(u As RH_Mex.Utils.Utils, indemnizacion As Double) As Tuple(Of Double, Double)()
        ' Item2 example: "25.5 %" of a 100 M indemnity gives 25.5 * 100 M / 100 = 25.5 M.
        Return u.getDataTablePML().Rows.Cast(Of DataRow)().Select(
            Function(r) Tuple.Create(Moneda(r("PMLdespuesXLMoneda")),
                                     Double.Parse(CStr(r("PMLRetenido")).Replace("%", "").Trim()) * indemnizacion / 100)).ToArray()
    End Function

    <Fact>
    Public Sub CapasCambianPrimasYPML()
        ' The culture is restored in Finally, so other tests on the thread keep theirs.
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")
        Dim ruta As String = Path.Combine(Path.GetTempPath(), "rhmex_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(ruta)
        Try
            Dim resrh As String = EscribeResRH(ruta)
            Dim u As New RH_Mex.Utils.Utils(systemPath)
            Assert.True(u.LoadResRH(resrh))

            ' One layer up to the indemnity at 100% retention: net equals gross.
            Dim p0() As Double = Primas(u)
            Assert.Single(p0)
            ' About the mean annual loss of the scenarios, sum of Frec * EP.
            Assert.InRange(p0(0), 0.9 * 3650000.0, 1.1 * 3650000.0)
            Dim pml0 = PML(u, ValIndemRet)
            ' The PML table has 30 return periods, while the XL curve below has 7 rows.
            Assert.Equal(30, pml0.Length)
            For Each par In pml0
                ' The 10 000 tolerance absorbs rounding in the percentage column.
                Assert.InRange(par.Item1, par.Item2 - 10000, par.Item2 + 10000)
            Next
            ' The longest return period's gross loss exceeds L2, so every layer cut below actually
            ' binds.
            Assert.True(pml0.Last().Item2 > L2)
            Dim curva0 As Double(,) = u.getXLCurveTrs()
            Assert.Equal(7, curva0.GetLength(0))
            Assert.True(curva0(6, 1) > L2)

            ' 0-L1 kept, L1-L2 kept at 50%, above L2 ceded.
            u.ActualizaCapa(1, L1, 100)
            u.AgregaCapa(L2, 50)
            u.AgregaCapa(ValIndemRet, 0)
            ' Rejected: above the indemnity, and not above the last layer.
            u.AgregaCapa(2 * ValIndemRet, 0)
            u.AgregaCapa(L1, 0)
            ' Both rejected calls leave the three accepted layers: 0–L1, L1–L2 and L2–indemnity.
            Dim p1() As Double = Primas(u)
            Assert.Equal(3, p1.Length)
            ' The top layer retains 0 %, so its premium is about zero.
            Assert.InRange(p1(2), 0, 0.000001 * p0(0))
            Assert.True(p1(0) > 0 AndAlso p1(1) > 0)
            Assert.True(p1(0) + p1(1) < p0(0))
            Dim pml1 = PML(u, ValIndemRet)
            For Each par In pml1
                Dim g As Double = par.Item2
                ' Example: gross 35 M keeps 20 M + 0.5 * 15 M = 27.5 M; any gross above L2 keeps
                ' 20 M + 15 M = 35 M.
                Dim esperado As Double = If(g <= L1, g, L1 + 0.5 * (Math.Min(g, L2) - L1))
                Assert.InRange(par.Item1, esperado - 10000, esperado + 10000)
            Next
            Dim curva1 As Double(,) = u.getXLCurveTrs()
            For i As Integer = 0 To 6
                ' Each curve point is capped at 35 M and never above the one-layer curve.
                Assert.True(curva1(i, 1) <= L1 + 0.5 * (L2 - L1) + 1)
                Assert.True(curva1(i, 1) <= curva0(i, 1) + 1)
            Next

            ' Without the 50% layer, everything above L1 is ceded.
            u.EliminaCapa(1)
            Dim p2() As Double = Primas(u)
            Assert.Equal(2, p2.Length)
            ' The first layer is unchanged, so its premium is the same.
            Assert.Equal(p1(0), p2(0), 2)
            Assert.InRange(p2(1), 0, 0.000001 * p0(0))
            For Each par In PML(u, ValIndemRet)
                Assert.InRange(par.Item1, Math.Min(par.Item2, L1) - 10000, Math.Min(par.Item2, L1) + 10000)
            Next
            Dim curva2 As Double(,) = u.getXLCurveTrs()
            ' With everything above L1 ceded, the curve's top point is L1.
            Assert.InRange(curva2(6, 1), L1 - 1, L1 + 1)
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
            ' A failed cleanup is ignored so it cannot hide the test's outcome.
            Try
                Directory.Delete(ruta, True)
            Catch
            End Try
        End Try
    End Sub

    <Fact>
    Public Sub LoadResRHSinArchivoLanza13020()
        Dim u As New RH_Mex.Utils.Utils(systemPath)
        Dim ex = Assert.Throws(Of Exception)(Function() u.LoadResRH(Path.Combine(Path.GetTempPath(), "no_existe.resrh")))
        ' A missing file surfaces as a plain Exception whose message starts with these error
        ' codes.
        Assert.StartsWith("13020: ExcDB 13002 (a)", ex.Message)
    End Sub
End Class
