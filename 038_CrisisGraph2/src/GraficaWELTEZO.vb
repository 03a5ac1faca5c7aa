Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports WELTEZO.FileTypes.GridUtils

''' <summary>
''' A bitmap of Ancho x Alto pixels that shows the zoom window of the map. EscalaLogica is the
''' window (Left = Xmin, Top = Ymin) and EscalaPixels the bitmap; pixel (0, 0) is the top-left
''' corner, so rows go from north to south.
''' </summary>
<CLSCompliant(True)> Public Class GraficaWELTEZO
    Public Property BM As Bitmap
    Private mvarEscalaPixels As Rectangle
    Private mvarEscalaLogica As RectangleF
    Private mvarZoom As New BoundingBox

    ''' <summary>
    ''' The bitmap starts filled with the background colour. The font is for labels.
    ''' </summary>
    Public Sub New(ByVal Zoom As BoundingBox, ByVal Ancho As Integer, ByVal Alto As Integer, ByVal Fondo As Color, ByVal Fuente As Font)
        mvarZoom.Iguala(Zoom)
        mvarEscalaPixels = New Rectangle(0, 0, Ancho, Alto)
        mvarEscalaLogica = New RectangleF(CSng(Zoom.Xmin), CSng(Zoom.Ymin), CSng(Zoom.Xmax - Zoom.Xmin), CSng(Zoom.Ymax - Zoom.Ymin))
        BM = New Bitmap(Ancho, Alto)
        Using g As Graphics = Graphics.FromImage(BM)
            g.Clear(Fondo)
        End Using
    End Sub

    Public ReadOnly Property EscalaPixels As Rectangle
        Get
            Return mvarEscalaPixels
        End Get
    End Property

    Public ReadOnly Property EscalaLogica As RectangleF
        Get
            Return mvarEscalaLogica
        End Get
    End Property

    ''' <summary>
    ''' Map x of the centre of pixel column i.
    ''' </summary>
    Public Function PixToLogX(ByVal i As Integer) As Double
        Return mvarZoom.Xmin + (i + 0.5) * (mvarZoom.Xmax - mvarZoom.Xmin) / mvarEscalaPixels.Width
    End Function

    ''' <summary>
    ''' Map y of the centre of pixel row j (row 0 is the top, the largest y).
    ''' </summary>
    Public Function PixToLogY(ByVal j As Integer) As Double
        Return mvarZoom.Ymax - (j + 0.5) * (mvarZoom.Ymax - mvarZoom.Ymin) / mvarEscalaPixels.Height
    End Function

    ''' <summary>
    ''' Paints every pixel that falls inside the grid with the colour of the grid's value there,
    ''' interpolated between its nodes, on the grid's Zlo..Zhi range (or the range of its values in
    ''' the window when the header has none). Pixels outside the grid keep their colour.
    ''' </summary>
    Public Sub DibujaGRN(ByVal Malla As ModGRN, ByVal Colores As ColorStructure, ByVal Componente As COMPONENTE)
        Dim zlo As Double = Malla.Zlo
        Dim zhi As Double = Malla.Zhi
        If Not zhi > zlo Then Malla.MáximosEnZona(mvarZoom, zlo, zhi)
        Dim P As New PointType
        For i As Integer = 0 To mvarEscalaPixels.Width - 1
            For j As Integer = 0 To mvarEscalaPixels.Height - 1
                P.x = PixToLogX(i)
                P.y = PixToLogY(j)
                If Malla.InsideGrid(P) Then
                    BM.SetPixel(i, j, Colores.GetColor(Malla.GetZValue(P, TipoInterpolacion.BiCuadratic), zhi, zlo))
                End If
            Next
        Next
    End Sub
End Class
