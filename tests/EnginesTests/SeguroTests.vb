Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports R.ClasesGenerales
Imports WELTEZO.LossFunctions
Imports WELTEZO.Seguro
Imports Xunit

Public Class SeguroTests
    Private Shared Function Capa(limite As Double, coaseguro As Double, retencion As Double, nombre As String) As Capa
        Dim c As New Capa With {.NumeroCapa = nombre}
        c.Llena(limite, retencion, coaseguro, 0)
        Return c
    End Function

    ''' layers 0-100 (coinsurance 10, retention 50) and 100-300 (coinsurance 0, retention 20)
    Private Shared Function Poliza() As CabezaPoliza
        Dim p As New CabezaPoliza(TiposPoliza.Agrupada, "POL-1", "INCENDIO", False)
        p.AgregaCapa(Capa(100, 10, 50, "Capa0"))
        p.AgregaCapa(Capa(300, 0, 20, "Capa1"))
        Return p
    End Function

    <Fact>
    Public Sub PolicyLayersSplitALossBetweenPayers()
        Dim p As CabezaPoliza = Poliza()
        Assert.Equal(2, p.NumCapas)
        Assert.Equal(65.0, p.BrutaANeta(200, QuienPaga.Asegurador), 9)
        Assert.Equal(10.0, p.BrutaANeta(200, QuienPaga.Cliente), 9)
        Assert.Equal(125.0, p.BrutaANeta(200, QuienPaga.ReAsegurador), 9)
        ' the names other parts use for the insurer give the insurer's share
        Assert.Equal(65.0, p.BrutaANeta(200, QuienPaga.Cedente), 9)
        ' above the top limit nothing more is paid
        Assert.Equal(85.0, p.BrutaANeta(500, QuienPaga.Asegurador), 9)
        Assert.Equal(85.0, p.ValorIndemnizableARetencionDePoliza, 9)
        Assert.Equal(290.0, p.ValorIndemnizableBrutoDePoliza, 9)
        Assert.Empty(p.Valida(TiposPoliza.Agrupadas))
        Assert.True(p.EstanOrdenados(TiposPoliza.Agrupadas))
        ' an independent policy keeps the loss per building: its policy values are zero
        Assert.Equal(0.0, New CabezaPoliza(TiposPoliza.Individual, "I", "I", False).ValorIndemnizableARetencionDePoliza)
    End Sub

    <Fact>
    Public Sub PolicyIsCheckedAndTravelsThroughABinaryStream()
        Dim p As CabezaPoliza = Poliza()
        p.AgregaCapa(Capa(250, 120, 20, ""))
        Dim mensajes As ArrayList = p.Valida(TiposPoliza.Agrupadas)
        ' coinsurance above 100, no name, limit below the layer under it
        Assert.Equal(3, mensajes.Count)
        For Each m As String In mensajes
            Assert.False(String.IsNullOrWhiteSpace(m))
        Next
        p.EliminaCapa(3)
        p.SetFechas(New Date(2024, 1, 1), New Date(2024, 12, 31))
        p.AgregaEdificio(7, 1000)
        p.AgregaEdificio(8, 500)
        Dim ms As New MemoryStream
        p.EscribeBinario(New BinaryWriter(ms))
        ms.Position = 0
        Dim q As CabezaPoliza = CabezaPoliza.LeeBinario(New BinaryReader(ms))
        Assert.Equal(TiposPoliza.Agrupadas, q.Tipo)
        Assert.Equal(New Date(2024, 12, 31), q.FechaFin)
        Assert.Equal(8, q.EdificioFinal)
        Assert.Equal(1500.0, q.ValorAsegurablePoliza)
        Assert.Equal(65.0, q.BrutaANeta(200, QuienPaga.Asegurador), 9)
        ' a stream announcing more layers than it holds is refused
        ms.SetLength(ms.Length - 8)
        ms.Position = 0
        Assert.Throws(Of EndOfStreamException)(Function() CabezaPoliza.LeeBinario(New BinaryReader(ms)))
    End Sub

    <Fact>
    Public Sub BuildingInsuranceWithCombinedLimit()
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")
        Try
            ' building: value 1000, limit 800, deductible 5 %, coinsurance 10 %, retention 50 %
            Dim edificio As New CondicionesDeSeguro(1000, 800, 5, 10, 50, False)
            ' contents fall under the combined limit of 400
            Dim contenidos As New CondicionesDeSeguro(500, 500, 0, 0, 50, True)
            Dim combinado As New CondicionesDeSeguro
            combinado.SetAsegurable(500) : combinado.SetLimite(400) : combinado.SetRetencion(50)
            Dim nada As New CondicionesDeSeguro
            Dim ds As New DatosSeguro(edificio, contenidos, nada, nada, combinado, 3, TiposPoliza.Independiente, 1, "0100")
            Assert.Equal(1500.0, ds.ValorAsegurable)
            ' (800 - 50) * 0.9 for the building plus 400 for the combined cover; contents not again
            Assert.Equal(1075.0, ds.ValorIndemnizableBruto, 9)
            Assert.Equal(537.5, ds.ValorRetenido, 9)
            Assert.Equal(1200.0, ds("0100"), 9)
            Assert.Same(ds.Seguro(TiposRubro.Combinado), ds.Seguro(TiposRubro.CampoVacio))
            Assert.Empty(ds.ValidaCoherencia())

            edificio.SetCoaseguro(120)
            Dim malo As New DatosSeguro(edificio, nada, nada, nada, nada, -1, TiposPoliza.Independiente, 1, "0000")
            Dim mensajes As ArrayList = malo.ValidaCoherencia()
            Assert.Equal(2, mensajes.Count)
            Assert.StartsWith("Edificio", CStr(mensajes(0)))
            Assert.Throws(Of Exception)(Function() malo.Seguro(TiposRubro.Humana))
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    ''' The evaluation applies a building's insurance to its loss per line; a server may run under the
    ''' invariant culture.
    <Fact>
    Public Sub LinesUnderTheCombinedCoverWithZeroRetentionKeepTheirLossBeforeRetention()
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            ' contents lose 100 of 500 on average, fully insured, and nothing is retained
            Dim contenidos As New PerdidaIndividual(100, 50, 500, 0, 0)
            Dim perdida As New PerdidaPorRubro(New PerdidaIndividual, contenidos, New PerdidaIndividual, New PerdidaIndividual, New PerdidaIndividual)
            Dim nada As New CondicionesDeSeguro
            Dim propia As New DatosSeguro(nada, New CondicionesDeSeguro(500, 500, 0, 0, 0, False), nada, nada, nada, 0, TiposPoliza.Independiente, 1, "0000")
            Dim agrupada As New DatosSeguro(nada, New CondicionesDeSeguro(500, 500, 0, 0, 0, True), nada, nada, New CondicionesDeSeguro(500, 500, 0, 0, 0, False), 0, TiposPoliza.Independiente, 1, "0100")
            ' on its own cover or pooled under the combined one, the loss before retention is the same
            For Each seguro As DatosSeguro In {propia, agrupada}
                Dim neta As PerdidaIndividualMultiple = perdida.AplicaSeguroIndividual(seguro)
                Assert.Equal(100.0, neta.Total.Esperanza, 9)
                Assert.Equal(0.0, neta.Retenida.Esperanza, 9)
            Next
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub
End Class
