''' <summary>
''' How a grid value is painted: PURA puts the colour of the scale as it is.
''' </summary>
Public Enum COMPONENTE
    PURA = 0
End Enum

''' <summary>
''' A colour scale: the range of values from zlo to zhi is split into as many equal steps as the
''' scale has colours.
''' </summary>
<CLSCompliant(True)> Public Class ColorStructure
    Private mvarColores() As Color

    Private Sub New(ByVal Colores() As Color)
        mvarColores = Colores
    End Sub

    ''' <summary>
    ''' N colours (at least 2) running through the hues from blue (low values) by cyan, green and
    ''' yellow to red (high values).
    ''' </summary>
    Public Shared Function DefaultStructure(ByVal N As Integer) As ColorStructure
        N = System.Math.Max(N, 2)
        Dim Colores(N - 1) As Color
        For k As Integer = 0 To N - 1
            ' Hue from 240 degrees (blue) down to 0 (red), full saturation and value
            Dim h As Double = 4.0 * (1.0 - k / (N - 1))
            Dim Sector As Integer = System.Math.Min(CInt(System.Math.Floor(h)), 3)
            Dim f As Integer = CInt(255 * (h - Sector))
            Select Case Sector
                Case 0 : Colores(k) = Color.FromArgb(255, f, 0)
                Case 1 : Colores(k) = Color.FromArgb(255 - f, 255, 0)
                Case 2 : Colores(k) = Color.FromArgb(0, 255, f)
                Case Else : Colores(k) = Color.FromArgb(0, 255 - f, 255)
            End Select
        Next
        Return New ColorStructure(Colores)
    End Function

    ''' <summary>
    ''' Colour of Valor on the range zlo to zhi; values beyond the range take the colour of its
    ''' nearest end, and an empty range takes the first colour.
    ''' </summary>
    Public Function GetColor(ByVal Valor As Double, ByVal zhi As Double, ByVal zlo As Double) As Color
        Dim n As Integer = mvarColores.Length
        If Not zhi > zlo OrElse Double.IsNaN(Valor) Then Return mvarColores(0)
        Dim k As Double = (Valor - zlo) / (zhi - zlo) * (n - 1)
        Return mvarColores(CInt(System.Math.Max(0, System.Math.Min(n - 1, System.Math.Round(k)))))
    End Function
End Class
