''' <summary>
''' Clase que maneja los procesos largos y devuelve mensajes por intervalos de espera
''' de ahi que se llame Relojito
''' </summary>
Public Class Relojito
    ''' <summary>
    ''' Start tick in milliseconds, kept as Double so the elapsed time divides without integer
    ''' truncation.
    ''' </summary>
    Private mvarTini As Double
    Private mvarN As Double
    Private mvarTlast As Double
    ''' <summary>
    ''' Minimum gap, in milliseconds, between two true results of Dice.
    ''' </summary>
    Private mvarMaxTick As Double = 1000
    Private mvarTarea As String
    Sub New(ByVal N As Long, ByVal Tarea As String)
        mvarTini = Environment.TickCount
        mvarTlast = mvarTini
        mvarN = N
        mvarTarea = Tarea
    End Sub
    ''' <summary>
    ''' Más de la cuenta
    ''' </summary>
    Public Function Dice() As Boolean
        ' Gives true at most once per second, and the time counts from the last true result.
        If Environment.TickCount - mvarTlast > mvarMaxTick Then
            mvarTlast = Environment.TickCount
            Return True
        End If
        Return False
    End Function
    Default ReadOnly Property Mensaje(ByVal i As Integer) As String
        Get
            Return mvarTarea & ". " & My.Resources.Textos.Avance_ & Format(AvancePorcentaje(i), "0.00") & "%. Tt=" & Format(TTranscurrido, "0.00") & _
            "; Tf= " & Format(TFaltante(i), "0.00")
        End Get
    End Property
    ReadOnly Property TTranscurrido() As Double
        Get
            ' Milliseconds to minutes: 90,000 ms gives 1.5.
            Return (Environment.TickCount - mvarTini) / 1000 / 60
        End Get
    End Property
    ReadOnly Property AvancePorcentaje(ByVal i As Integer) As Double
        Get
            ' With no items announced, progress is reported as complete.
            If mvarN <= 0 Then Return 100
            Return i / mvarN * 100
        End Get
    End Property
    ReadOnly Property TFaltante(ByVal I As Integer) As Double
        Get
            Dim tt As Double = TTranscurrido
            Dim TUnitario As Double
            ' Time left is the average minutes per item times the items still to do. Three minutes
            ' after 30 of 100 items gives 0.1 × 70 = 7.
            If I > 0 Then
                TUnitario = tt / I
            Else
                TUnitario = tt        'valor aproximado
            End If
            Dim dif As Double = mvarN - I
            Return dif * TUnitario
        End Get
    End Property
End Class
