Imports System.Drawing

''' <summary>
''' A curve given by points (X, Y), numbered from 1, with the colour and line width to draw it.
''' It interpolates linearly in both directions: GetY from X and GetX from Y.
''' </summary>
<Serializable()>
Public Class Curva
    Private mvarX() As Double = {0.0#}
    Private mvarY() As Double = {0.0#}
    Public Property Color As Color = Color.Black
    Public Property Ancho As Integer = 1

    Sub New()
    End Sub
    Sub New(ByVal newAncho As Integer, ByVal newColor As Color)
        Ancho = newAncho
        Color = newColor
    End Sub

    ''' <summary>
    ''' Takes the points of x and y from index Inicio (from 1 when Inicio is 0) to the end of x.
    ''' </summary>
    Public Sub SetValues(ByVal x() As Double, ByVal y() As Double, Optional ByVal Inicio As Integer = 0)
        Dim Primero As Integer = System.Math.Max(Inicio, 1)
        Dim n As Integer = System.Math.Max(UBound(x) - Primero + 1, 0)
        ReDim mvarX(n)
        ReDim mvarY(n)
        For i As Integer = 1 To n
            mvarX(i) = x(Primero + i - 1)
            mvarY(i) = y(Primero + i - 1)
        Next i
    End Sub

    Public ReadOnly Property NumPuntos() As Integer
        Get
            Return UBound(mvarX)
        End Get
    End Property
    Public ReadOnly Property X(ByVal i As Integer) As Double
        Get
            Return mvarX(i)
        End Get
    End Property
    Public ReadOnly Property Y(ByVal i As Integer) As Double
        Get
            Return mvarY(i)
        End Get
    End Property
    Public ReadOnly Property Xmin() As Double
        Get
            Return Extremo(mvarX, -1)
        End Get
    End Property
    Friend ReadOnly Property Xmax() As Double
        Get
            Return Extremo(mvarX, 1)
        End Get
    End Property
    Public ReadOnly Property Ymin() As Double
        Get
            Return Extremo(mvarY, -1)
        End Get
    End Property
    Public ReadOnly Property Ymax() As Double
        Get
            Return Extremo(mvarY, 1)
        End Get
    End Property

    ''' <summary>Y at abscissa x.</summary>
    Public Function GetY(ByVal x As Double) As Double
        Return Interpola(mvarX, mvarY, x)
    End Function
    ''' <summary>X at which the curve takes the ordinate y (the inverse of GetY).</summary>
    Public Function GetX(ByVal y As Double) As Double
        Return Interpola(mvarY, mvarX, y)
    End Function

    Private Function Interpola(ByVal a() As Double, ByVal b() As Double, ByVal v As Double) As Double
        '   Linear between the first pair of neighbouring points whose a values hold v, whether a
        '   rises or falls. Beyond the curve, b of the point whose a is nearest to v.
        Dim n As Integer = NumPuntos
        If n = 0 Then Return 0.0#
        For i As Integer = 1 To n - 1
            If (a(i) - v) * (a(i + 1) - v) <= 0.0# Then
                If a(i + 1) = a(i) Then Return b(i)
                Return b(i) + (b(i + 1) - b(i)) * (v - a(i)) / (a(i + 1) - a(i))
            End If
        Next i
        Return If(System.Math.Abs(a(1) - v) <= System.Math.Abs(a(n) - v), b(1), b(n))
    End Function

    Private Function Extremo(ByVal a() As Double, ByVal Signo As Integer) As Double
        Dim r As Double = a(System.Math.Min(1, NumPuntos))
        For i As Integer = 2 To NumPuntos
            If (a(i) - r) * Signo > 0.0# Then r = a(i)
        Next i
        Return r
    End Function
End Class
