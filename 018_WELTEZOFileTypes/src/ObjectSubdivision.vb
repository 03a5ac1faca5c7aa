Imports Crisis.Geometry

''' <summary>
''' Parte un registro de shape en puntos con peso, para repartir sobre ellos un valor del
''' registro: los pesos de un registro suman 1.
''' </summary>
''' <remarks>
''' Puntos: cada vértice con el mismo peso. Polilíneas: el punto medio de cada tramo de largo no
''' mayor que el tamaño, con peso según su largo. Polígonos: los centros de las celdas del tamaño
''' dado que caen dentro, con el mismo peso; si ninguno cae dentro se achica el tamaño.
''' </remarks>
<CLSCompliant(True)>
Public Class ObjectSubdivision

    ''' <summary>Un punto de la subdivisión y la parte del registro que le toca.</summary>
    <Serializable()>
    Public Class PuntoConPeso
        Public Posicion As PointType
        Public Peso As Double

        Public Sub New(ByVal newPosicion As PointType, ByVal newPeso As Double)
            Posicion = newPosicion
            Peso = newPeso
        End Sub
    End Class

    Private mvarTamaño As Double
    Private mvarPuntos As New List(Of PuntoConPeso)

    Public Sub Initialize(ByVal tamaño As Double)
        mvarTamaño = tamaño
        mvarPuntos.Clear()
    End Sub

    Public ReadOnly Property NumPoints() As Integer
        Get
            Return mvarPuntos.Count
        End Get
    End Property

    ''' <summary>Punto i, de 1 a NumPoints.</summary>
    Public ReadOnly Property Point(ByVal i As Integer) As PuntoConPeso
        Get
            Return mvarPuntos(i - 1)
        End Get
    End Property

    ''' <summary>
    ''' Reemplaza los puntos por los del registro. log es el número de archivo de bitácora del
    ''' llamador; los números de FileOpen valen solo en el ensamblado que abrió el archivo, así
    ''' que aquí no se escribe en él.
    ''' </summary>
    Public Sub Subdivide(ByVal registro As ShapeRecord, ByVal log As Integer)
        mvarPuntos.Clear()
        If registro IsNot Nothing AndAlso registro.NumPoints > 0 Then
            Select Case CType(registro.ShapeType, TiposShape)
                Case TiposShape.Polygon, TiposShape.PolygonZ, TiposShape.PolygonM
                    SubdividePoligono(registro)
                Case TiposShape.PolyLine, TiposShape.PolyLineZ, TiposShape.PolyLineM
                    SubdividePolilinea(registro)
                Case Else
                    For i As Integer = 1 To registro.NumPoints
                        mvarPuntos.Add(New PuntoConPeso(New PointType(registro.GetPoint(i)), 1 / registro.NumPoints))
                    Next
            End Select
        End If
    End Sub

    Private Sub SubdividePolilinea(ByVal registro As ShapeRecord)
        Dim largoTotal As Double = 0
        For parte As Integer = 1 To registro.NumParts
            For v As Integer = 1 To registro.NumPointsOfPart(parte) - 1
                Dim p0 As PointType = registro.GetPoint(v, parte)
                Dim p1 As PointType = registro.GetPoint(v + 1, parte)
                Dim largo As Double = Math.Sqrt((p1.x - p0.x) ^ 2 + (p1.y - p0.y) ^ 2)
                ' Example: a 10-long stretch with size 3 gives 4 pieces of 2.5.
                Dim n As Integer = Math.Max(1, CInt(Math.Ceiling(largo / mvarTamaño)))
                For k As Integer = 1 To n
                    Dim f As Double = (k - 0.5) / n
                    mvarPuntos.Add(New PuntoConPeso(New PointType(p0.x + f * (p1.x - p0.x), p0.y + f * (p1.y - p0.y), p0.z + f * (p1.z - p0.z)), largo / n))
                Next
                largoTotal += largo
            Next
        Next
        If largoTotal > 0 Then
            For Each p As PuntoConPeso In mvarPuntos
                p.Peso /= largoTotal
            Next
        Else
            For Each p As PuntoConPeso In mvarPuntos
                p.Peso = 1 / mvarPuntos.Count
            Next
        End If
    End Sub

    Private Sub SubdividePoligono(ByVal registro As ShapeRecord)
        Dim caja As BoundingBox = registro.Box
        Dim paso As Double = mvarTamaño
        Dim mayor As Double = Math.Max(caja.Xmax - caja.Xmin, caja.Ymax - caja.Ymin)
        If paso <= 0 Or paso > mayor Then paso = mayor
        ' The step is halved until some cell centre falls inside, at most 20 times.
        For intento As Integer = 1 To 20
            If paso <= 0 Then Exit For
            Dim nx As Integer = Math.Max(1, CInt(Math.Ceiling((caja.Xmax - caja.Xmin) / paso)))
            Dim ny As Integer = Math.Max(1, CInt(Math.Ceiling((caja.Ymax - caja.Ymin) / paso)))
            For i As Integer = 1 To nx
                For j As Integer = 1 To ny
                    Dim p As New PointType(caja.Xmin + (i - 0.5) * paso, caja.Ymin + (j - 0.5) * paso, 0)
                    If registro.InsideShapePolygon(p) Then mvarPuntos.Add(New PuntoConPeso(p, 0))
                Next
            Next
            If mvarPuntos.Count > 0 Then Exit For
            paso /= 2
        Next
        If mvarPuntos.Count = 0 Then mvarPuntos.Add(New PuntoConPeso(New PointType(registro.GetPoint(1)), 0))
        For Each p As PuntoConPeso In mvarPuntos
            p.Peso = 1 / mvarPuntos.Count
        Next
    End Sub
End Class
