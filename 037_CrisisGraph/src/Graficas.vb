''' <summary>
''' Drawing of sources, maps and sites on a PictureBox through a bitmap.
''' </summary>
<CLSCompliant(True)> Public Module Graficas

    ''' <summary>
    ''' A bitmap BM drawn in logical (map) coordinates. EscLogica is the logical window and
    ''' EscPixels the bitmap's size: a point maps to ((x - Left) * Sx, (y - Top) * Sy) with
    ''' Sx = EscPixels.Width / EscLogica.Width and Sy = EscPixels.Height / EscLogica.Height, so a
    ''' window whose Top is its largest y and whose Height is negative puts north up. Drawing goes
    ''' to BM; Muestra puts BM on the PictureBox.
    ''' </summary>
    Public Class GRAPH_MOS
        Public BM As Bitmap
        Public EscPixels As Rectangle
        Public EscLogica As RectangleF

        Private Function APixel(ByVal x As Double, ByVal y As Double) As PointF
            Return New PointF(CSng((x - EscLogica.Left) * EscPixels.Width / EscLogica.Width),
                              CSng((y - EscLogica.Top) * EscPixels.Height / EscLogica.Height))
        End Function

        Private Function APixeles(ByVal x() As Double, ByVal y() As Double, ByVal n As Integer) As PointF()
            Dim Puntos(n - 1) As PointF
            For i As Integer = 1 To n
                Puntos(i - 1) = APixel(x(i), y(i))
            Next
            Return Puntos
        End Function

        Private Sub Actualiza(ByVal Caja As PictureBox)
            If Caja IsNot Nothing Then
                Caja.Image = BM
                Caja.Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Shows the bitmap on the PictureBox and repaints it.
        ''' </summary>
        Public Sub Muestra(ByVal Caja As PictureBox)
            Caja.Image = BM
            Caja.Refresh()
        End Sub

        ''' <summary>
        ''' A filled circle of Radio pixels centred on the logical point (x, y).
        ''' </summary>
        Public Sub CirculoMOS(ByVal Caja As PictureBox, ByVal x As Double, ByVal y As Double, ByVal Color As Color, ByVal Radio As Integer)
            Dim P As PointF = APixel(x, y)
            Using g As Graphics = Graphics.FromImage(BM), Br As New SolidBrush(Color)
                g.FillEllipse(Br, P.X - Radio, P.Y - Radio, 2 * Radio, 2 * Radio)
            End Using
            Actualiza(Caja)
        End Sub

        ''' <summary>
        ''' The closed polygon of the logical points x(1..n), y(1..n), outlined in ColorLinea with
        ''' width Ancho, the outline dashed when Punteado, and filled with ColorRelleno when Relleno.
        ''' </summary>
        Public Sub PolyArreglo(ByVal Caja As PictureBox, ByVal x() As Double, ByVal y() As Double, ByVal n As Integer,
                               ByVal ColorLinea As Color, ByVal ColorRelleno As Color, ByVal Ancho As Integer,
                               ByVal Punteado As Boolean, ByVal Relleno As Boolean)
            If n < 2 Then Exit Sub
            Dim Puntos() As PointF = APixeles(x, y, n)
            Using g As Graphics = Graphics.FromImage(BM), Pluma As New Pen(ColorLinea, Ancho)
                If Punteado Then Pluma.DashStyle = Drawing2D.DashStyle.Dash
                If Relleno Then
                    Using Br As New SolidBrush(ColorRelleno)
                        g.FillPolygon(Br, Puntos)
                    End Using
                End If
                g.DrawPolygon(Pluma, Puntos)
            End Using
            Actualiza(Caja)
        End Sub

        ''' <summary>
        ''' The open line through the logical points x(1..n), y(1..n).
        ''' </summary>
        Public Sub PolyLineaMOS(ByVal Caja As PictureBox, ByVal x() As Double, ByVal y() As Double, ByVal n As Integer,
                                ByVal Color As Color, ByVal Ancho As Integer)
            If n < 2 Then Exit Sub
            Using g As Graphics = Graphics.FromImage(BM), Pluma As New Pen(Color, Ancho)
                g.DrawLines(Pluma, APixeles(x, y, n))
            End Using
            Actualiza(Caja)
        End Sub
    End Class

End Module
