' Checks polygon, triangle, segment and point geometry on small shapes whose answers can be worked
' out by hand. Pol builds a polygon from flat x, y pairs with 1-based vertex indices and z = 0.
' The tests cover area in plane units and in kilometres, removal of duplicate vertices,
' triangulation, containment, distances, rotation into a triangle's frame, and splitting a segment
' into quarters.
Imports Crisis.Geometry
Imports Xunit

Public Class Part017Tests
    Private Shared Function Pol(ParamArray xy() As Double) As Poligono
        ' Integer division ignores a trailing odd value. For example, Pol(0, 0, 4, 0) gives (0,0)
        ' and (4,0).
        Dim P As New Poligono(xy.Length \ 2)
        For k As Integer = 1 To xy.Length \ 2
            P.AddVertice(k, New PointType(xy(2 * k - 2), xy(2 * k - 1), 0))
        Next
        Return P
    End Function

    <Fact>
    Public Sub PolygonAreaIsOrderFreeAndInKm2ForDegrees()
        ' An L shape: a 4×1 base plus a 1×2 arm gives 4 + 2 = 6.
        Dim L As Poligono = Pol(0, 0, 4, 0, 4, 1, 1, 1, 1, 3, 0, 3)
        Assert.Equal(6.0, L.Area(), 9)
        ' Area must stay the same after the orientation is forced.
        L.PonSentido(TipoSentido.CounterClockWise)
        Assert.Equal(6.0, L.Area(), 9)
        ' One degree square at the equator: about 111.19 km a side
        Assert.InRange(Pol(0, 0, 1, 0, 1, 1, 0, 1).Area(True), 0.999 * 111.195 ^ 2, 1.001 * 111.195 ^ 2)
    End Sub

    <Fact>
    Public Sub QuitaDuplicadosKeepsOneVertexOfEachRun()
        ' The three (0,0) vertices collapse to one, leaving three vertices with (4,0) second.
        Dim P As Poligono = Pol(0, 0, 0, 0, 0, 0, 4, 0, 4, 3)
        P.QuitaDuplicados()
        Assert.Equal(3, P.Nver)
        Assert.Equal(4.0, P(2).x)
        Dim Uno As Poligono = Pol(1, 1)
        ' A single vertex is kept.
        Uno.QuitaDuplicados()
        Assert.Equal(1, Uno.Nver)
    End Sub

    <Fact>
    Public Sub TriangulationOfAConcavePolygonCoversItsArea()
        Dim L As Poligono = Pol(0, 0, 4, 0, 4, 1, 1, 1, 1, 3, 0, 3)
        Dim errs As New ArrayList
        Dim T() As Triangulo = L.Triangulate(errs)
        Assert.Equal(0, errs.Count)
        ' Triangles are 1-based, so UBound 4 means four triangles, six vertices minus two.
        Assert.Equal(4, UBound(T))
        Dim suma As Double = 0
        For k As Integer = 1 To 4
            suma += T(k).Area
            ' no triangle reaches into the notch
            Assert.False(T(k).InsideTriangulo(New PointType(2.5, 2, 0)) And T(k).Area > 0)
        Next
        ' The areas of the pieces must add up to the polygon's area of 6.
        Assert.Equal(6.0, suma, 5)
    End Sub

    <Fact>
    Public Sub PolygonStandingOnXYIsTriangulatedInAnotherPlane()
        ' A 2×5 rectangle lying in the x-z plane, with area 10.
        Dim V As New Poligono(4)
        V.AddVertice(1, New PointType(0, 0, 0)) : V.AddVertice(2, New PointType(2, 0, 0))
        V.AddVertice(3, New PointType(2, 0, 5)) : V.AddVertice(4, New PointType(0, 0, 5))
        Dim msg As String = ""
        ' Plane 1 fails and returns Nothing with a message; Triangulate then succeeds in another
        ' plane.
        Assert.Null(V.TriangulateInPlane(1, msg))
        Assert.NotEqual("", msg)
        Dim T() As Triangulo = V.Triangulate(New ArrayList)
        Assert.Equal(10.0, T(1).Area + T(2).Area, 5)
        ' Vertices keep y = 0, the rectangle's own plane.
        Assert.Equal(0.0, T(1).Vertice(1).y)
    End Sub

    <Fact>
    Public Sub InsideTriangleAndSlenderness()
        Dim T As Triangulo = Triangulo.LlenaConVertices(New PointType(0, 0, 0), New PointType(4, 0, 0), New PointType(0, 4, 0))
        ' The point is inside despite z = 7, so containment ignores z here.
        Assert.True(T.InsideTriangulo(New PointType(1, 1, 7)))
        ' A point on the hypotenuse counts as inside.
        Assert.True(T.InsideTriangulo(New PointType(2, 2, 0)))
        Assert.False(T.InsideTriangulo(New PointType(3, 3, 0)))
        Assert.False(T.IsSlender(15))
        Assert.True(Triangulo.LlenaConVertices(New PointType(0, 0, 0), New PointType(10, 0, 0), New PointType(5, 0.5, 0)).IsSlender(15))
    End Sub

    <Fact>
    Public Sub DistancesToTriangleSegmentAndOnTheSphere()
        Dim T As Triangulo = Triangulo.LlenaConVertices(New PointType(0, 0, 0), New PointType(4, 0, 0), New PointType(0, 4, 0))
        Dim P As New PointType
        ' above the inside: straight down
        Assert.Equal(3.0, T.MinDistToSite(New PointType(1, 1, 3), P), 5)
        Assert.Equal(1.0, P.x, 5) : Assert.Equal(0.0, P.z, 5)
        ' beyond a corner: to the corner
        Assert.Equal(5.0, T.MinDistToSite(New PointType(7, -4, 0), P), 5)
        Assert.Equal(4.0, P.x, 5)
        ' beyond an end of a segment, and across it
        Assert.Equal(2.0, New PointType(-2, 0, 0).MinDistToSegment(New Segmento(New PointType(0, 0, 0), New PointType(4, 0, 0)), P), 5)
        ' The foot of the perpendicular is (1,0), at distance 3.
        Assert.Equal(3.0, New PointType(1, 3, 0).MinDistToSegment(New Segmento(New PointType(0, 0, 0), New PointType(4, 0, 0)), P), 5)
        Assert.Equal(1.0, P.x, 5)
        ' a quarter of the equator
        Assert.Equal(System.Math.PI * 6371 / 2, PointType.DistanceKm(New PointType(0, 0, 0), New PointType(90, 0, 0)), 3)
    End Sub

    <Fact>
    Public Sub RotationIntoTheTriangleFrameAndBack()
        Dim T As Triangulo = Triangulo.LlenaConVertices(New PointType(0, 0, 0), New PointType(3, 0, 3), New PointType(0, 3, 0))
        Dim E As Triangulo = T.SacaVectoresUnitarios()
        Dim Q As New PointType(1, 2, 3)
        Dim R As PointType = Q.Rota(E(1), E(2), E(3))
        ' A rotation keeps length, and AntiRota brings the point back.
        Assert.Equal(Q.Magnitud(), R.Magnitud(), 4)
        Assert.True((R.AntiRota(E(1), E(2), E(3)) - Q).Magnitud() < 0.00001)
        ' the third axis is the normal: the vertices have the same component along it
        Assert.Equal(T(1).Dot(E(3)), T(2).Dot(E(3)), 9)
    End Sub

    <Fact>
    Public Sub LineSourceSplitsIntoFourSegmentsOfItsLengthInKm()
        Dim S As New Segmento(New PointType(0, 0, 0), New PointType(0, 2, 0))
        ' Quarters of a 2-unit segment along y are 0.5 long, so the first centroid is at 0.25.
        Dim Q() As Segmento = Segmento.DivideEn4(S)
        Assert.Equal(0.25, Q(1).Centroide.y, 9)
        Assert.Equal(S.Length(True) / 4, Q(4).Length(True), 6)
        ' Two degrees at 111.195 km each, correct to one decimal.
        Assert.Equal(2 * 111.195, S.Length(True), 1)
    End Sub
End Class
