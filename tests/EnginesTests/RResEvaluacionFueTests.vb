Imports System.IO
Imports R.Evaluacion
Imports R.ResEvaluacion
Imports Xunit

''' The scenario files (.FUE) of part 027, as R_Core's LS job writes them (MostrarHumana off).
Public Class RResEvaluacionFueTests

    <Fact>
    Public Sub EachFueRowHoldsTheFieldsOfItsHeader()
        RCoreDatos.Prepara()
        Dim d As String = Path.Combine(RCoreDatos.Carpeta, "fue_" & Guid.NewGuid().ToString("N"))
        Dim cartera = RCoreCarteraTests.CargaCartera(d, RCoreCarteraTests.Registro(1, 52))
        Dim ev As New CEvaluacion(RCoreDatos.Modelos, RCoreDatos.FechaCorte, AppDomain.CurrentDomain.BaseDirectory)
        ev.CalculaPerdidaTotal(cartera)
        ev("SISMO").generaArchivoFue(d, False)

        For Each archivo In {"res_SISMO_TOTAL.FUE", "res_SISMO_RETENIDO.FUE"}
            Dim lineas() As String = File.ReadAllLines(Path.Combine(d, archivo))
            Assert.Equal(2, lineas.Length)
            ' rows begin with a separator that the header lacks; past it, one field per column, the scenario name last
            Dim cabecera() As String = lineas(0).Trim("|"c).Split("|"c), fila() As String = lineas(1).Trim("|"c).Split("|"c)
            Assert.Equal(cabecera.Length, fila.Length)
            Assert.Equal("Costa", fila.Last())
        Next
    End Sub
End Class
