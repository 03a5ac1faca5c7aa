<System.CLSCompliant(True)>
<System.Serializable()>
Public Class PointType
    '   Point or vector in three dimensions. In geographic use x is the longitude, y the latitude
    '   (both in degrees) and z the depth in km.
    Public x As Double
    Public y As Double
    Public z As Double
    ''' <summary>
    ''' Mean radius of the Earth in km, used to turn degrees into km.
    ''' </summary>
    Private Const RadioTierra As Double = 6371.0#

    Sub New()
    End Sub
    Sub New(ByVal newX As Double, ByVal newY As Double, ByVal newZ As Double)
        x = newX
        y = newY
        z = newZ
    End Sub
    Sub New(ByVal P As PointType)
        IgualaCon(P)
    End Sub
    Public Sub IgualaCon(ByVal P As PointType)
        x = P.x
        y = P.y
        z = P.z
    End Sub
    Public Shared Function PuntoNulo() As PointType
        Return New PointType(0.0#, 0.0#, 0.0#)
    End Function
    ''' <summary>
    ''' Length of the vector. It is Single because Triangulo.Area, a Single, is half of it.
    ''' </summary>
    Public Function Magnitud() As Single
        Return CSng(System.Math.Sqrt(x * x + y * y + z * z))
    End Function
    Public Function Dot(ByVal P As PointType) As Double
        Return x * P.x + y * P.y + z * P.z
    End Function
    Public Function Normaliza() As PointType
        '   Unit vector with the same direction; the null vector stays null
        Dim M As Double = System.Math.Sqrt(x * x + y * y + z * z)
        If M = 0.0# Then Return New PointType(Me)
        Return New PointType(x / M, y / M, z / M)
    End Function
    Public Function KiloNormaliza(ByVal P0 As PointType) As PointType
        '   Coordinates in km relative to P0, for a point given in degrees. The longitude
        '   difference is scaled by the cosine of the point's own latitude (sinusoidal
        '   projection about P0, which keeps areas). The depth stays as it is.
        Dim Rad As Double = System.Math.PI / 180.0#
        Return New PointType((x - P0.x) * Rad * RadioTierra * System.Math.Cos(y * Rad),
                             (y - P0.y) * Rad * RadioTierra, z)
    End Function
    Public Shared Function DistanceKm(ByVal P1 As PointType, ByVal P2 As PointType) As Double
        '   Great-circle distance in km between two points given in degrees
        Dim Rad As Double = System.Math.PI / 180.0#
        Dim sLat As Double = System.Math.Sin((P2.y - P1.y) * Rad / 2.0#)
        Dim sLon As Double = System.Math.Sin((P2.x - P1.x) * Rad / 2.0#)
        Dim h As Double = sLat * sLat + System.Math.Cos(P1.y * Rad) * System.Math.Cos(P2.y * Rad) * sLon * sLon
        Return 2.0# * RadioTierra * System.Math.Asin(System.Math.Min(1.0#, System.Math.Sqrt(h)))
    End Function
    Public Function Rota(ByVal e1 As PointType, ByVal e2 As PointType, ByVal e3 As PointType) As PointType
        '   Components in the system whose unit axes are e1, e2 and e3
        Return New PointType(Dot(e1), Dot(e2), Dot(e3))
    End Function
    Public Function AntiRota(ByVal e1 As PointType, ByVal e2 As PointType, ByVal e3 As PointType) As PointType
        '   Inverse of Rota: back from the system e1, e2, e3 to the global axes
        Return e1 * x + e2 * y + e3 * z
    End Function
    Public Function MinDistToSegment(ByVal S As Segmento, ByRef Proy As PointType) As Double
        '   Minimum distance to the segment; Proy returns its closest point
        Dim d As PointType = S.P2 - S.P1
        Dim L2 As Double = d.Dot(d)
        Dim t As Double = 0.0#
        If L2 > 0.0# Then t = System.Math.Max(0.0#, System.Math.Min(1.0#, (Me - S.P1).Dot(d) / L2))
        Proy = S.P1 + d * t
        Return (Me - Proy).Magnitud()
    End Function
    Public Shared Operator +(ByVal P1 As PointType, ByVal P2 As PointType) As PointType
        Return New PointType(P1.x + P2.x, P1.y + P2.y, P1.z + P2.z)
    End Operator
    Public Shared Operator -(ByVal P1 As PointType, ByVal P2 As PointType) As PointType
        Return New PointType(P1.x - P2.x, P1.y - P2.y, P1.z - P2.z)
    End Operator
    Public Shared Operator *(ByVal P As PointType, ByVal k As Double) As PointType
        Return New PointType(P.x * k, P.y * k, P.z * k)
    End Operator
    Public Shared Operator /(ByVal P As PointType, ByVal k As Double) As PointType
        Return New PointType(P.x / k, P.y / k, P.z / k)
    End Operator
    ''' <summary>
    ''' Cross product.
    ''' </summary>
    Public Shared Operator &(ByVal P1 As PointType, ByVal P2 As PointType) As PointType
        Return New PointType(P1.y * P2.z - P1.z * P2.y, P1.z * P2.x - P1.x * P2.z, P1.x * P2.y - P1.y * P2.x)
    End Operator
    Public Shared Operator =(ByVal P1 As PointType, ByVal P2 As PointType) As Boolean
        Return P1.x = P2.x And P1.y = P2.y And P1.z = P2.z
    End Operator
    Public Shared Operator <>(ByVal P1 As PointType, ByVal P2 As PointType) As Boolean
        Return Not (P1 = P2)
    End Operator
End Class
