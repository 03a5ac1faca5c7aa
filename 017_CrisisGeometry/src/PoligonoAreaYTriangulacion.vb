Partial Public Class Poligono
    Public Sub IgualaCon(ByVal P As Poligono)
        mvarNombrePol = P.mvarNombrePol
        mvarAtributo = P.mvarAtributo
        Dim Nv As Integer = P.Nver
        ReDim mvarVertice(Nv)
        For J As Integer = 0 To Nv
            If P.mvarVertice(J) IsNot Nothing Then mvarVertice(J) = New PointType(P.mvarVertice(J))
        Next J
    End Sub
    Public Function Area(Optional ByVal CoordenadasEnGrados As Boolean = False) As Double
        '   Area in the XY plane, whatever the vertex order. With coordinates in degrees the
        '   vertices go through KiloNormaliza about the first one, and the area is in km2.
        Dim Nv As Integer = Nver
        If Nv < 3 Then Return 0.0#
        Dim P(Nv) As PointType
        For J As Integer = 1 To Nv
            If CoordenadasEnGrados Then
                P(J) = mvarVertice(J).KiloNormaliza(mvarVertice(1))
            Else
                P(J) = mvarVertice(J)
            End If
        Next J
        Dim Suma As Double = 0.0#
        For J As Integer = 1 To Nv
            Dim K As Integer = If(J = Nv, 1, J + 1)
            Suma += (P(K).y - P(J).y) * (P(K).x + P(J).x) / 2.0#
        Next J
        Return System.Math.Abs(Suma)
    End Function
    Public Function TriangulateInPlane(ByVal Plan As Integer, ByRef errMsg As String) As Triangulo()
        '   Triangulates the polygon projected on plane 1 (x,y), 2 (x,z) or 3 (y,z) by clipping
        '   ears. Returns Nver - 2 triangles from index 1, or Nothing with the reason in errMsg.
        Dim Nv As Integer = Nver
        errMsg = ""
        If Nv < 3 Then
            errMsg = "Polygon has too few vertex"
            Return Nothing
        End If
        '   Columns: the plane's two axes, then the third one (the order AcomodaTriangulos reads)
        Dim xy(3, Nv) As Double
        For J As Integer = 1 To Nv
            Dim V As PointType = mvarVertice(J)
            Select Case Plan
                Case 1
                    xy(1, J) = V.x : xy(2, J) = V.y : xy(3, J) = V.z
                Case 2
                    xy(1, J) = V.x : xy(2, J) = V.z : xy(3, J) = V.y
                Case Else
                    xy(1, J) = V.y : xy(2, J) = V.z : xy(3, J) = V.x
            End Select
        Next J
        '   The polygon must not be (nearly) perpendicular to the plane: compare the projected
        '   area with the area of the polygon in space (Newell's normal)
        Dim N As New PointType
        Dim Sentido As Double = 0.0#
        For J As Integer = 1 To Nv
            Dim K As Integer = If(J = Nv, 1, J + 1)
            Dim A As PointType = mvarVertice(J), B As PointType = mvarVertice(K)
            If A = B Then
                errMsg = "Vertices " & J & " and " & K & " coincide"
                Return Nothing
            End If
            N = N + New PointType((A.y - B.y) * (A.z + B.z), (A.z - B.z) * (A.x + B.x), (A.x - B.x) * (A.y + B.y))
            Sentido += xy(1, J) * xy(2, K) - xy(1, K) * xy(2, J)
        Next J
        If System.Math.Abs(Sentido) < 0.00001 * N.Magnitud() Or Sentido = 0.0# Then
            errMsg = "The polygon is perpendicular to this plane"
            Return Nothing
        End If
        Dim Signo As Double = System.Math.Sign(Sentido)
        Dim Restan As New List(Of Integer)
        For J As Integer = 1 To Nv
            Restan.Add(J)
        Next J
        Dim ixy3(3, Nv - 2) As Short
        Dim Nt As Integer = 0
        Dim I As Integer = 0
        Dim SinOreja As Integer = 0
        Do While Restan.Count > 3
            Dim a As Integer = Restan((I + Restan.Count - 1) Mod Restan.Count)
            Dim b As Integer = Restan(I Mod Restan.Count)
            Dim c As Integer = Restan((I + 1) Mod Restan.Count)
            If EsOreja(xy, Restan, a, b, c, Signo) Then
                Nt += 1
                ixy3(1, Nt) = CShort(a) : ixy3(2, Nt) = CShort(b) : ixy3(3, Nt) = CShort(c)
                Restan.Remove(b)
                SinOreja = 0
            Else
                I += 1
                SinOreja += 1
                If SinOreja > Restan.Count Then
                    errMsg = "The polygon crosses itself in this plane"
                    Return Nothing
                End If
            End If
            I = I Mod Restan.Count
        Loop
        ixy3(1, Nv - 2) = CShort(Restan(0)) : ixy3(2, Nv - 2) = CShort(Restan(1)) : ixy3(3, Nv - 2) = CShort(Restan(2))
        Return AcomodaTriangulos(CShort(Plan), xy, ixy3)
    End Function
    Private Shared Function EsOreja(ByVal xy(,) As Double, ByVal Restan As List(Of Integer), ByVal a As Integer, ByVal b As Integer, ByVal c As Integer, ByVal Signo As Double) As Boolean
        '   The corner a-b-c turns the polygon's way and no other remaining vertex lies in it
        If Cruz(xy, a, b, c) * Signo <= 0.0# Then Return False
        For Each p As Integer In Restan
            If p <> a And p <> b And p <> c Then
                If Cruz(xy, a, b, p) * Signo >= 0.0# And Cruz(xy, b, c, p) * Signo >= 0.0# And Cruz(xy, c, a, p) * Signo >= 0.0# Then Return False
            End If
        Next
        Return True
    End Function
    Private Shared Function Cruz(ByVal xy(,) As Double, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer) As Double
        Return (xy(1, b) - xy(1, a)) * (xy(2, c) - xy(2, a)) - (xy(2, b) - xy(2, a)) * (xy(1, c) - xy(1, a))
    End Function
End Class
