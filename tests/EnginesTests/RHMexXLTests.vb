Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Xunit

' Part 008: the XL rules of RH_Mex.Utils over a .resrh that part 028's CProyecto writes: an
' indemnity of 200 M and two perils of 3 and 2 scenarios, at rates as given or scaled below 1.
<Collection("GaldeNor")>
Public Class RHMexXLTests
    Private Const Indemnizacion As Double = 200000000.0

    Private ReadOnly systemPath As String = AppDomain.CurrentDomain.BaseDirectory

    ' Peril index 0 stays empty as in 028; the rates of the five scenarios are scaled by escala.
    Private Function EscribeResRH(ruta As String, escala As Double) As String
        Dim frec()() As Double = {New Double() {0, 1.5, 0.05, 0.005}, New Double() {0, 0.2, 0.01}}
        Dim ep()() As Double = {New Double() {0, 2000000.0, 10000000.0, 30000000.0}, New Double() {0, 5000000.0, 40000000.0}}
        Dim sd()() As Double = {New Double() {0, 3000000.0, 10000000.0, 20000000.0}, New Double() {0, 5000000.0, 30000000.0}}
        Dim pel(2) As GaldeNor.modTiposComunes.RES_PEL
        pel(0).Initialize(0)
        For k As Integer = 1 To 2
            Dim n As Integer = frec(k - 1).Length - 1
            pel(k).Initialize(n)
            pel(k).NESC = n
            For j As Integer = 1 To n
                pel(k).EsceRetenido(j).Llena(ep(k - 1)(j), sd(k - 1)(j) ^ 2, 0, Indemnizacion, 0.1, 0)
                pel(k).EsceTotal(j).Llena(ep(k - 1)(j), sd(k - 1)(j) ^ 2, 0, Indemnizacion, 0.1, 0)
                pel(k).Frec(j) = escala * frec(k - 1)(j)
            Next
        Next
        Dim resrh As String = Path.Combine(ruta, "ProyectoResultado.resrh")
        File.Copy(Path.Combine(systemPath, "System", "ProyectoRH_Mex.sys"), resrh)
        Dim proy As New GaldeNor.CProyecto
        proy.sRutaProyecto = resrh
        proy.pPerdidaPeligro = pel
        proy.pTR = New Double() {0, 50, 100, 200, 500, 1000, 1500, 2500}
        Dim pml(7) As GaldeNor.modTiposComunes.TIPO_PRIMAS
        proy.pPML = pml
        proy.pVal_Aseg_Total_G = Indemnizacion
        proy.pVal_Indem_Ret_G = Indemnizacion
        proy.pIndem_Ret_PC_G = 100
        proy.pBanPel_G = New Boolean() {False, True, True}
        proy.RutaCarteraIndep = "cartera.xml"
        proy.RutaCarteraColect = ""
        proy.FechaCorte = "31/12/2024"
        proy.guardarProyecto()
        proy.cerrarConexion()
        Return resrh
    End Function

    ' Loads a fresh .resrh in es-MX (the currency format the tables use) and hands it to the test.
    Private Sub ConProyecto(escala As Double, prueba As Action(Of RH_Mex.Utils.Utils))
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")
        Dim ruta As String = Path.Combine(Path.GetTempPath(), "rhmexxl_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(ruta)
        Try
            Dim u As New RH_Mex.Utils.Utils(systemPath)
            Assert.True(u.LoadResRH(EscribeResRH(ruta, escala)))
            prueba(u)
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
            Try
                Directory.Delete(ruta, True)
            Catch
            End Try
        End Try
    End Sub

    <Fact>
    Public Sub PerdidaSobreLaUltimaCapaCuentaUnaVez()
        ConProyecto(1, Sub(u)
                           u.ActualizaCapa(1, 25000000.0, 100)
                           Dim pml1 = RHMexTests.PML(u, Indemnizacion)
                           Assert.Equal(30, pml1.Length)
                           Assert.True(pml1.Last().Item2 > 50000000.0)
                           ' Kept whole below the limit, and above it no layer takes anything.
                           For Each par In pml1
                               Assert.InRange(par.Item1, par.Item2 - 20000, par.Item2 + 20000)
                           Next
                       End Sub)
    End Sub

    <Fact>
    Public Sub TasasMenoresQueUnoDanCurvasYReinstalaciones()
        ConProyecto(0.5, Sub(u)
                             Dim curva As Double(,) = u.getXLCurveTrs()
                             Assert.Equal(7, curva.GetLength(0))
                             For i As Integer = 1 To 6
                                 Assert.True(curva(i, 1) >= curva(i - 1, 1))
                             Next
                             Assert.True(curva(6, 1) > 0)
                             Dim tasas As Double(,) = u.getXLCurveTasas()
                             Assert.Equal(10000.0, tasas(29, 0), 1)
                             Dim fila As DataRow = u.getPrimas().Rows(0)
                             Assert.True(RHMexTests.Moneda(fila("PerdidaCapa")) > 0)
                             Assert.False(IsDBNull(fila("Reinstalacion")))
                             Assert.False(IsDBNull(fila("Reinstala_Promedio")))
                         End Sub)
    End Sub

    <Fact>
    Public Sub EliminaCapaTrasActualizaCapaLaQuita()
        ConProyecto(1, Sub(u)
                           u.ActualizaCapa(1, 25000000.0, 100)
                           u.AgregaCapa(100000000.0, 50)
                           u.AgregaCapa(Indemnizacion, 0)
                           u.ActualizaCapa(2, 100000000.0, 60)
                           Assert.Equal(3, u.getPrimas().Rows.Count)
                           ' Without the 60 % layer, everything above 25 M is ceded.
                           u.EliminaCapa(1)
                           Assert.Equal(2, u.getPrimas().Rows.Count)
                           For Each par In RHMexTests.PML(u, Indemnizacion)
                               Dim esperado As Double = Math.Min(par.Item2, 25000000.0)
                               Assert.InRange(par.Item1, esperado - 20000, esperado + 20000)
                           Next
                       End Sub)
    End Sub

    ' Layer j takes at most its width from each simulated event above its floor; the events of one
    ' simulated year add up, and PerdidaCapa is the worst year's sum (Reinstalacion: in whole widths).
    <Fact>
    Public Sub PerdidaCapaSumaLosEventosDeUnAnio()
        ConProyecto(1, Sub(u)
                           u.ActualizaCapa(1, 25000000.0, 100)
                           u.AgregaCapa(100000000.0, 100)
                           u.AgregaCapa(Indemnizacion, 100)
                           Dim limites() As Double = {0, 25000000.0, 100000000.0, Indemnizacion}
                           Dim filas As DataRowCollection = u.getPrimas().Rows
                           Assert.Equal(3, filas.Count)
                           For j As Integer = 1 To 3
                               Dim ancho As Double = limites(j) - limites(j - 1)
                               Dim anios As Dictionary(Of Integer, Double) = AniosDeCapa(u, limites(j - 1), ancho, Nothing)
                               Dim peor As Double = anios.Values.Max()
                               Assert.Equal(peor, RHMexTests.Moneda(filas(j - 1)("PerdidaCapa")), 0.01)
                               Assert.Equal(Math.Floor(peor / ancho), CDbl(filas(j - 1)("Reinstalacion")))
                           Next
                       End Sub)
    End Sub

    ' After a deletion AgregaCapa checks a new layer against the layers left: one above the last
    ' is added, and once the last row is reset to the whole indemnity, none below it is.
    <Fact>
    Public Sub AgregaCapaTrasEliminaCapaMiraLasCapasQueQuedan()
        ConProyecto(1, Sub(u)
                           u.ActualizaCapa(1, 25000000.0, 100)
                           u.AgregaCapa(100000000.0, 50)
                           u.AgregaCapa(Indemnizacion, 0)
                           u.EliminaCapa(2)
                           u.AgregaCapa(150000000.0, 0)
                           Assert.Equal(3, u.getPrimas().Rows.Count)
                           u.EliminaCapa(2)
                           u.EliminaCapa(1)
                           u.EliminaCapa(0)
                           u.AgregaCapa(100000000.0, 50)
                           Assert.Equal(1, u.getPrimas().Rows.Count)
                           For Each par In RHMexTests.PML(u, Indemnizacion)
                               Assert.InRange(par.Item1, par.Item2 - 20000, par.Item2 + 20000)
                           Next
                       End Sub)
    End Sub

    ' Each simulated year's loss in the layer above piso, of width ancho, from the simulated events
    ' of the project's XL (each event capped at the width); ultimo is the last event's time.
    Private Shared Function AniosDeCapa(u As RH_Mex.Utils.Utils, piso As Double, ancho As Double, ByRef ultimo As Double) As Dictionary(Of Integer, Double)
        Dim xl As Object = GetType(RH_Mex.Utils.Utils).GetField("objXL",
            Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(u)
        Dim perdida() As Double = xl.PuntosSimulacion("SimulacionesLoss")
        Dim tiempo() As Double = xl.PuntosSimulacion("SimulacionesTime")
        ultimo = tiempo(perdida.Length - 1)
        Dim anios As New Dictionary(Of Integer, Double)
        For i As Integer = 1 To perdida.Length - 1
            If perdida(i) > piso Then
                Dim anio As Integer = CInt(Math.Floor(tiempo(i)))
                anios(anio) = If(anios.ContainsKey(anio), anios(anio), 0) + Math.Min(perdida(i) - piso, ancho)
            End If
        Next
        Return anios
    End Function

    ' Part 008's Reinstala_Promedio, the average reinstatements a year of each layer: a simulated
    ' year counts the whole widths that its events use in the layer, once; the count is averaged
    ' over the simulated years. A layer above the first counts its own widths too.
    <Fact>
    Public Sub ReinstalaPromedioCuentaLosAnchosUsadosEnElAnio()
        ConProyecto(1, Sub(u)
                           u.ActualizaCapa(1, 5000000.0, 100)
                           u.AgregaCapa(15000000.0, 100)
                           u.AgregaCapa(200000000.0, 100)
                           Dim limites() As Double = {0, 5000000.0, 15000000.0, 200000000.0}
                           Dim filas As DataRowCollection = u.getPrimas().Rows
                           For j As Integer = 1 To 3
                               Dim ancho As Double = limites(j) - limites(j - 1)
                               Dim ultimo As Double
                               Dim usados As Double = AniosDeCapa(u, limites(j - 1), ancho, ultimo).Values.Sum(Function(s) Math.Floor(s / ancho))
                               If j = 2 Then Assert.True(usados > 0)
                               Assert.Equal(usados / ultimo, CDbl(filas(j - 1)("Reinstala_Promedio")), 6)
                           Next
                       End Sub)
    End Sub
End Class
