<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSeleccionDeAmenazas
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSeleccionDeAmenazas))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.WeltezoBotonOK = New WELTEZO.Boton.WELTEZOBoton()
        Me.WeltezoBotonCancelar = New WELTEZO.Boton.WELTEZOBoton()
        Me.TabControl1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(82, 63)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(2)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(402, 239)
        Me.TabControl1.TabIndex = 4
        '
        'TabPage1
        '
        Me.TabPage1.ForeColor = System.Drawing.Color.Transparent
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Margin = New System.Windows.Forms.Padding(2)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(2)
        Me.TabPage1.Size = New System.Drawing.Size(394, 213)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "TabPage1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Margin = New System.Windows.Forms.Padding(2)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(2)
        Me.TabPage2.Size = New System.Drawing.Size(571, 255)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "TabPage2"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'WeltezoBotonOK
        '
        Me.WeltezoBotonOK.BackgroundImage = CType(resources.GetObject("WeltezoBotonOK.BackgroundImage"), System.Drawing.Image)
        Me.WeltezoBotonOK.Font = New System.Drawing.Font("Lucida Sans", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.WeltezoBotonOK.ForeColor = System.Drawing.Color.White
        Me.WeltezoBotonOK.ImagenDeshabilitado = Nothing
        Me.WeltezoBotonOK.ImagenDown = Nothing
        Me.WeltezoBotonOK.ImagenNormal = Nothing
        Me.WeltezoBotonOK.Location = New System.Drawing.Point(86, 332)
        Me.WeltezoBotonOK.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.WeltezoBotonOK.Name = "WeltezoBotonOK"
        Me.WeltezoBotonOK.RedondearEsquinas = 4.5!
        Me.WeltezoBotonOK.Size = New System.Drawing.Size(79, 29)
        Me.WeltezoBotonOK.TabIndex = 5
        Me.WeltezoBotonOK.Texto = "Aceptar"
        Me.WeltezoBotonOK.UsarImagenes = False
        '
        'WeltezoBotonCancelar
        '
        Me.WeltezoBotonCancelar.BackgroundImage = CType(resources.GetObject("WeltezoBotonCancelar.BackgroundImage"), System.Drawing.Image)
        Me.WeltezoBotonCancelar.Font = New System.Drawing.Font("Lucida Sans", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.WeltezoBotonCancelar.ForeColor = System.Drawing.Color.White
        Me.WeltezoBotonCancelar.ImagenDeshabilitado = Nothing
        Me.WeltezoBotonCancelar.ImagenDown = Nothing
        Me.WeltezoBotonCancelar.ImagenNormal = Nothing
        Me.WeltezoBotonCancelar.Location = New System.Drawing.Point(401, 332)
        Me.WeltezoBotonCancelar.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.WeltezoBotonCancelar.Name = "WeltezoBotonCancelar"
        Me.WeltezoBotonCancelar.RedondearEsquinas = 4.5!
        Me.WeltezoBotonCancelar.Size = New System.Drawing.Size(79, 29)
        Me.WeltezoBotonCancelar.TabIndex = 6
        Me.WeltezoBotonCancelar.Texto = "Cancelar"
        Me.WeltezoBotonCancelar.UsarImagenes = False
        '
        'FrmSeleccionDeAmenazas
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(601, 400)
        Me.ControlBox = False
        Me.Controls.Add(Me.WeltezoBotonCancelar)
        Me.Controls.Add(Me.WeltezoBotonOK)
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmSeleccionDeAmenazas"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.TabControl1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents WeltezoBotonOK As WELTEZO.Boton.WELTEZOBoton
    Friend WithEvents WeltezoBotonCancelar As WELTEZO.Boton.WELTEZOBoton
    Public WithEvents g As DataGridView
End Class
