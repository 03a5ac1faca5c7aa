''' <summary>
''' Holds an axis-aligned rectangle as four public limits, with exact comparison, growing, clipping,
''' overlap and containment tests, and fitting to a drawing area. Null() returns an inverted box, so
''' a run of JoinWith calls expands it to the data. Lee and Escribe move the same 32-byte record of
''' four Doubles (Xmin, Ymin, Xmax, Ymax) at the stream's current position.
''' </summary>
<System.CLSCompliant(True)>
<System.Serializable()>
Public Class BoundingBox
    Public Xmin As Double
    Public Ymin As Double
    Public Xmax As Double
    Public Ymax As Double
    ''' <summary>
    ''' Compares the limits exactly, with no tolerance, so boxes that differ only by round-off are
    ''' unequal; a Nothing operand throws on the first field access.
    ''' </summary>
    Public Shared Operator =(ByVal g1 As BoundingBox, ByVal g2 As BoundingBox) As Boolean
        If g1.Xmin <> g2.Xmin Then
            Return False
        ElseIf g1.Xmax <> g2.Xmax Then
            Return False
        ElseIf g1.Ymin <> g2.Ymin Then
            Return False
        ElseIf g1.Ymax <> g2.Ymax Then
            Return False
        End If
        Return True
    End Operator
    Public Shared Operator <>(ByVal g1 As BoundingBox, ByVal g2 As BoundingBox) As Boolean
        If g1.Xmin <> g2.Xmin Then
            Return True
        ElseIf g1.Xmax <> g2.Xmax Then
            Return True
        ElseIf g1.Ymin <> g2.Ymin Then
            Return True
        ElseIf g1.Ymax <> g2.Ymax Then
            Return True
        End If
        Return False
    End Operator
    Public Sub Iguala(ByVal newbox As BoundingBox)
        Xmin = newbox.Xmin
        Ymin = newbox.Ymin
        Xmax = newbox.Xmax
        Ymax = newbox.Ymax
    End Sub
    Sub New()
        Me.Clear()
    End Sub
    Sub New(Xlo As Double, Xhi As Double, Ylo As Double, Yhi As Double)
        Xmin = Xlo
        Xmax = Xhi
        Ymin = Ylo
        Ymax = Yhi
    End Sub
    Public Sub Clear()
        Xmin = 0.0#
        Ymin = 0.0#
        Xmax = 0.0#
        Ymax = 0.0#
    End Sub
    ''' <summary>
    ''' The reader is left unclosed, so fs stays open and positioned just past the 32 bytes read,
    ''' ready for the next record.
    ''' </summary>
    Public Sub Lee(ByVal fs As System.IO.FileStream)
        '   Reads record from file
        Dim drp As System.IO.BinaryReader = New System.IO.BinaryReader(fs)
        Me.Xmin = drp.ReadDouble
        Me.Ymin = drp.ReadDouble
        Me.Xmax = drp.ReadDouble
        Me.Ymax = drp.ReadDouble
    End Sub
    Public Sub Escribe(ByVal fs As System.IO.FileStream)
        '   Writes record in file
        Dim dwp As System.IO.BinaryWriter = New System.IO.BinaryWriter(fs)
        dwp.Write(Me.Xmin)
        dwp.Write(Me.Ymin)
        dwp.Write(Me.Xmax)
        dwp.Write(Me.Ymax)
    End Sub
    Public Sub IntersectWith(ByVal b As BoundingBox)
        '   Reduce limits to the common area
        Dim bf As New BoundingBox(Xmin, Xmax, Ymin, Ymax)
        ' Disjoint boxes leave the result inverted: [0,2] clipped by [3,5] gives Xmin 3 and Xmax
        ' 2, which Intersects then reports as no overlap.
        Xmin = System.Math.Max(bf.Xmin, b.Xmin) : Ymin = System.Math.Max(bf.Ymin, b.Ymin)
        Xmax = System.Math.Min(bf.Xmax, b.Xmax) : Ymax = System.Math.Min(bf.Ymax, b.Ymax)
    End Sub
    Public Function Intersects(ByVal B As Geometry.BoundingBox) As Boolean
        Dim b1 As Double = System.Math.Max(Me.Xmin, B.Xmin)
        Dim b2 As Double = System.Math.Min(Me.Xmax, B.Xmax)
        ' A zero-width overlap counts as no intersection, so X ranges such as [0,1] and [1,2] that
        ' only share an edge return False.
        If b2 - b1 <= 0.0# Then Return False
        Dim c1 As Double = System.Math.Max(Me.Ymin, B.Ymin)
        Dim c2 As Double = System.Math.Min(Me.Ymax, B.Ymax)
        If c2 - c1 <= 0.0# Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Starting from Null(), the first join takes the other box's limits because 1E+20 exceeds any
    ''' ordinary coordinate.
    ''' </summary>
    Public Sub JoinWith(ByVal newBox As Crisis.Geometry.BoundingBox)
        '   Increase limits
        Xmin = System.Math.Min(Xmin, newBox.Xmin) : Ymin = System.Math.Min(Ymin, newBox.Ymin)
        Xmax = System.Math.Max(Xmax, newBox.Xmax) : Ymax = System.Math.Max(Ymax, newBox.Ymax)
    End Sub
    Public Sub JoinWith(ByVal newPoint As PointType)
        '   Increase limits
        Xmin = System.Math.Min(Xmin, newPoint.x) : Ymin = System.Math.Min(Ymin, newPoint.y)
        Xmax = System.Math.Max(Xmax, newPoint.x) : Ymax = System.Math.Max(Ymax, newPoint.y)
    End Sub
    Public Shared Function World() As BoundingBox
        '   In angular coordinates
        Return New BoundingBox(-180.0#, 180.0#, -90.0#, 90.0#)
    End Function
    Public Shared Function Null() As BoundingBox
        ' The minimum limits sit above the maximum limits, so Ancho and Alto are -2E+20 until
        ' joins replace them.
        Return New BoundingBox(1.0E+20, -1.0E+20, 1.0E+20, -1.0E+20)
    End Function
    Public Function InsideX(ByVal X As Double) As Boolean
        ' The product is zero or negative only when X lies between the limits, inclusive,
        ' whichever is larger; for limits 0 and 10, X = 12 gives 12 * 2 = 24, so the result is
        ' False.
        If (X - Me.Xmin) * (X - Me.Xmax) > 0 Then Return False
        Return True
    End Function
    Public Function InsideY(ByVal Y As Double) As Boolean
        If (Y - Me.Ymin) * (Y - Me.Ymax) > 0 Then Return False
        Return True
    End Function
    Public Function Inside(ByVal Coordinates As PointType) As Boolean
        If Not InsideX(Coordinates.x) Then Return False
        If Not InsideY(Coordinates.y) Then Return False
        Return True
    End Function
    Public Function AjustaZoom(ByVal width As Integer, ByVal height As Integer) As Geometry.BoundingBox
        Dim x2 As Double, x1 As Double, y2 As Double, y1 As Double
        Dim xm As Double = (Me.Xmax + Me.Xmin) / 2.0#
        Dim ym As Double = (Me.Ymax + Me.Ymin) / 2.0#
        ' Pads the box by 5% around its centre.
        Dim DeltaX As Double = 1.05 * Math.Abs(Me.Xmax - Me.Xmin)
        Dim DeltaY As Double = 1.05 * Math.Abs(Me.Ymax - Me.Ymin)
        x2 = xm + DeltaX / 2.0#
        y2 = ym + DeltaY / 2.0#
        x1 = xm - DeltaX / 2.0#
        y1 = ym - DeltaY / 2.0#
        '   Vacio
        If x1 = x2 Then x2 = x1 + 1 : x1 = x1 - 1
        If y1 = y2 Then y2 = y1 + 1 : y1 = y1 - 1
        '   Calcula
        Dim iken As Double = CDbl(width) / CDbl(height)
        Dim ikep As Double = 1.0# / iken
        DeltaY = Math.Abs(y2 - y1)
        DeltaX = Math.Abs(x2 - x1)
        '   La rectangular del terreno es mas ancha que el Canvas
        If DeltaX / DeltaY < iken Then
            ' xc/yc = xfc/yfc = iken
            Dim xt As Double = iken * DeltaY
            ' The box is relatively narrower than the canvas, so X grows equally on both sides;
            ' for a 200x100 canvas (iken 2) and a 10.5 x 10.5 box, xt is 21 and each side gains
            ' 5.25.
            Dim espx As Double = Math.Abs(xt - DeltaX)
            x1 = x1 - espx / 2 : x2 = x2 + espx / 2
        Else
            ' Otherwise Y grows equally on both sides until the box has the canvas's aspect ratio,
            ' keeping the centre fixed.
            Dim yt As Double = ikep * DeltaX
            Dim espy As Double = Math.Abs(yt - DeltaY)
            y1 = y1 - espy / 2 : y2 = y2 + espy / 2
        End If
        Return New Geometry.BoundingBox(x1, x2, y1, y2)
    End Function
    Public ReadOnly Property Ancho() As Double
        Get
            Return Me.Xmax - Me.Xmin
        End Get
    End Property
    Public ReadOnly Property Alto() As Double
        Get
            Return Me.Ymax - Me.Ymin
        End Get
    End Property
End Class
