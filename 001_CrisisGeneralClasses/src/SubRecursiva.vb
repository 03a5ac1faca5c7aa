' Turns a source region into a list of point foci around a site. For area sources each triangle is
' split into four, recursively, and for faults each segment is halved. A piece stops splitting
' once it is small or far away for its size, and its centre is kept only if it lies within DistMax
' of the site. ObtieneFocos drives the process: it resets state through Initialize, fills the
' 1-based Focos array, and finally divides every weight by the region's area.
Imports Crisis.Geometry

<CLSCompliant(True)>
Public Class SubRecursiva
    Private Sitio As New PointType
    Public Focos() As Clases.ParamJB = New Clases.ParamJB(0) {}
    Private Plano As New Triangulo
    Private DistMax As Double
    Private TamMin As Double
    Private FactMin As Double

    Private Sub DivRecNueva(ByVal T As Triangulo)
        Dim r, h, lado, FacForma As Double
        Dim T4() As Triangulo = New Triangulo(4) {}
        Dim XSR As New PointType
        Dim PlanoSR As New PointType
        PlanoSR.IgualaCon(T.Centroide)
        Dim Area As Double
        Area = T.Area()

        lado = System.Math.Sqrt(Area)
        r = (Sitio - PlanoSR).Magnitud
        FacForma = r / lado

        ' The piece stops splitting when distance over side exceeds FactMin or the side is below
        ' TamMin. For example, area 4 gives side 2, and r 10 gives 5, which stops when FactMin is
        ' 3.
        If FacForma > FactMin Or lado < TamMin Then
            If r < DistMax Then
                ' Once the cap is reached, every remaining recursive call returns here without
                ' adding anything.
                If NumFocos = Clases.RegionSismo.Max_Focos Then Exit Sub
                ' XSR shares the site's z, so h is the horizontal distance, while r stays the full
                ' 3D distance.
                XSR = New Crisis.Geometry.PointType(PlanoSR.x, PlanoSR.y, Sitio.z)
                h = (Sitio - XSR).Magnitud
                ' The piece's area is passed as its weight, which is later scaled by the region's
                ' area.
                AddFoco(New Clases.ParamJB(Plano, PlanoSR, h, r, 0, Area))
            End If
        Else
            T4 = T.DivideEn4()
            ' The loop reads the pieces from DivideEn4 at indices 1 to 4.
            For n = 1 To 4
                DivRecNueva(T4(n))
            Next n
        End If
    End Sub

    Private Sub DivLinNueva(ByRef P1 As PointType, ByVal P2 As PointType)
        Dim r, h, lado, FacForma As Double
        Dim X, Xsr As New PointType

        ' The midpoint of the segment serves both as the focus position and as the split point.
        X = P1 + (P2 - P1) / 2.0F

        r = (Sitio - X).Magnitud
        lado = (P2 - P1).Magnitud
        FacForma = r / lado

        If FacForma > FactMin Or lado < TamMin Then
            If r < DistMax Then
                If NumFocos = Clases.RegionSismo.Max_Focos Then Exit Sub
                Xsr = New Crisis.Geometry.PointType(X.x, X.y, Sitio.z)
                h = (Sitio - Xsr).Magnitud
                ' For faults the weight is the segment length, not an area.
                AddFoco(New Clases.ParamJB(Plano, X, h, r, 0, lado))
            End If
        Else
            DivLinNueva(P1, X)
            DivLinNueva(X, P2)
        End If
    End Sub

    Public Sub Initialize(ByVal SiteKn As PointType, ByVal newDistMax As Double, ByVal newTamMin As Double, ByVal newFactMin As Double)
        Sitio.IgualaCon(SiteKn)
        ' A one-element array leaves NumFocos at 0, so foci are stored from index 1.
        Focos = New Clases.ParamJB(0) {}
        Plano = New Triangulo

        DistMax = newDistMax
        TamMin = newTamMin
        FactMin = newFactMin
    End Sub

    Private Sub AddFoco(ByVal newFoco As Clases.ParamJB)

        Dim n As Integer = NumFocos
        ReDim Preserve Focos(n + 1)
        Focos(n + 1) = New Clases.ParamJB
        Focos(n + 1).IgualaCon(newFoco)
    End Sub

    Public ReadOnly Property NumFocos() As Integer
        Get
            If Focos Is Nothing Then
                Return 0
            Else
                Return UBound(Focos)
            End If
        End Get
    End Property

    Public Sub ObtieneFocos(ByVal Reg As Clases.RegionSismo, ByVal SitioActualKN As PointType, ByVal DistMax As Double, ByVal QMin As Double, ByVal TamMin As Double)
        Dim i, j, k As Integer
        Dim s, r, h As Double
        ' QMin becomes the FactMin ratio threshold.
        Initialize(SitioActualKN, DistMax, TamMin, QMin)
        Select Case Reg.TipoFuente
            Case Crisis.GeneralFunctions.Enumerations.TipoSource.Area
                For n = 1 To Reg.Vertices.Nver - 2
                    Plano.Iguala(Reg.TriKN(n).SacaVectoresUnitarios)
                    DivRecNueva(Reg.TriKN(n))
                Next n

            Case Crisis.GeneralFunctions.Enumerations.TipoSource.Fault
                For n = 1 To Reg.Vertices.Nver - 1
                    Plano.Iguala(Reg.TriKN(n).SacaVectoresSegmento)
                    DivLinNueva(Reg.TriKN(n).Vertice(1), Reg.TriKN(n).Vertice(2))
                Next n

            Case Crisis.GeneralFunctions.Enumerations.TipoSource.Point
                ' Point sources are not subdivided: each vertex within DistMax becomes one focus
                ' with weight 1.
                For n = 1 To Reg.Vertices.Nver
                    s = (Reg.TriKN(n).Vertice(1) - SitioActualKN).Magnitud
                    If s < DistMax Then
                        Dim XSR As New PointType
                        XSR = New Crisis.Geometry.PointType(Reg.TriKN(n).Vertice(1).x, Reg.TriKN(n).Vertice(1).y, SitioActualKN.z)
                        r = (SitioActualKN - XSR).Magnitud
                        AddFoco(New Clases.ParamJB(New Triangulo, Reg.TriKN(n).Vertice(1), r, s, 0, 1))
                    End If
                Next n

        End Select

        ' Y el área de la fuente
        Dim VarArea As Double = Reg.Area
        ' After this division the weights are fractions of the region's area.
        For n = 1 To Me.NumFocos
            Focos(n).SetPeso(Focos(n).Peso / VarArea)
        Next
    End Sub

End Class
