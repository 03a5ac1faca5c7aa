<System.CLSCompliant(True)>
<System.Serializable()>
Public Structure Segmento
    '   Straight segment from P1 to P2. A value type: array elements are filled with Iguala
    '   without New.
    Public P1 As PointType
    Public P2 As PointType
    Sub New(ByVal newP1 As PointType, ByVal newP2 As PointType)
        P1 = New PointType(newP1)
        P2 = New PointType(newP2)
    End Sub
    Public Sub Iguala(ByVal S As Segmento)
        P1 = New PointType(S.P1)
        P2 = New PointType(S.P2)
    End Sub
    Public ReadOnly Property Centroide() As PointType
        Get
            Return (P1 + P2) / 2.0#
        End Get
    End Property
    Public Function Length(Optional ByVal CoordenadasEnGrados As Boolean = False) As Double
        '   With coordinates in degrees the length is measured in km, after KiloNormaliza
        '   about P1
        If CoordenadasEnGrados Then Return P2.KiloNormaliza(P1).Magnitud()
        Return (P2 - P1).Magnitud()
    End Function
    Public Shared Function DivideEn4(ByVal S As Segmento) As Segmento()
        '   Four equal segments in elements 1 to 4; element 0 is unused
        Dim R(4) As Segmento
        Dim d As PointType = (S.P2 - S.P1) / 4.0#
        For k As Integer = 1 To 4
            R(k) = New Segmento(S.P1 + d * (k - 1), S.P1 + d * k)
        Next k
        Return R
    End Function
End Structure
