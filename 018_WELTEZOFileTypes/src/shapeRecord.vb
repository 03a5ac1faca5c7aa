' Holds one shapefile geometry record (points, parts, bounds and, for the Z types, Z and M values)
' and moves it to and from a binary stream, alongside a DBF row of field values and a DBF field
' descriptor. Geometry is filled either by the Lee* readers, which load the arrays straight from
' the stream and return the record size in 16-bit words including its 8-byte header, or by New
' followed by AddPoint and StartPart, which keep the bounds and part offsets current. Parts holds
' zero-based start offsets into one flat Points array, and NumPointsOfPart, GetPoint, Area and
' InsideShapePolygon index through it with one-based part and vertex numbers. Escribe picks a
' writer by shape type; each writer emits a big-endian header whose length comes from
' ContentLength, then little-endian body fields in the order the matching reader expects.
Imports Crisis.Geometry

''' <summary>
''' Espacio de nombres que contiene clases relacionadas con manipulación
''' en bajo nivel de ficheros.
''' </summary>
''' <summary>
''' Clase para almacenar un registro de shape
''' </summary>
''' <remarks></remarks>
<CLSCompliant(True)>
<Serializable()> _
Public Class ShapeRecord

#Region "Atributos"
    ''' <summary>
    ''' Shape type code compared against TiposShape; it selects the reader, writer and size formula,
    ''' and whether the Z/M fields below are used.
    ''' </summary>
    Private mvarType As Integer
    Private mvarBox As BoundingBox
    Private mvarNumParts As Integer
    Private mvarNumPoints As Integer
    ''' <summary>
    ''' Zero-based index into Points where each part begins, in ascending order; element 0 is 0 and
    ''' the length equals mvarNumParts. For example, Parts = {0, 4} with 7 points describes parts of
    ''' 4 and 3 points.
    ''' </summary>
    Private Parts() As Integer
    Private Points() As PointType
    ''' <summary>
    ''' Z and M ranges and the per-point M values matter only for the Z types; each point's Z itself
    ''' lives in its z field.
    ''' </summary>
    Private mvarZmin As Double
    Private mvarZmax As Double
    Private mvarMmin As Double
    Private mvarMmax As Double
    Private mvarM() As Double
#End Region

#Region "Constructores"
    ''' <summary>
    ''' Crea una copia de otro registro ya existente
    ''' </summary>
    ''' <param name="newRec"></param>
    ''' <remarks></remarks>
    Public Sub Iguala(newRec As ShapeRecord)
        Dim i As Integer
        mvarType = newRec.mvarType
        ' The box is copied through its own Iguala rather than by assigning the source's box.
        mvarBox.Iguala(newRec.mvarBox)
        mvarNumParts = newRec.mvarNumParts
        mvarNumPoints = newRec.mvarNumPoints
        ' Parts and Points are rebuilt to the source's counts, replacing this instance's previous
        ' arrays whatever their size.
        ReDim Parts(0 To mvarNumParts - 1)
        For i = 0 To mvarNumParts - 1
            Parts(i) = newRec.Parts(i)
        Next
        ReDim Points(0 To mvarNumPoints - 1)
        For i = 0 To mvarNumPoints - 1
            Points(i) = newRec.Points(i)
        Next
        ' Only Z types copy M values and the Z/M ranges; for other types those fields keep
        ' whatever this instance already held.
        If EsFamiliaZ Then
            ReDim mvarM(0 To mvarNumPoints - 1)
            mvarZmin = newRec.mvarZmin
            mvarZmax = newRec.mvarZmax
            mvarMmin = newRec.mvarMmin
            mvarMmax = newRec.mvarMmax
            For i = 0 To mvarNumPoints - 1
                mvarM(i) = newRec.mvarM(i)
            Next
        End If
    End Sub

    Public Sub New(ByVal newtype As Integer)
        ' Starts an empty record with one open part at offset 0, so StartPart and NumPointsOfPart
        ' always have a last part to inspect.
        mvarType = newtype
        mvarBox = New BoundingBox(1.0E+20, -1.0E+20, 1.0E+20, -1.0E+20)
        ' The Z and M ranges start inverted, minimum high and maximum low, so the first AddPoint
        ' replaces both; the box is seeded the same way.
        mvarZmin = 1.0E+20
        mvarZmax = -1.0E+20
        mvarMmin = 1.0E+20
        mvarMmax = -1.0E+20
        mvarNumParts = 1
        mvarNumPoints = 0
        ReDim Parts(0 To mvarNumParts - 1)
        Parts(0) = 0
        ' ReDim 0 To -1 yields an empty array that AddPoint then grows with ReDim Preserve.
        ReDim Points(0 To mvarNumPoints - 1)
    End Sub
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Recinto de delimitación del objeto
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Box As BoundingBox
        Get
            Return mvarBox
        End Get
    End Property

    ''' <summary>
    ''' Tipo de shape
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ShapeType As Integer
        Get
            ShapeType = mvarType
        End Get
    End Property

    ''' <summary>
    ''' Número de partes
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NumParts As Integer
        Get
            Return mvarNumParts
        End Get
    End Property

    ''' <summary>
    ''' Número total de puntos
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NumPoints As Integer
        Get
            Return mvarNumPoints
        End Get
    End Property

    ''' <summary>
    ''' Número de puntos en el parámetro de entrada
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property NumPointsOfPart(Parte As Integer) As Integer
        Get
            Dim first, last As Integer
            ' Parte is one-based. A part ends just before the next part's start, or at the last
            ' point for the final part. With Parts = {0, 4} and 7 points, part 1 spans 0..3 (4
            ' points) and part 2 spans 4..6 (3 points).
            first = Parts(Parte - 1)
            If Parte = mvarNumParts Then
                last = mvarNumPoints - 1
            Else
                last = Parts(Parte) - 1
            End If
            Return last - first + 1
        End Get
    End Property

    ''' <summary>
    ''' Dice si es de la familia Z
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EsFamiliaZ As Boolean
        Get
            ' The four Z types carry per-point Z and M data; this test gates M storage in
            ' AddPoint, Iguala and GetM.
            Select Case mvarType
                Case TiposShape.PointZ, TiposShape.PolyLineZ, TiposShape.PolygonZ, TiposShape.MultiPointZ
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
#End Region

#Region "Funciones públicas"
    ''' <summary>
    ''' Calcula un punto interior al poligono
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SacaPuntoDentro() As PointType
        ' Only plain Polygon is accepted here, although InsideShapePolygon also handles PolygonZ.
        If Me.ShapeType <> TiposShape.Polygon Then
            Throw New InvalidCastException("No se pueden generar puntos dentro más que de polígonos")
        End If
        Dim Cx As Double
        Dim Cy As Double
        Dim R As New PointType
        ' Guards the sampling loop below, which exits only when a point tests inside.
        If Me.Area() = 0 Then
            Throw New InvalidOperationException("El polígono no tiene superficie donde generar puntos")
        End If
        ' Rejection sampling draws a uniform point in the box with Rnd and retries until it lands
        ' inside. With Xmin 0, Xmax 10 and Cx 0.25, R.x is 2.5. The expected number of tries grows
        ' as the polygon fills less of its box.
        Do
            Cx = Rnd()
            Cy = Rnd()
            R.x = Me.Box.Xmin + (Me.Box.Xmax - Me.Box.Xmin) * Cx
            R.y = Me.Box.Ymin + (Me.Box.Ymax - Me.Box.Ymin) * Cy
            If Me.InsideShapePolygon(R) Then
                Return R
            End If
        Loop
    End Function

    ''' <summary>
    ''' Comprueba si un punto está o no en los bounds del record
    ''' </summary>
    ''' <param name="Sitio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsideRecordBounds(ByVal Sitio As PointType) As Boolean
        ' Comprobar si está fuera de la Boundingbox
        If (Me.mvarBox.Xmax - Sitio.x) * (Me.mvarBox.Xmin - Sitio.x) > 0 Then
            ' The product is positive only when the coordinate lies on the same side of both
            ' edges, i.e. outside on that axis; a point exactly on an edge gives zero and counts
            ' as inside. With Xmin 0 and Xmax 10, x = 12 gives (−2)(−12) = 24, outside, while x =
            ' 5 gives (5)(−5) = −25 and passes.
            Return False
        End If
        If (Me.mvarBox.Ymax - Sitio.y) * (Me.mvarBox.Ymin - Sitio.y) > 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Determina si un punto está dentro de un polígono
    ''' </summary>
    ''' <param name="Sitio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsideShapePolygon(ByVal Sitio As PointType) As Boolean
        ' PolygonZ is tested on x and y only; every other type is never inside.
        Select Case Me.ShapeType
            Case TiposShape.Polygon, TiposShape.PolygonZ
            Case Else
                Return False
        End Select
        Dim A As Integer
        Dim B As Integer
        Dim C As Integer
        Dim D As Integer
        Dim F As Integer
        ' Comprobar si está fuera de la Boundingbox
        If Me.InsideRecordBounds(Sitio) = False Then
            Return False
        End If
        Dim desp(), xr() As Double
        Dim jesq As Integer
        Dim SuP As Integer
        Dim Puntop As PointType
        Dim Kesim As Integer
        Dim p2 As Double
        ' Each part is treated as a ring and tested by casting a ray to the right of Sitio. The
        ' rings' results are then summed, and an odd total means inside, so a point inside both an
        ' outer ring and a ring within it counts as outside.
        For C = 1 To Me.NumParts
            jesq = 0
            D = Me.NumPointsOfPart(C)
            ' Rings of fewer than three vertices enclose nothing; jesq was already reset to 0, so
            ' the jump adds nothing to Kesim.
            If D < 3 Then
                GoTo SiguienteParte
            End If
            ReDim desp(0 To D - 1)
            ReDim xr(0 To D - 1)
            ' Coordinates are shifted so that Sitio becomes the origin: desp holds x offsets and
            ' xr holds y offsets, which turns the ray into the positive x axis.
            For F = 1 To D
                Puntop = Me.GetPoint(F, C)
                desp(F - 1) = Puntop.x - Sitio.x
                xr(F - 1) = Puntop.y - Sitio.y
            Next
            SuP = 0
            For A = 0 To D - 1
                ' B is the vertex before A, wrapping from 0 to D − 1, so the closing edge is
                ' included.
                B = (A + D - 1) Mod D
                ' An edge counts only when its ends lie on opposite sides of y = 0, with exactly
                ' one end treated as above (y > 0); this half-open rule keeps a vertex lying on
                ' the ray from being counted twice.
                If (xr(A) > 0 And xr(B) <= 0) Or (xr(B) > 0 And xr(A) <= 0) Then
                    ' p2 is the x where the edge meets y = 0. Take the square
                    ' (0,0),(2,0),(2,2),(0,2) with Sitio (1,1). The edge from relative vertex
                    ' (1,1) back to (1,−1) gives (1·(−1) − 1·1)/(−1 − 1) = 1 > 0 and is counted.
                    ' The edge from (−1,−1) back to (−1,1) gives −1 and is not. SuP = 1, so the
                    ' point is inside.
                    p2 = (desp(A) * xr(B) - desp(B) * xr(A)) / (xr(B) - xr(A))
                    If p2 > 0 Then
                        SuP = SuP + 1
                    End If
                End If
            Next
            If SuP Mod 2 = 1 Then
                jesq = 1
            Else
                jesq = 0
            End If
SiguienteParte:
            ' Kesim is not assigned before the loop, so it starts at VB's default of 0.
            Kesim = Kesim + jesq
        Next
        If Kesim Mod 2 <> 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Longitud, en palabras, del registro
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ContentLength() As Integer
        ' Size in 16-bit words of the record body, excluding the 8-byte record header; this is the
        ' value written into that header. 44 bytes cover the type, box and two counts, plus 4 per
        ' part offset and 16 per x,y pair. Z types add two 16-byte ranges and 8 bytes each of Z
        ' and M per point. A one-part polygon of 5 points gives (44 + 4 + 80) \ 2 = 64.
        Select Case Me.mvarType

            Case TiposShape.Point
                ' A Point body is 4 bytes of type plus two doubles: 20 bytes, or 10 words. PointZ
                ' adds Z and M, for 36 bytes, or 18 words.
                Return 10
            Case TiposShape.MultiPoint
                Return (40 + 16 * Me.NumPoints) \ 2
            Case TiposShape.PolygonZ, TiposShape.PolyLineZ
                Return (44 + 4 * Me.NumParts + 16 * Me.NumPoints + 2 * (16 + 8 * Me.NumPoints)) \ 2
            Case TiposShape.PolyLine, TiposShape.Polygon
                Return (44 + 4 * Me.NumParts + 16 * Me.NumPoints) \ 2
            Case TiposShape.MultiPointZ
                Return (40 + 16 * Me.NumPoints + 2 * (16 + 8 * Me.NumPoints)) \ 2
            Case TiposShape.PointZ
                Return 18
            Case Else
                Throw New Exception("No podemos determinar longitud en tipo de shape " + Me.mvarType.ToString())
        End Select
    End Function

    ''' <summary>
    ''' Devuelve el punto del parámetro
    ''' </summary>
    ''' <param name="Vertex">Número de vértice</param>
    ''' <param name="Part"></param>
    ''' <returns>Punto</returns>
    ''' <remarks></remarks>
    Public Function GetPoint(Vertex As Integer, Optional Part As Integer = 0) As PointType
        ' Vertex is one-based. With Part > 0 it counts within that part, starting at the part's
        ' offset; with Part 0 it indexes the whole Points array. With Parts = {0, 4}, GetPoint(2,
        ' 2) returns Points(5).
        Select Case Me.mvarType
            Case TiposShape.PolyLine, TiposShape.Polygon, TiposShape.PolyLineZ, TiposShape.PolygonZ
                If Part > 0 Then
                    Dim inicio, elem As Integer
                    inicio = Me.Parts(Part - 1)
                    elem = inicio + Vertex - 1
                    Return Me.Points(elem)
                Else
                    Return Me.Points(Vertex - 1)
                End If
            ' Point and multipoint types ignore Part.
            Case Else
                Return Points(Vertex - 1)
        End Select
    End Function

    ''' <summary>
    ''' Devuelve la M del punto
    ''' </summary>
    ''' <param name="Vertex"></param>
    ''' <param name="Part"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetM(Vertex As Integer, Optional Part As Integer = 0) As Double
        ' Non-Z types keep no M array, so they report 0; the indexing below mirrors GetPoint.
        If Not Me.EsFamiliaZ Then
            Return 0.0
        End If
        Select Case Me.mvarType
            Case TiposShape.PolyLineZ, TiposShape.PolygonZ
                If Part > 0 Then
                    Dim inicio, elem As Integer
                    inicio = Me.Parts(Part - 1)
                    elem = inicio + Vertex - 1
                    Return Me.mvarM(elem)
                Else
                    Return Me.mvarM(Vertex - 1)
                End If
            Case Else
                Return Me.mvarM(Vertex - 1)
        End Select
    End Function

    ''' <summary>
    ''' Añade un punto al shape
    ''' </summary>
    ''' <param name="P">Punto</param>
    ''' <remarks></remarks>
    Overloads Sub AddPoint(P As PointType, Optional M As Double = 0.0)
        Dim NumElem As Integer
        NumElem = Me.mvarNumPoints
        ' Points grows by one on each call, keeping earlier points, and the new point goes at the
        ' old count. It joins the current last part, since parts only record where they start.
        ReDim Preserve Me.Points(0 To NumElem)
        Me.Points(NumElem) = New PointType
        Me.Points(NumElem).x = P.x
        Me.Points(NumElem).y = P.y
        Me.Points(NumElem).z = P.z
        Me.mvarNumPoints = NumElem + 1
        ' Actualizar box
        Me.mvarBox.Xmin = Math.Min(Me.mvarBox.Xmin, P.x)
        Me.mvarBox.Ymin = Math.Min(Me.mvarBox.Ymin, P.y)
        Me.mvarBox.Xmax = Math.Max(Me.mvarBox.Xmax, P.x)
        Me.mvarBox.Ymax = Math.Max(Me.mvarBox.Ymax, P.y)
        ' M values and the Z/M ranges are kept only for Z types; for other types the M argument is
        ' dropped, though P.z is still stored in the point.
        If EsFamiliaZ Then
            ReDim Preserve Me.mvarM(0 To NumElem)
            mvarM(NumElem) = M
            ' Actualizar bound de las zetas
            mvarZmin = Math.Min(mvarZmin, P.z)
            mvarZmax = Math.Max(mvarZmax, P.z)
            mvarMmin = Math.Min(mvarMmin, M)
            mvarMmax = Math.Max(mvarMmax, M)
        End If
    End Sub

    ''' <summary>
    '''  Inicia una nueva line string o polígono cuando es de ese tipo
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartPart()
        ' Only the multi-part types split; for points and multipoints this call does nothing.
        Select Case Me.mvarType
            Case TiposShape.PolygonZ, TiposShape.PolyLineZ, TiposShape.Polygon, TiposShape.PolyLine
                Dim Vacio As Integer
                Vacio = Me.NumPointsOfPart(Me.mvarNumParts)
                ' An empty last part is reused rather than followed by another, so repeated calls,
                ' or a call before any point, add nothing. After 4 points in the first part, a
                ' call makes Parts = {0, 4}, and later points fill part 2.
                If Vacio = 0 Then
                    Exit Sub
                End If
                mvarNumParts = mvarNumParts + 1
                ReDim Preserve Me.Parts(0 To mvarNumParts - 1)
                Me.Parts(mvarNumParts - 1) = mvarNumPoints
        End Select
    End Sub

    ''' <summary>
    ''' Calcula el área del registro, obviamente, en shape polígono
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Area() As Double
        Dim cont1, cont2 As Integer
        Dim punto1, punto2 As PointType
        Dim Areato As Double = 0
        ' Applies the shoelace formula to each part, summing the signed terms from all parts
        ' before taking the absolute value, so a part wound opposite to another reduces the total.
        ' The square (0,0),(2,0),(2,2),(0,2) gives terms 0, 4, 4 and 0, so the area is 8 / 2 = 4.
        Select Case Me.ShapeType
            Case TiposShape.Polygon, TiposShape.PolygonZ
                For cont2 = 1 To Me.NumParts
                    For cont1 = 1 To Me.NumPointsOfPart(cont2)
                        punto1 = Me.GetPoint(cont1, cont2)
                        ' cont1 Mod n + 1 wraps the last vertex back to the first, closing the
                        ' ring. When the data already repeats the first vertex at the end, that
                        ' closing edge has zero length and adds 0.
                        punto2 = Me.GetPoint(cont1 Mod Me.NumPointsOfPart(cont2) + 1, cont2)
                        Areato += punto1.x * punto2.y - punto2.x * punto1.y
                    Next
                Next
                Areato = Math.Abs(Areato) / 2
            ' MultiPoint reports 1.0 rather than a surface; other non-polygon types report 0.
            Case TiposShape.MultiPoint
                Areato = 1.0
            Case Else
                Areato = 0.0
        End Select
        Return Areato
    End Function
#End Region

#Region "Funciones privadas"
    ''' <summary>
    ''' The 8-byte header that precedes each record body; it is stored big-endian, unlike the body
    ''' fields.
    ''' </summary>
    Private Class SHPRecordHeader
        Public RecordNumber As Integer                  '    Registro de 1
        Public ContentLength As Integer                 '    Longitud del registro en palabras

        Public Sub Lee(fs As System.IO.FileStream)
            Dim r As New System.IO.BinaryReader(fs)

            ' NetworkToHostOrder converts the big-endian integers in the file into host order.
            RecordNumber = System.Net.IPAddress.NetworkToHostOrder(r.ReadInt32())
            ContentLength = System.Net.IPAddress.NetworkToHostOrder(r.ReadInt32())
        End Sub

        Public Sub Escribe(fs As System.IO.FileStream)
            Dim A As New System.IO.BinaryWriter(fs)
            ' Swapping byte order is its own inverse, so the same call turns host order back into
            ' big-endian for writing.
            A.Write(System.Net.IPAddress.NetworkToHostOrder(Me.RecordNumber))
            A.Write(System.Net.IPAddress.NetworkToHostOrder(Me.ContentLength))
        End Sub
    End Class

    ''' <summary>
    ''' Carga los datos de un registro polígono o líneas.
    ''' </summary>
    ''' <param name="fs">Stream from which we will read the data</param>
    Friend Function LeePolygonPolyLine(fs As System.IO.FileStream) As Integer
        Dim rn As Integer
        Dim SHPHead As New SHPRecordHeader
        Dim P As New PointType
        Dim Bytes As Integer
        Dim A As System.IO.BinaryReader
        A = New System.IO.BinaryReader(fs)

        ' The header is consumed but not kept; the type and box that follow overwrite whatever the
        ' constructor set.
        SHPHead.Lee(fs)
        mvarType = A.ReadInt32()
        ' The box is taken from the stream as stored, not recomputed from the points.
        mvarBox.Lee(fs)
        mvarNumParts = A.ReadInt32()
        mvarNumPoints = A.ReadInt32()
        ' The counts are checked against the bytes left in the stream before any array is sized.
        ' Long arithmetic keeps large counts from overflowing; 4 bytes per part offset and 16 per
        ' point must fit.
        If mvarNumParts < 0 OrElse mvarNumPoints < 0 OrElse
            4L * mvarNumParts + 16L * mvarNumPoints > fs.Length - fs.Position Then
            Throw New System.IO.InvalidDataException("El registro indica más partes o puntos de los que contiene el fichero")
        End If
        ReDim Parts(0 To (NumParts - 1))

        For rn = 1 To NumParts
            Parts(rn - 1) = A.ReadInt32()
        Next

        ReDim Points(0 To (NumPoints - 1))

        For rn = 1 To NumPoints
            Points(rn - 1) = New PointType
            Points(rn - 1).x = A.ReadDouble()
            Points(rn - 1).y = A.ReadDouble()
        Next

        ' The returned size in words includes the 8-byte header, so 8 + 44 = 52. One part and 5
        ' points give (52 + 4 + 80) \ 2 = 68.
        Bytes = 52 + 4 * Me.NumParts + 16 * Me.NumPoints
        Return Bytes \ 2
    End Function

    ''' <summary>
    ''' Carga los datos de un registro multipunto.
    ''' </summary>
    ''' <param name="fs">Stream from which we will read the data</param>
    Friend Function LeeMultiPoint(fs As System.IO.FileStream) As Integer
        Dim rn As Integer
        Dim SHPHead As New SHPRecordHeader
        Dim A As System.IO.BinaryReader

        A = New System.IO.BinaryReader(fs)

        SHPHead.Lee(fs)
        ' Un multipoint sólo tiene una componente por su secuencia de puntos
        Me.mvarNumParts = 1
        ' A single part at offset 0 lets NumPointsOfPart and the part-aware methods treat a
        ' multipoint as one sequence.
        ReDim Parts(0)
        Parts(0) = 0
        mvarType = A.ReadInt32()
        mvarBox.Lee(fs)
        mvarNumPoints = A.ReadInt32()
        ' Same bounds check as for polygons, with 16 bytes per point.
        If mvarNumPoints < 0 OrElse 16L * mvarNumPoints > fs.Length - fs.Position Then
            Throw New System.IO.InvalidDataException("El registro indica más puntos de los que contiene el fichero")
        End If

        ReDim Points(0 To (NumPoints - 1))

        For rn = 1 To NumPoints
            Points(rn - 1) = New PointType
            Points(rn - 1).x = A.ReadDouble()
            Points(rn - 1).y = A.ReadDouble()
        Next

        Dim bytes As Integer


        ' 8 header bytes plus 40 for type, box and count, then 16 per point; 3 points give (48 +
        ' 48) \ 2 = 48 words.
        bytes = (48 + 16 * NumPoints)

        Return bytes \ 2
    End Function

    ''' <summary>
    ''' Carga los datos de un registro punto.
    ''' </summary>
    ''' <param name="fs">Stream from which we will read the data</param>
    Friend Function LeePoint(fs As System.IO.FileStream) As Integer
        Dim SHPHead As New SHPRecordHeader
        Dim A As System.IO.BinaryReader

        A = New System.IO.BinaryReader(fs)

        SHPHead.Lee(fs)
        ' Un punto sólo tiene una componente y un punto
        Me.mvarNumParts = 1
        Me.mvarNumPoints = 1
        ReDim Parts(0)
        Parts(0) = 0
        ReDim Points(0)

        mvarType = A.ReadInt32()

        Points(0) = New PointType
        Points(0).x = A.ReadDouble()
        Points(0).y = A.ReadDouble()

        ' A point record stores no box, so a zero-size box around the point is built here.
        mvarBox = New BoundingBox(Points(0).x, Points(0).x, Points(0).y, Points(0).y)

        ' 8 header bytes plus 4 of type and 16 of coordinates make 28 bytes, or 14 words.
        Return 14
    End Function

    ''' <summary>
    ''' Carga las coordenadas Z y M
    ''' </summary>
    ''' <remarks></remarks>
    Friend Function LeeZ(fs As System.IO.FileStream) As Integer
        ' Reads the Z and M sections that follow the x,y data, so it must run right after a reader
        ' that sized Points to mvarNumPoints; it fills each point's z field in place.
        Dim A As System.IO.BinaryReader
        Dim Bytes As Integer

        A = New System.IO.BinaryReader(fs)

        ' Zetas
        mvarZmin = A.ReadDouble()
        mvarZmax = A.ReadDouble()
        For i = 0 To mvarNumPoints - 1
            Points(i).z = A.ReadDouble()
        Next
        ' Ames
        ReDim mvarM(0 To mvarNumPoints - 1)
        mvarMmin = A.ReadDouble()
        mvarMmax = A.ReadDouble()
        For i = 0 To mvarNumPoints - 1
            mvarM(i) = A.ReadDouble()
        Next
        ' Returns words, not bytes: two sections, each a 16-byte range plus 8 bytes per point.
        ' Three points give 2 × 40 = 80 bytes, or 40 words. No header is included, since the
        ' preceding reader already counted it.
        Bytes = 2 * (16 + 8 * mvarNumPoints)
        Return Bytes \ 2
    End Function

    ''' <summary>
    ''' Carga los datos de un registro punto con coordenadas Z y M
    ''' </summary>
    ''' <param name="fs">Stream from which we will read the data</param>
    Friend Function LeePointZ(fs As System.IO.FileStream) As Integer
        ' LeePoint consumes the header, type and x,y, leaving Z and then M next in the stream.
        Dim contador As Integer = Me.LeePoint(fs)
        Dim A As System.IO.BinaryReader

        A = New System.IO.BinaryReader(fs)

        ' Zetas
        Points(0).z = A.ReadDouble()
        ' Ames
        ReDim mvarM(0 To 0)
        mvarM(0) = A.ReadDouble()
        ' Z and M add 16 bytes, or 8 words, to LeePoint's 14, giving 22.
        Return contador + 8
    End Function

    ''' <summary>
    ''' Lee coordenadas Z y M
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function LeeMultiPointZ(fs As System.IO.FileStream) As Integer
        Dim contador As Integer = LeeMultiPoint(fs)
        ' LeeZ runs second so that its loops use the point count just read; the two word counts
        ' add up to the whole record.
        contador += LeeZ(fs)
        Return contador
    End Function

    ''' <summary>
    ''' Lee coordenadas Z y M
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function LeePolygonPolylineZ(fs As System.IO.FileStream) As Integer
        Dim contador As Integer = LeePolygonPolyLine(fs)
        ' The same pairing as for multipoints: x,y data first, then the Z and M sections for the
        ' same point count.
        contador += LeeZ(fs)
        Return contador
    End Function

    ''' <summary>
    ''' Dispara la escritura del shape
    ''' </summary>
    ''' <param name="fs">File Stream</param>
    ''' <param name="recNumb">Número de registro</param>
    ''' <remarks></remarks>
    Friend Sub Escribe(fs As System.IO.FileStream, recNumb As Integer)
        ' Types not listed write nothing, and the stream position is left unchanged.
        Select Case mvarType
            Case TiposShape.Point
                EscribePunto(fs, recNumb)
            Case TiposShape.MultiPoint
                EscribeMultipoint(fs, recNumb)
            Case TiposShape.PolyLine, TiposShape.Polygon
                EscribePolygonPolyLine(fs, recNumb)
            Case TiposShape.PointZ
                EscribePuntoZ(fs, recNumb)
            Case TiposShape.MultiPointZ
                EscribeMultipointZ(fs, recNumb)
            Case TiposShape.PolyLineZ, TiposShape.PolygonZ
                EscribePolygonPolyLineZ(fs, recNumb)
        End Select
    End Sub

    ''' <summary>
    ''' Escribe este record de polígono o línea
    ''' </summary>
    ''' <param name="fs">Stream en que se escribe</param>
    ''' <param name="recnumb">Número de récord</param>
    ''' <remarks></remarks>
    Private Sub EscribePolygonPolyLine(fs As System.IO.FileStream, recnumb As Integer)
        Dim Shphead As New SHPRecordHeader
        Dim KPgo As Integer
        Dim A As System.IO.BinaryWriter

        Shphead.RecordNumber = recnumb
        ' The header carries the body length from ContentLength, without the header itself, and
        ' recnumb unchanged.
        Shphead.ContentLength = Me.ContentLength()
        Shphead.Escribe(fs)
        A = New System.IO.BinaryWriter(fs)
        ' Field order mirrors LeePolygonPolyLine: type, box, counts, part offsets, then x,y pairs.
        A.Write(mvarType)
        mvarBox.Escribe(fs)
        A.Write(mvarNumParts)
        A.Write(mvarNumPoints)
        For KPgo = 1 To mvarNumParts
            A.Write(Me.Parts(KPgo - 1))
        Next
        For KPgo = 1 To mvarNumPoints
            A.Write(Me.Points(KPgo - 1).x)
            A.Write(Me.Points(KPgo - 1).y)
        Next
    End Sub


    ''' <summary>
    ''' Escribe este record de polígono o línea
    ''' </summary>
    ''' <param name="fs">Stream en que se escribe</param>
    ''' <param name="recnumb">Número de récord</param>
    ''' <remarks></remarks>
    Private Sub EscribePolygonPolyLineZ(fs As System.IO.FileStream, recnumb As Integer)
        Dim Shphead As New SHPRecordHeader
        Dim KPgo As Integer
        Dim A As System.IO.BinaryWriter

        Shphead.RecordNumber = recnumb
        Shphead.ContentLength = Me.ContentLength()
        Shphead.Escribe(fs)
        A = New System.IO.BinaryWriter(fs)
        A.Write(mvarType)
        mvarBox.Escribe(fs)
        A.Write(mvarNumParts)
        A.Write(mvarNumPoints)
        For KPgo = 1 To mvarNumParts
            A.Write(Me.Parts(KPgo - 1))
        Next
        For KPgo = 1 To mvarNumPoints
            A.Write(Me.Points(KPgo - 1).x)
            A.Write(Me.Points(KPgo - 1).y)
        Next
        ' The Z and M sections follow in the order LeeZ reads them: the range first, then one
        ' value per point.
        A.Write(Me.mvarZmin)
        A.Write(Me.mvarZmax)
        For KPgo = 1 To mvarNumPoints
            A.Write(Me.Points(KPgo - 1).z)
        Next
        A.Write(Me.mvarMmin)
        A.Write(Me.mvarMmax)
        For KPgo = 1 To mvarNumPoints
            ' mvarM must hold one value per point, as AddPoint, LeeZ and Iguala maintain it for Z
            ' types.
            A.Write(Me.mvarM(KPgo - 1))
        Next
    End Sub

    ''' <summary>
    ''' Escribe el registro del multipunto
    ''' </summary>
    ''' <param name="fs">FileStream</param>
    ''' <param name="recNumb">Número del registro</param>
    ''' <remarks></remarks>
    Private Sub EscribeMultipoint(fs As System.IO.FileStream, recNumb As Integer)
        Dim Shphead As New SHPRecordHeader
        Dim KPgo As Integer
        Dim A As System.IO.BinaryWriter

        Shphead.RecordNumber = recNumb
        Shphead.ContentLength = Me.ContentLength()
        Shphead.Escribe(fs)
        A = New System.IO.BinaryWriter(fs)
        ' There is no part count or offset list here: a multipoint is written as type, box, count
        ' and x,y pairs, matching LeeMultiPoint.
        A.Write(mvarType)
        mvarBox.Escribe(fs)
        A.Write(mvarNumPoints)
        For KPgo = 1 To mvarNumPoints
            A.Write(Me.Points(KPgo - 1).x)
            A.Write(Me.Points(KPgo - 1).y)
        Next
    End Sub

    ''' <summary>
    ''' Escribe el registro del multipunto
    ''' </summary>
    ''' <param name="fs">FileStream</param>
    ''' <param name="recNumb">Número del registro</param>
    ''' <remarks></remarks>
    Private Sub EscribeMultipointZ(fs As System.IO.FileStream, recNumb As Integer)
        Dim Shphead As New SHPRecordHeader
        Dim KPgo As Integer
        Dim A As System.IO.BinaryWriter

        Shphead.RecordNumber = recNumb
        Shphead.ContentLength = Me.ContentLength()
        Shphead.Escribe(fs)
        A = New System.IO.BinaryWriter(fs)
        A.Write(mvarType)
        mvarBox.Escribe(fs)
        A.Write(mvarNumPoints)
        For KPgo = 1 To mvarNumPoints
            A.Write(Me.Points(KPgo - 1).x)
            A.Write(Me.Points(KPgo - 1).y)
        Next
        ' Z then M, each as a range followed by per-point values, matching LeeZ.
        A.Write(Me.mvarZmin)
        A.Write(Me.mvarZmax)
        For KPgo = 1 To mvarNumPoints
            A.Write(Me.Points(KPgo - 1).z)
        Next
        A.Write(Me.mvarMmin)
        A.Write(Me.mvarMmax)
        For KPgo = 1 To mvarNumPoints
            A.Write(Me.mvarM(KPgo - 1))
        Next
    End Sub

    ''' <summary>
    ''' Escribe un único punto
    ''' </summary>
    ''' <param name="fs">FileStream</param>
    ''' <param name="recNumb">Número del registro</param>
    ''' <remarks></remarks>
    Private Sub EscribePunto(fs As System.IO.FileStream, recNumb As Integer)
        Dim shphead As New SHPRecordHeader
        Dim A As System.IO.BinaryWriter

        shphead.RecordNumber = recNumb
        shphead.ContentLength = Me.ContentLength()
        shphead.Escribe(fs)
        A = New System.IO.BinaryWriter(fs)

        ' A point record has no box, just the type and x,y, which matches LeePoint's 10-word body.
        A.Write(mvarType)
        A.Write(Points(0).x)
        A.Write(Points(0).y)
    End Sub


    ''' <summary>
    ''' Escribe un único punto
    ''' </summary>
    ''' <param name="fs">FileStream</param>
    ''' <param name="recNumb">Número del registro</param>
    ''' <remarks></remarks>
    Private Sub EscribePuntoZ(fs As System.IO.FileStream, recNumb As Integer)
        Dim shphead As New SHPRecordHeader
        Dim A As System.IO.BinaryWriter

        shphead.RecordNumber = recNumb
        shphead.ContentLength = Me.ContentLength()
        shphead.Escribe(fs)
        A = New System.IO.BinaryWriter(fs)

        A.Write(mvarType)
        A.Write(Points(0).x)
        A.Write(Points(0).y)
        ' Z then M, the order LeePointZ reads them; mvarM(0) must exist.
        A.Write(Points(0).z)
        A.Write(mvarM(0))
    End Sub
#End Region

#Region "BNA"
    Public Sub EscribePoligonoBNA(ByVal ifile As Integer)

    End Sub

    ''' <summary>
    ''' Escribe en fichero de BNA una polilínea del shape
    ''' </summary>
    ''' <param name="karch"></param>
    ''' <remarks></remarks>
    Public Sub EscribePolilineaBNA(ByVal karch As Integer)
        Dim i As Integer
        Dim k, jinic, jfin, numpuntos As Integer
        Dim vlr As String
        Dim B As String
        B = ControlChars.Quote
        For i = 1 To Me.NumParts
            ' Part bounds are derived as in NumPointsOfPart: from the part's offset up to the next
            ' part's offset minus one, or to the last point for the final part.
            jinic = Me.Parts(i - 1)
            If i = Me.NumParts Then
                jfin = Me.NumPoints - 1
            Else
                jfin = Me.Parts(i) - 1
            End If
            numpuntos = jfin - jinic + 1
            vlr = B &
                "Línea " & i & B & "," &
                B & "Linea " & B & "," & -numpuntos
        Next i
    End Sub
#End Region

End Class


''' <summary>
''' Clase para almacenar un registro de base de datos dBase
''' </summary>
''' <remarks></remarks>
<Serializable()> _
<CLSCompliant(True)>
Public Class DBFRecord
    ''' <summary>
    ''' First byte of a DBF row. A space (0x20) marks an active row and an asterisk (0x2A) a deleted
    ''' one, as the Boolean constructor sets.
    ''' </summary>
    Public DeletionFlag As Byte
    ''' <summary>
    ''' Sized 0 To NumCampos, so field values use indexes 1..NumCampos and slot 0 is an extra slot
    ''' that Iguala does not copy.
    ''' </summary>
    Friend mvarValor() As Object

    ''' <summary>
    ''' Constructor for a Record
    ''' </summary>
    ''' <param name="DFlag">Byte value for Deletion Flag</param>
    ''' <param name="NumCampos">Number of fields</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal DFlag As Byte, ByVal NumCampos As Integer)
        DeletionFlag = DFlag
        ' Creates NumCampos + 1 slots; with NumCampos 0 only slot 0 exists, and NumCampos reads
        ' back 0.
        ReDim Me.mvarValor(0 To NumCampos)
    End Sub

    Public Sub New(ByVal Valid As Boolean, ByVal NumCampos As Integer)
        If Valid Then
            Me.DeletionFlag = System.Convert.ToByte("20", 16)
        Else
            Me.DeletionFlag = System.Convert.ToByte("2A", 16)
        End If
        ReDim mvarValor(0 To NumCampos)
    End Sub

    Public Sub Iguala(newRec As DBFRecord)
        Dim NumCampos, i As Integer
        ' Copies fields 1..NumCampos from the source; slot 0 of this record is left Nothing.
        NumCampos = newRec.NumCampos
        Me.DeletionFlag = newRec.DeletionFlag
        ReDim Me.mvarValor(0 To NumCampos)
        For i = 1 To NumCampos
            Me.mvarValor(i) = newRec.mvarValor(i)
        Next
    End Sub

    ''' <summary>
    ''' Number of fields this record has
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property NumCampos() As Integer
        Get
            If mvarValor Is Nothing Then
                Return 0
            Else
                ' UBound gives the highest index, which equals the field count because slot 0 is
                ' extra.
                Return UBound(mvarValor)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Index value propety
    ''' </summary>
    ''' <param name="index">Field index</param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public Property Valor(ByVal index As Integer) As Object
        Get
            ' Both bounds are inclusive, so index 0 is accepted alongside 1..NumCampos; anything
            ' else throws IndexOutOfRangeException.
            If index >= 0 And index <= NumCampos Then
                Return Me.mvarValor(index)
            Else
                Throw New IndexOutOfRangeException("An attempt has been made to retrieve the value of an inexistent DB field")
            End If
        End Get
        Set(ByVal value As Object)
            If index >= 0 And index <= NumCampos Then
                Me.mvarValor(index) = value
            Else
                Throw New IndexOutOfRangeException("An attempt has been made to set the value of an inexistent DB field")
            End If
        End Set
    End Property
End Class

''' <summary>
''' Clase para los field descriptors
''' </summary>
''' <remarks></remarks>
<Serializable()> _
<CLSCompliant(True)>
Public Class DBFFieldDescriptor

    ''' <summary>
    ''' The fields follow the 32-byte DBF field descriptor in file order: 11 name bytes, type,
    ''' 4-byte address, length, decimals, then 2, 1, 2 and 1 bytes, 7 reserved bytes and the index
    ''' flag.
    ''' </summary>
    Private FieldName() As Char
    Public FieldType As Char
    Private FieldDataAddress As Integer
    Public FieldLength As Byte
    Public DecimalCount As Byte
    Private Reserved_1 As Int16
    Private WorkAreaID As Byte
    Private Reserved_2 As Int16
    Private FlagSet As Byte
    Private Reserved_3() As Byte
    Private IndexFieldFlag As Byte


    Friend Sub Lee(fs As System.IO.FileStream)
        Dim A As System.IO.BinaryReader

        ' The name and type characters are decoded as UTF-7.
        A = New System.IO.BinaryReader(fs, System.Text.Encoding.UTF7)
        Reserved_3 = New Byte(0 To 6) {}
        FieldName = New Char(0 To 10) {}
        ' Lee
        FieldName = A.ReadChars(11)
        FieldType = A.ReadChar()
        FieldDataAddress = A.ReadInt32()
        FieldLength = A.ReadByte()
        DecimalCount = A.ReadByte()
        Reserved_1 = A.ReadInt16()
        WorkAreaID = A.ReadByte()
        Reserved_2 = A.ReadInt16()
        FlagSet = A.ReadByte()
        Reserved_3 = A.ReadBytes(7)
        IndexFieldFlag = A.ReadByte()
    End Sub

    Friend Sub Escribe(fs As System.IO.FileStream)
        Dim A As System.IO.BinaryWriter

        A = New System.IO.BinaryWriter(fs)

        ' Written in the same order Lee reads, using the BinaryWriter's default UTF-8 encoding for
        ' the name and type characters.
        A.Write(FieldName)
        A.Write(Me.FieldType)
        A.Write(Me.FieldDataAddress)
        A.Write(Me.FieldLength)
        A.Write(Me.DecimalCount)
        A.Write(Me.Reserved_1)
        A.Write(Me.WorkAreaID)
        A.Write(Me.Reserved_2)
        A.Write(Me.FlagSet)
        A.Write(Me.Reserved_3)
        A.Write(Me.IndexFieldFlag)


    End Sub

    ''' <summary>
    ''' Creates a new Field Descriptor
    ''' </summary>
    ''' <param name="newFieldName"></param>
    ''' <param name="newFieldType"></param>
    ''' <param name="newFieldLength"></param>
    ''' <param name="newDecimalCount"></param>
    Public Sub New(ByVal newFieldName As String, ByVal newFieldType As Char, ByVal newFieldLength As Byte, ByVal newDecimalCount As Byte)
        Dim i As Integer
        Dim Blanks() As Char = New Char(0 To 10) {}
        Do
            Blanks(i) = ControlChars.NullChar
            i = i + 1
        Loop Until i > 10
        FieldName = New Char(0 To 10) {}
        ' The name is copied, then resized to 11 characters: longer names are cut, and shorter
        ' ones are padded with null characters, Char's default value. 'POBLACION_TOTAL' keeps
        ' 'POBLACION_T'.
        Me.FieldName = newFieldName.ToCharArray()
        ReDim Preserve Me.FieldName(0 To 10)
        Select Case newFieldType
            Case "C"c
                Me.FieldType = newFieldType
                Me.FieldLength = CByte(Math.Min(253, CInt(newFieldLength)))
            Case "N"c
                FieldType = newFieldType
                FieldLength = CByte(Math.Min(17, CInt(newFieldLength)))
            Case "L"c
                FieldType = newFieldType
                FieldLength = 1
            Case "D"c
                FieldType = newFieldType
                FieldLength = 8
            Case "F"c
                FieldType = newFieldType
                FieldLength = 20
            Case "I"c
                FieldType = newFieldType
                FieldLength = 4
            Case "O"c
                FieldType = newFieldType
                FieldLength = 8
            Case Else
                Me.FieldType = "C"c
                Me.FieldLength = newFieldLength
        End Select
        ' Address, reserved bytes and flags start at zero.
        Me.FieldDataAddress = 0
        Me.DecimalCount = newDecimalCount
        Me.Reserved_1 = 0
        Me.WorkAreaID = 0
        Me.Reserved_2 = 0
        Me.FlagSet = 0
        Reserved_3 = New Byte(0 To 6) {}
        For i = 0 To 6
            Reserved_3(i) = 0
        Next
        Me.IndexFieldFlag = 0
    End Sub

    Public ReadOnly Property Nombre() As String
        Get
            Dim retorno As String
            Dim i As Integer
            Dim t As Integer
            retorno = ""
            ' Only the first 10 characters are scanned, null characters are skipped, and Trim then
            ' strips leading and trailing spaces. A name 'ABC' padded with nulls returns 'ABC'.
            For i = 0 To 9
                ' t is zero only for the null character, whose ASCII encoding is a single 0 byte.
                t = System.Text.Encoding.ASCII.GetBytes(Me.FieldName(i))(0)
                If (t <> 0) Then
                    retorno += Me.FieldName(i)
                End If
            Next
            retorno = Trim(retorno)

            Return retorno
        End Get
    End Property
End Class
