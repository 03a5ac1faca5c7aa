Imports Xunit

' Part 008: Reinstala_Promedio, the average reinstatements a year of each XL layer, on the .resrh
' of RHMexXLTests.
<Collection("GaldeNor")>
Public Class RHMexReinstalacionesTests
    ' A simulated year counts the whole widths that its events (each capped at the width) use in
    ' the layer, once; the count is averaged over the simulated years. A layer above the first
    ' counts its own widths too.
    <Fact>
    Public Sub ReinstalaPromedioCuentaLosAnchosUsadosEnElAnio()
        Call New RHMexXLTests().ConProyecto(1, Sub(u)
            u.ActualizaCapa(1, 5000000.0, 100)
            u.AgregaCapa(15000000.0, 100)
            u.AgregaCapa(200000000.0, 100)
            Dim xl As Object = GetType(RH_Mex.Utils.Utils).GetField("objXL",
                Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(u)
            Dim perdida() As Double = xl.PuntosSimulacion("SimulacionesLoss")
            Dim tiempo() As Double = xl.PuntosSimulacion("SimulacionesTime")
            Dim limites() As Double = {0, 5000000.0, 15000000.0, 200000000.0}
            Dim filas As DataRowCollection = u.getPrimas().Rows
            For j As Integer = 1 To 3
                Dim ancho As Double = limites(j) - limites(j - 1)
                Dim anios As New Dictionary(Of Integer, Double)
                For i As Integer = 1 To perdida.Length - 1
                    If perdida(i) > limites(j - 1) Then
                        Dim anio As Integer = CInt(Math.Floor(tiempo(i)))
                        anios(anio) = If(anios.ContainsKey(anio), anios(anio), 0) + Math.Min(perdida(i) - limites(j - 1), ancho)
                    End If
                Next
                Dim usados As Double = anios.Values.Sum(Function(s) Math.Floor(s / ancho))
                If j = 2 Then Assert.True(usados > 0)
                Assert.Equal(usados / tiempo(perdida.Length - 1), CDbl(filas(j - 1)("Reinstala_Promedio")), 6)
            Next
        End Sub)
    End Sub
End Class
