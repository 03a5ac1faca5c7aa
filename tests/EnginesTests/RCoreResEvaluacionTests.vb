Imports System.IO
Imports R.Evaluacion
Imports R.ResEvaluacion
Imports WELTEZO.LossFunctions
Imports Xunit

Public Class RCoreResEvaluacionTests

    <Fact>
    Public Sub PmlTableFollowsTheKnownScenarioLoss()
        RCoreDatos.Prepara()
        Dim d As String = Path.Combine(RCoreDatos.Carpeta, "pml_" & Guid.NewGuid().ToString("N"))
        Dim cartera = RCoreCarteraTests.CargaCartera(d, RCoreCarteraTests.Registro(1, 52))
        Dim ev As New CEvaluacion(RCoreDatos.Modelos, RCoreDatos.FechaCorte, AppDomain.CurrentDomain.BaseDirectory)
        ev.CalculaPerdidaTotal(cartera)
        Dim res As CResEvaluacion = ev("SISMO")
        ' one scenario of frequency 0.01 whose loss is 212 000 (84 800 retained): the annual premium is
        ' 0.01 of it; below 100 years nothing is exceeded that often, beyond it the whole loss is
        Assert.Equal(2120.0, res.Prima.Total, 3)
        Assert.Equal(848.0, res.Prima.Retenida, 3)
        Dim t As DataTable = res.generaTablaPML_numeric()
        Assert.Equal({50, 100, 200, 500, 1000, 1500, 2000, 2500, 4500}, t.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("TR"))).ToArray())
        Assert.Equal(0.0, CDbl(t.Rows(0)("Tot")))
        Assert.InRange(CDbl(t.Rows(1)("Tot")), 1.0, 211999.0)
        For i As Integer = 2 To t.Rows.Count - 1
            Assert.Equal(212000.0, CDbl(t.Rows(i)("Tot")), 0)
            Assert.Equal(84800.0, CDbl(t.Rows(i)("Ret")), 0)
        Next
        ' a loss below the scenario's is exceeded 0.01 times a year: once in 100 years
        Assert.Equal(100.0, res.generaPeriodoRetorno(100000.0, ClaseDePerdida.Total), 6)
    End Sub
End Class
