''' <summary>
''' A value with the probability concentrated on it. Arrays of them describe a discrete
''' distribution from index 1 on; index 0 is unused.
''' </summary>
<Serializable()>
Public Structure ProbabilityConcentration
    Public Value As Double
    Public Weight As Double

    ''' <summary>
    ''' Moment of order Orden about zero: the sum of Weight * Value ^ Orden over indices 1 up.
    ''' </summary>
    Public Shared Function MomentosDeConcentraciones(ByVal Conc() As ProbabilityConcentration, ByVal Orden As Integer) As Double
        Dim Suma As Double = 0.0#
        For i As Integer = 1 To UBound(Conc)
            Suma += Conc(i).Weight * Conc(i).Value ^ Orden
        Next i
        Return Suma
    End Function
End Structure
