Option Strict On
<System.CLSCompliant(True)>
<System.Serializable()>
Partial Public Class Triangulo
    ' Class representing a plane triangle
    Private V1 As New PointType
    Private V2 As New PointType
    Private V3 As New PointType
    ''' <summary>
    ''' Vertices are numbered 1 to 3; any other index returns Nothing.
    ''' </summary>
    Default Public ReadOnly Property Vertice(ByVal Index As Short) As PointType
        Get
            Select Case Index
                Case 1
                    Return V1
                Case 2
                    Return V2
                Case 3
                    Return V3
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
    Public ReadOnly Property Centroide() As PointType
        Get
            Return (V1 + V2 + V3) / 3.0!
        End Get
    End Property
    Public ReadOnly Property Area(Optional ByVal CoordenadasEnGrados As Boolean = False) As Single
        Get
            If CoordenadasEnGrados Then
                Dim T As New Triangulo
                ' With coordinates in degrees, the vertices are first passed through KiloNormaliza
                ' relative to V1, and the area is taken from those results.
                T.Iguala(KiloNormalizaTriangulo(V1))
                Return ((T.V2 - T.V1) & (T.V3 - T.V1)).Magnitud() / 2.0!
            Else
                ' The area is half the magnitude of the cross product of two edges. For (0,0,0),
                ' (2,0,0) and (0,2,0) the product is (0,0,4), so the area is 2.
                Return ((V2 - V1) & (V3 - V1)).Magnitud() / 2.0!
            End If
        End Get
    End Property
    Public Shared Function LlenaConVertices(ByVal newV1 As PointType, ByVal newV2 As PointType, ByVal newV3 As PointType) As Triangulo
        Dim Elem As New Triangulo()
        Elem.V1.IgualaCon(newV1)
        Elem.V2.IgualaCon(newV2)
        Elem.V3.IgualaCon(newV3)
        Return Elem
    End Function
    Public Function DivideEn4() As Triangulo()
        ' Divide this triangle into 4 similar triangles
        Dim Pmed12 As New PointType
        Dim Pmed23 As New PointType
        Dim Pmed13 As New PointType
        ' The triangles go in elements 1 to 4; element 0 stays Nothing.
        Dim T(4) As Triangulo
        '   Generates 3 midpoints
        Pmed12 = (V1 + V2) / 2.0!
        Pmed23 = (V2 + V3) / 2.0!
        Pmed13 = (V1 + V3) / 2.0!
        '   Generates 4 new triangles
        T(1) = LlenaConVertices(V1, Pmed12, Pmed13)
        ' The second triangle is the central one, built only from midpoints.
        T(2) = LlenaConVertices(Pmed12, Pmed23, Pmed13)
        T(3) = LlenaConVertices(Pmed12, V2, Pmed23)
        T(4) = LlenaConVertices(Pmed23, V3, Pmed13)
        Return T
    End Function
    Public Function MinDistToSite(ByVal PSitio As PointType, ByRef Pcloser As PointType) As Double
        '   Return the minimum distance to a site from the triangle as well
        '   as the point inside closer to the site (in Pcloser)
        Dim Ejes As New Triangulo
        Dim Origen As New PointType
        Dim PSitioRot As New PointType
        Dim CloserNew As New PointType
        Dim newV1 As New PointType
        Dim newV2 As New PointType
        Dim newV3 As New PointType
        Dim RN As New Triangulo
        Dim MinDisK As Double
        Dim MinDisSegK1 As Double
        Dim MinDisSegK2 As Double
        Dim MinDisSegK3 As Double
        Dim CloserSegK1 As New PointType
        Dim CloserSegK2 As New PointType
        Dim CloserSegK3 As New PointType
        Dim PSitioOffset As New PointType
        '   Transform to the local system of the triangle:
        '   origin at the centroid, the third axis along its normal
        Ejes = SacaVectoresUnitarios()
        Origen = Centroide
        '   Translate and rotate the site and vertices of the triangle
        PSitioOffset = PSitio - Origen
        newV1 = V1 - Origen
        newV2 = V2 - Origen
        newV3 = V3 - Origen
        ' In the local frame the triangle lies in z = 0, so the x and y of the rotated site give
        ' its projection onto the plane.
        PSitioRot = PSitioOffset.Rota(Ejes.V1, Ejes.V2, Ejes.V3)
        newV1 = newV1.Rota(Ejes.V1, Ejes.V2, Ejes.V3)
        newV2 = newV2.Rota(Ejes.V1, Ejes.V2, Ejes.V3)
        newV3 = newV3.Rota(Ejes.V1, Ejes.V2, Ejes.V3)
        '   Check that the site projects inside K
        RN = LlenaConVertices(newV1, newV2, newV3)
        If RN.InsideTriangulo(PSitioRot) Then
            ' Minimum distance is the projection of the site
            CloserNew = New PointType(PSitioRot.x, PSitioRot.y, 0.0#)
            ' The inverse steps run in reverse order: the rotation is undone first, then the
            ' translation.
            Pcloser = CloserNew.AntiRota(Ejes.V1, Ejes.V2, Ejes.V3)
            Pcloser = Pcloser + Origen
            ' Minimum distance
            Return (Pcloser - PSitio).Magnitud()
        End If
        '   When reaches this point we know that the site projects outside K
        '   Check distance to the three segments of K defined by the their vertexes
        MinDisSegK1 = PSitio.MinDistToSegment(New Segmento(V1, V2), CloserSegK1)
        MinDisSegK2 = PSitio.MinDistToSegment(New Segmento(V2, V3), CloserSegK2)
        MinDisSegK3 = PSitio.MinDistToSegment(New Segmento(V3, V1), CloserSegK3)
        '   The minimum distance is given by one of the segments
        Pcloser.IgualaCon(CloserSegK1)
        MinDisK = MinDisSegK1
        ' Strict comparisons keep the earlier edge on ties.
        If MinDisSegK2 < MinDisK Then
            Pcloser.IgualaCon(CloserSegK2)
            MinDisK = MinDisSegK2
        End If
        If MinDisSegK3 < MinDisK Then
            Pcloser.IgualaCon(CloserSegK3)
            MinDisK = MinDisSegK3
        End If
        Return MinDisK
    End Function
    Public Function SacaVectoresUnitarios() As Triangulo
        '   Build the unit vectors of the local system of the triangle:
        '   the first along the second vertex seen from the centroid,
        '   the third along the normal and the second perpendicular to both
        Dim dif1 As New PointType
        Dim dif2 As New PointType
        Dim dif3 As New PointType
        Dim N As New PointType
        Dim P As New PointType
        Dim PM As New PointType
        Dim uipm1 As New PointType
        Dim uipm2 As New PointType
        Dim uipm3 As New PointType
        '   Centroid of the triangle
        PM.IgualaCon(Centroide)
        ' Difference vector
        dif1 = V1 - PM
        dif2 = V2 - PM
        dif3 = V3 - PM
        '  Normal vector
        N = dif1 & dif2
        ' N x dif2 lies in the plane and is perpendicular to dif2, giving the second in-plane
        ' axis.
        P = N & dif2
        '   Unit vectors
        uipm1 = dif2.Normaliza
        uipm2 = P.Normaliza
        uipm3 = N.Normaliza
        Return LlenaConVertices(uipm1, uipm2, uipm3)
    End Function
    Public Function SacaVectoresSegmento() As Triangulo
        Dim d1 As New PointType
        Dim d2 As New PointType
        Dim Centroide As New PointType
        '   Coordenada central del segmento
        Centroide = V1 + (V2 - V1) / 2.0!
        '   Nuevas coordenadas
        d1.IgualaCon(V1 - Centroide)
        d2.IgualaCon(V2 - Centroide)
        '   Vector vertical unitario
        Return LlenaConVertices(d1, d2, PointType.PuntoNulo())
    End Function
    Public Function KiloNormalizaTriangulo(ByRef P0 As PointType) As Triangulo
        Dim M As New Triangulo()
        M.V1 = V1.KiloNormaliza(P0)
        M.V2 = V2.KiloNormaliza(P0)
        M.V3 = V3.KiloNormaliza(P0)
        Return M
    End Function
    Public Sub Iguala(ByVal T As Triangulo)
        V1.IgualaCon(T.V1)
        V2.IgualaCon(T.V2)
        V3.IgualaCon(T.V3)
    End Sub
    Public Function CalculaH(ByVal x As Double, ByVal y As Double) As Double
        Dim deltax As Double
        Dim deltay As Double
        Dim dx2 As Double = V2.x - V1.x
        Dim dy2 As Double = V2.y - V1.y
        Dim dz2 As Double = V2.z - V1.z
        Dim dx3 As Double = V3.x - V1.x
        Dim dy3 As Double = V3.y - V1.y
        Dim dz3 As Double = V3.z - V1.z
        deltax = x - V1.x
        deltay = y - V1.y
        ' Cramer's rule on the XY projection gives v and w, the weights of V2 and V3, and z is
        ' interpolated linearly. Points outside the triangle are extrapolated, not rejected. For
        ' V1=(0,0,0), V2=(1,0,10), V3=(0,1,20) and (0.5,0.5), the denominator is 1, v = w = 0.5
        ' and the height is 15.
        Dim denominador As Double = dx2 * dy3 - dx3 * dy2
        '  If denominator is zero (degenerate triangle)
        '  the height cannot be computed and -1000 is returned
        If denominador <> 0.0# Then
            Dim v As Double = (deltax * dy3 - deltay * dx3) / denominador
            Dim w As Double = (-deltax * dy2 + deltay * dx2) / denominador
            Return V1.z + v * dz2 + w * dz3
        Else
            Return -1000.0#
        End If
    End Function
End Class
