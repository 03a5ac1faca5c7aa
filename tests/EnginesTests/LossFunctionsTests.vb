Imports System.Globalization
Imports System.Threading
Imports WELTEZO.LossFunctions
Imports WELTEZO.Seguro
Imports Xunit

Public Class LossFunctionsTests
    ''' P(X <= x) for X ~ Beta(6, 14), the relative loss of mean 0.3 and deviation 0.1, by Simpson
    Private Shared Function Beta614(x As Double) As Double
        Const n As Integer = 2000
        Dim B As Double = 120.0 * 6227020800.0 / 1.21645100408832E+17
        Dim h As Double = x / n, s As Double = 0
        For k As Integer = 0 To n
            Dim t As Double = k * h
            s += If(k = 0 Or k = n, 1, If(k Mod 2 = 1, 4, 2)) * t ^ 5 * (1 - t) ^ 13
        Next
        Return s * h / 3 / B
    End Function

    <Fact>
    Public Sub DeductibleLimitAndCoinsuranceOnALossDistribution()
        ' value 1000, limit 800, deductible 10 %, coinsurance 20 %, all retained
        Dim seg As New CondicionesDeSeguro(1000, 800, 10, 20, 100, False)
        Dim fija As PerdidaIndividual = New PerdidaIndividual(300, 0, 1000, 0, 0).BrutaANeta(seg)
        Assert.Equal((300 - 100) * 0.8, fija.Esperanza, 6)
        Assert.Equal((800 - 100) * 0.8, fija.ValorExpuesto, 6)
        ' with spread: 0.8 E[min(max(L - 100, 0), 700)], integrated from the beta's distribution
        Dim esperada As Double = 0
        For k As Integer = 0 To 699
            esperada += 1 - Beta614((100 + k + 0.5) / 1000)
        Next
        Dim neta As PerdidaIndividual = New PerdidaIndividual(300, 100, 1000, 0, 0).BrutaANeta(seg)
        Assert.InRange(neta.Esperanza, esperada * 0.8 - 0.5, esperada * 0.8 + 0.5)
        Assert.InRange(neta.DesviacionEstandar, 1, 100)
    End Sub

    ''' A deductible layer up to 100 that the insurer keeps none of, then 100-600 at 10 % coinsurance
    Private Shared Function PolizaDeDosCapas() As CabezaPoliza
        Dim pol As New CabezaPoliza(TiposPoliza.PrimerRiesgo, "P", "R", False)
        Dim c1 As New Capa, c2 As New Capa
        c1.Llena(100, 0, 0, 0)
        c2.Llena(600, 100, 10, 0)
        pol.AgregaCapa(c1)
        pol.AgregaCapa(c2)
        Return pol
    End Function

    <Fact>
    Public Sub PolicyLayersOnABuildingLoss()
        Dim pol As CabezaPoliza = PolizaDeDosCapas()
        Dim capas() As Double = Nothing
        Dim neta As PerdidaIndividual = New PerdidaIndividual(300, 0, 1000, 0, 0).AplicaCapas(pol, capas)
        Assert.Equal(180.0, neta.Esperanza, 6)
        Assert.Equal(450.0, neta.ValorExpuesto, 6)
        ' the same loss with a small spread comes out close
        Dim conDispersion As PerdidaIndividual = New PerdidaIndividual(300, 30, 1000, 0, 0).AplicaCapas(pol, capas)
        Assert.InRange(conDispersion.Esperanza, 170, 182)
        Assert.Equal(0.0, capas(1), 6)
        Assert.Equal(conDispersion.Esperanza, capas(1) + capas(2), 6)
    End Sub

    <Fact>
    Public Sub PmlAtAReturnPeriodOfOneScenario()
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")
        Try
            ' one building loss of mean 300 and deviation 100 on 1000, in a scenario of frequency 0.01
            Dim edificio As New PerdidaIndividual(300, 100, 1000, 0, 0)
            Dim poliza As New PerdidaColectivaMultiple
            poliza.AgregaIndividualMultiple(New PerdidaIndividualMultiple(edificio, edificio, New PerdidaIndividual(0, 0, 0, 1, 0)))
            Dim capas() As Double = Nothing
            Dim escenario As New ResultadosEscenario(0.01, "S1", 1)
            escenario.AgregaPerdidaDePoliza(poliza.AplicaLimitePoliza(New CabezaPoliza(TiposPoliza.Individual, "I", "I", False), 0, capas))
            Dim amenaza As New ResultadosAmenaza(1, 1)
            amenaza.AgregaEscenario(1, escenario)
            Dim amenazas() As ResultadosAmenaza = {Nothing, amenaza}

            ' 200 years: exceeded with probability 1/2 in the scenario, so the median loss
            Dim pml200 As Double = PMLFunctions.NuaBeta(1 / 200.0, 1000, ClaseDePerdida.Total, amenazas, 0, 0)
            Assert.Equal(0.005, PMLFunctions.BetaAnu(pml200, ClaseDePerdida.Total, amenazas, 0)(0), 6)
            Assert.Equal(0.5, Beta614(pml200 / 1000), 3)
            Dim pml1000 As Double = PMLFunctions.NuaBeta(1 / 1000.0, 1000, ClaseDePerdida.Total, amenazas, 0, 0)
            Assert.Equal(0.9, Beta614(pml1000 / 1000), 3)
            ' a return period shorter than the scenario's own never reaches the loss
            Assert.True(PMLFunctions.NuaBeta(1 / 50.0, 1000, ClaseDePerdida.Total, amenazas, 0, 0) < 0.001)
            ' a limit of 400, exceeded more often than once in 1000 years (0.01 x 0.163), gives the limit
            Assert.InRange(PMLFunctions.NuaBeta(1 / 1000.0, 400, ClaseDePerdida.Total, amenazas, 0, 0), 399.9, 400)
            ' the results saved and loaded back give the same PML
            Dim ms As New System.IO.MemoryStream
            amenaza.GuardarDatos(New System.IO.BinaryWriter(ms))
            ms.Position = 0
            Dim cargadas() As ResultadosAmenaza = {Nothing, ResultadosAmenaza.CargarDatos(New System.IO.BinaryReader(ms))}
            Assert.Equal("S1", cargadas(1).NombreEscenario(1))
            Assert.Equal(pml200, PMLFunctions.NuaBeta(1 / 200.0, 1000, ClaseDePerdida.Total, cargadas, 0, 0), 6)
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    <Fact>
    Public Sub ALossThatIsEitherNoneOrTotal()
        ' no loss or the whole 1000, each with probability 1/2: no beta part can be fitted
        Dim perdida As New PerdidaIndividual(500, 500, 1000, 0.5, 0.5)
        Assert.Equal(0.5, perdida.ProbExcedencia(300), 9)
        ' the layers of PolicyLayersOnABuildingLoss pay 0.9 * 500 on a total loss
        Dim pol As CabezaPoliza = PolizaDeDosCapas()
        Dim capas() As Double = Nothing
        Dim neta As PerdidaIndividual = perdida.AplicaCapas(pol, capas)
        Assert.Equal(225.0, neta.Esperanza, 6)
        Assert.Equal(225.0, neta.DesviacionEstandar, 6)
        Assert.Equal(0.5, neta.P1, 9)
    End Sub

    <Fact>
    Public Sub ScenarioResultsUnderTheInvariantCulture()
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            Assert.Equal("S1", New ResultadosEscenario(0.01, "S1", 1).Nombre)
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub
End Class
