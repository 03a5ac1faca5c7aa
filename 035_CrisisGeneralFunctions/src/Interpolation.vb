''' <summary>
''' One-dimensional interpolation on curves stored in 1-based arrays.
''' </summary>
<CLSCompliant(True)> Public Module Interpolation

    ''' <summary>
    ''' Inverse interpolation on a hazard curve: x(1..n) are the logarithms of the intensity levels,
    ''' in ascending order, and y(1..n) their exceedance rates, which fall as the intensity grows.
    ''' Returns the intensity (not its logarithm) whose rate is Valor, interpolating ln(rate)
    ''' linearly in ln(intensity), or the rate itself where a rate is zero. Indice returns the
    ''' lower node of the interval used. A rate above y(1) gives 0, and one below y(n) gives the
    ''' last level.
    ''' </summary>
    Public Function AInterpola(ByVal x() As Double, ByVal y() As Double, ByVal n As Integer, ByVal Valor As Double, ByRef Indice As Integer) As Double
        Indice = 0
        If n < 1 Then Return 0.0
        If Valor > y(1) Then Return 0.0
        If n = 1 OrElse Valor <= y(n) Then
            Indice = n
            Return System.Math.Exp(x(n))
        End If

        Dim k As Integer = 1
        Do While k < n - 1 AndAlso y(k + 1) >= Valor
            k += 1
        Loop
        Indice = k

        Dim Frac As Double
        If y(k) = y(k + 1) Then
            Frac = 0.0
        ElseIf y(k) > 0 AndAlso y(k + 1) > 0 Then
            Frac = (System.Math.Log(Valor) - System.Math.Log(y(k))) / (System.Math.Log(y(k + 1)) - System.Math.Log(y(k)))
        Else
            Frac = (Valor - y(k)) / (y(k + 1) - y(k))
        End If
        Return System.Math.Exp(x(k) + Frac * (x(k + 1) - x(k)))
    End Function

End Module
