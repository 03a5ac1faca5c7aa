Imports System.Drawing

''' <summary>
''' A small chart: the curves it holds and how to show them (colours, number formats and titles
''' of the axes).
''' </summary>
<Serializable()>
Public Class MiniGRAPH
    Private mvarCurvas As New List(Of Curva)
    Private mvarTipo As Integer
    Private mvarColorEjes As Color = Color.Black
    Private mvarColorFondo As Color = Color.White
    Private mvarFormatoX As String = "0"
    Private mvarFormatoY As String = "0"
    Private mvarTituloX As String = ""
    Private mvarTituloY As String = ""

    Sub New()
    End Sub
    Sub New(ByVal Tipo As Integer, ByVal ColorEjes As Color, ByVal ColorFondo As Color, ByVal FormatoX As String, ByVal FormatoY As String,
            ByVal TituloX As String, ByVal TituloY As String)
        mvarTipo = Tipo
        mvarColorEjes = ColorEjes
        mvarColorFondo = ColorFondo
        mvarFormatoX = FormatoX
        mvarFormatoY = FormatoY
        mvarTituloX = TituloX
        mvarTituloY = TituloY
    End Sub

    Public Sub AddCurva(ByVal newCurva As Curva)
        mvarCurvas.Add(newCurva)
    End Sub

    ''' <summary>Right end of the X axis: the largest X of the curves (0 with no curve).</summary>
    Public ReadOnly Property Xhi() As Double
        Get
            Dim r As Double = Double.NegativeInfinity
            For Each c As Curva In mvarCurvas
                If c.NumPuntos > 0 Then r = System.Math.Max(r, c.Xmax)
            Next
            Return If(Double.IsNegativeInfinity(r), 0.0#, r)
        End Get
    End Property
End Class
