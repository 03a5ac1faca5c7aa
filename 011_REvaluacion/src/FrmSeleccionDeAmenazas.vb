''' <summary>
''' A borderless dialog that lets the user mark grid rows Yes or No, drag the form by its body and
''' close it with OK or Cancel. On load it first picks the resource language, then fills the button
''' captions from it, and then clips the window to a rounded outline. The mouse handlers share the
''' stored grab offset and a pressed flag. The buttons report Yes or No through DialogResult and
''' only hide the form.
''' </summary>
Public Class FrmSeleccionDeAmenazas
    Private Pnt As Point
    Private blnMouseD As Boolean
    Private Rd_Esq As Single = 16
    Private X As Integer = 12

    Private Sub FrmSeleccionDeAmenazas_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Must run before AsignarTextos, because the captions are read from resources in the
        ' culture chosen here.
        AsignarCultura()
        AsignarTextos()
        CambiarForma()
    End Sub
    Private Sub AsignarCultura()
        Dim Cultura, aux As String
        Dim DifCultura As System.Globalization.CultureInfo
        Cultura = System.Globalization.CultureInfo.CurrentCulture.Name
        ' Only the two-letter language prefix counts, so "en-GB" gives "en" and selects English;
        ' every other language falls back to Spanish.
        aux = If(Cultura.Length >= 2, Cultura.Substring(0, 2), Cultura)
        Cultura = aux.ToLower()
        DifCultura = New System.Globalization.CultureInfo("es")
        If Cultura = "en" Then
            DifCultura = New System.Globalization.CultureInfo("en")
        End If
        My.Resources.Idioma.Culture = DifCultura
    End Sub
    Private Sub AsignarTextos()
        WeltezoBotonOK.Texto = My.Resources.Idioma.Aceptar
        WeltezoBotonCancelar.Texto = My.Resources.Idioma.Cancelar
    End Sub
    Private Sub FrmSeleccionDeAmenazas_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' Stores the grab point relative to the form's top-left in screen coordinates, e.g. form
        ' at (100,50) and cursor at (130,60) gives (30,10).
        Pnt = New Point(Cursor.Position.X - Me.Location.X, Cursor.Position.Y - Me.Location.Y)
        blnMouseD = True
    End Sub
    Private Sub FrmSeleccionDeAmenazas_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If (blnMouseD) Then
            ' Continuing that example, a cursor at (200,90) moves the form to (170,80), so the
            ' grabbed point stays under the cursor.
            Me.Location = New Point(Cursor.Position.X - Pnt.X, Cursor.Position.Y - Pnt.Y)
        End If
    End Sub
    Private Sub FrmSeleccionDeAmenazas_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        blnMouseD = False
    End Sub
    'Efecto de seleccion de celda en los Datagrid
    Public Sub Tabla_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles g.CellClick
        Dim G1 As DataGridView = CType(sender, DataGridView)
        ' Only the second column toggles, and clicks in any other column change nothing.
        If G1.CurrentCell.ColumnIndex = 1 Then 'Esto para ComboBox y Caja de texto
            ' "No" becomes the localized yes word, and any other value, including the yes word,
            ' becomes "No".
            If G1.CurrentCell.Value.ToString = "No" Then
                G1.CurrentCell.Value = My.Resources.Idioma.Si
            Else
                G1.CurrentCell.Value = "No"
            End If
        End If
    End Sub
    Private Sub WeltezoBotonCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WeltezoBotonCancelar.Click
        ' Hiding keeps the instance alive, so the caller can still read the grid after the dialog
        ' returns.
        Me.DialogResult = Windows.Forms.DialogResult.No
        Me.Hide()
    End Sub
    Private Sub WeltezoBotonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WeltezoBotonOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.Yes
        Me.Hide()
    End Sub
    Private Sub CambiarForma()
        Dim GraphPath As New System.Drawing.Drawing2D.GraphicsPath()
        ' Straight edges joined by quarter arcs, each in a 32 by 32 square when Rd_Esq is 16,
        ' built from the current Width and Height. A later resize keeps this old region.
        GraphPath.AddLine(0, 0, Me.Width - Rd_Esq, 0)
        GraphPath.AddArc(Me.Width - Rd_Esq * 2, 0, Rd_Esq * 2, Rd_Esq * 2, 270, 90)
        GraphPath.AddLine(Me.Width, Rd_Esq, Me.Width, Me.Height - Rd_Esq)
        GraphPath.AddArc(Me.Width - Rd_Esq * 2, Me.Height - Rd_Esq * 2, Rd_Esq * 2, Rd_Esq * 2, 0, 90)
        GraphPath.AddLine(Me.Width - Rd_Esq, Me.Height, Rd_Esq, Me.Height)
        GraphPath.AddArc(0, Me.Height - Rd_Esq * 2, Rd_Esq * 2, Rd_Esq * 2, 90, 90)
        GraphPath.AddLine(0, Me.Height - Rd_Esq, 0, Rd_Esq)
        GraphPath.AddArc(0, 0, Rd_Esq * 2, Rd_Esq * 2, 180, 90)
        Me.Region = New Region(GraphPath)
    End Sub
End Class
