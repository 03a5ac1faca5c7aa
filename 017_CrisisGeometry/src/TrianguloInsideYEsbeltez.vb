Partial Public Class Triangulo
    Public Function InsideTriangulo(ByVal P As PointType) As Boolean
        '   Whether the XY projection of P falls in the triangle, edges included, whatever the
        '   vertex order
        Dim d1 As Double = (V2.x - V1.x) * (P.y - V1.y) - (V2.y - V1.y) * (P.x - V1.x)
        Dim d2 As Double = (V3.x - V2.x) * (P.y - V2.y) - (V3.y - V2.y) * (P.x - V2.x)
        Dim d3 As Double = (V1.x - V3.x) * (P.y - V3.y) - (V1.y - V3.y) * (P.x - V3.x)
        Dim HayNeg As Boolean = d1 < 0 Or d2 < 0 Or d3 < 0
        Dim HayPos As Boolean = d1 > 0 Or d2 > 0 Or d3 > 0
        Return Not (HayNeg And HayPos)
    End Function
    Public Function IsSlender(ByVal AnguloMinimo As Double) As Boolean
        '   A triangle is slender when one of its internal angles is below AnguloMinimo degrees;
        '   a triangle with a side of zero length is slender
        Dim Vs() As PointType = {V1, V2, V3}
        For k As Integer = 0 To 2
            Dim u1 As PointType = Vs((k + 1) Mod 3) - Vs(k)
            Dim u2 As PointType = Vs((k + 2) Mod 3) - Vs(k)
            Dim m As Double = CDbl(u1.Magnitud()) * u2.Magnitud()
            If m = 0.0# Then Return True
            Dim Coseno As Double = System.Math.Max(-1.0#, System.Math.Min(1.0#, u1.Dot(u2) / m))
            If System.Math.Acos(Coseno) * 180.0# / System.Math.PI < AnguloMinimo Then Return True
        Next k
        Return False
    End Function
End Class
