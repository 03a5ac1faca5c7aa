Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' Botón de las ventanas WELTEZO: un Button con el texto en Texto, las esquinas redondeadas con el
''' radio RedondearEsquinas y, si UsarImagenes, una imagen de fondo para cada estado (normal,
''' presionado, deshabilitado).
''' </summary>
Public Class WELTEZOBoton
    Inherits Button

    ''' <summary>
    ''' This is the corner radius in pixels; Redondear derives each arc's bounding square from it.
    ''' </summary>
    Private mvarRadio As Single
    Private mvarUsarImagenes As Boolean
    Private mvarImagenNormal As Image
    Private mvarImagenDown As Image
    Private mvarImagenDeshabilitado As Image

    Public Property Texto As String
        Get
            Return Me.Text
        End Get
        Set(value As String)
            Me.Text = value
        End Set
    End Property

    ''' <summary>Radio de las esquinas; 0 deja el botón rectangular.</summary>
    Public Property RedondearEsquinas As Single
        Get
            Return mvarRadio
        End Get
        Set(value As Single)
            mvarRadio = value
            Redondear()
        End Set
    End Property

    Public Property UsarImagenes As Boolean
        Get
            Return mvarUsarImagenes
        End Get
        Set(value As Boolean)
            mvarUsarImagenes = value
            ' The image is applied at once for the unpressed state, or for the disabled state if
            ' the button is disabled.
            PonerImagen(False)
        End Set
    End Property

    Public Property ImagenNormal As Image
        Get
            Return mvarImagenNormal
        End Get
        Set(value As Image)
            mvarImagenNormal = value
            PonerImagen(False)
        End Set
    End Property

    Public Property ImagenDown As Image
        Get
            Return mvarImagenDown
        End Get
        Set(value As Image)
            ' No redraw is done here; this image shows at the next mouse press.
            mvarImagenDown = value
        End Set
    End Property

    Public Property ImagenDeshabilitado As Image
        Get
            Return mvarImagenDeshabilitado
        End Get
        Set(value As Image)
            mvarImagenDeshabilitado = value
            PonerImagen(False)
        End Set
    End Property

    Private Sub PonerImagen(ByVal presionado As Boolean)
        If Not mvarUsarImagenes Then Return
        ' The disabled state wins over the pressed one. A disabled button shows
        ' ImagenDeshabilitado even while the mouse is down.
        Dim img As Image = If(Not Me.Enabled, mvarImagenDeshabilitado, If(presionado, mvarImagenDown, mvarImagenNormal))
        ' When the chosen image is Nothing, the previous BackgroundImage stays, so a missing image
        ' keeps the last one shown.
        If img IsNot Nothing Then Me.BackgroundImage = img
    End Sub

    Private Sub Redondear()
        ' A radius of 0 or less, or an empty size, resets Region to Nothing, which gives back the
        ' plain rectangle.
        If mvarRadio <= 0 OrElse Me.Width <= 0 OrElse Me.Height <= 0 Then
            Me.Region = Nothing
            Return
        End If
        ' Each arc is drawn in a square twice the radius on a side. For radius 5 on a 100×30
        ' button, the squares start at (0,0), (90,0), (90,20) and (0,20), each 10×10. Sweeping 90°
        ' from 180, 270, 0 and 90 traces the top-left, top-right, bottom-right and bottom-left
        ' corners in order.
        Dim d As Single = mvarRadio * 2
        Dim camino As New GraphicsPath()
        camino.AddArc(0, 0, d, d, 180, 90)
        camino.AddArc(Me.Width - d, 0, d, d, 270, 90)
        camino.AddArc(Me.Width - d, Me.Height - d, d, d, 0, 90)
        camino.AddArc(0, Me.Height - d, d, d, 90, 90)
        ' Closing the figure adds the left edge. The other straight edges come from the lines the
        ' path draws between consecutive arcs.
        camino.CloseFigure()
        Me.Region = New Region(camino)
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        ' The region is built in pixels for the current size, so it has to be rebuilt whenever the
        ' button is resized.
        Redondear()
    End Sub

    Protected Overrides Sub OnMouseDown(mevent As MouseEventArgs)
        ' The base handler runs first, so the button's own press handling and events happen before
        ' the image is swapped.
        MyBase.OnMouseDown(mevent)
        PonerImagen(True)
    End Sub

    Protected Overrides Sub OnMouseUp(mevent As MouseEventArgs)
        MyBase.OnMouseUp(mevent)
        PonerImagen(False)
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        PonerImagen(False)
    End Sub
End Class
