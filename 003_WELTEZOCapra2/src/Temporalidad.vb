Imports WELTEZO.FileTypes

''' <summary>Conserva las temporalidades activadas</summary>
''' <History>
''' 30-ene-2007    Creado para evitar referencias a projecto Comisiones
''' </History>
''' <remarks>Para compatibilidad con Comisiones, el numera a partir de uno y cero
''' quiere decir "toda la amenaza" es decir todas las temporalidades
''' 
''' </remarks>
Public Class Temporalidad
    ''' <summary>
    ''' Slot 0 means the whole hazard. Active flags live at 1..Count. Slot 0 is only ever False,
    ''' because SetValue rejects 0 and Add writes past it.
    ''' </summary>
    Private mvarTempo() As Boolean
    Public Sub New(ByVal numTempos As Integer)
        ' Creates numTempos temporalities, all inactive.
        ReDim mvarTempo(numTempos)
    End Sub

    ''' <summary>Inicia el objeto con cero temporalidades</summary>
    ''' <remarks>La matriz tiene con máximo cero</remarks>
    Public Sub New()
        ReDim mvarTempo(0)
    End Sub

    ''' <summary>Borra el estado del objeto</summary>
    ''' <remarks>No se puede borrar del todo el arreglo, porque en Basic no existe nothing</remarks>
    Public Sub Clear()
        ReDim mvarTempo(0)
    End Sub

    ''' <summary>
    ''' Appends at Count + 1. Each call copies the array.
    ''' </summary>
    Public Sub Add(ByVal valor As Boolean)
        Dim n As Integer = UBound(mvarTempo)
        ReDim Preserve mvarTempo(n + 1)
        mvarTempo(n + 1) = valor
    End Sub
    Public Sub SetValue(ByVal numTemporalidad As Integer, ByVal value As Boolean)
        'No corrige el error desde aquí, porque podría ser voluntario
        If numTemporalidad < 1 Or numTemporalidad > UBound(mvarTempo) Then
            Throw New IndexOutOfRangeException("No existe la temporalidad solicitada")
        End If
        mvarTempo(numTemporalidad) = value
    End Sub


    ''' <summary>Número total de elementos en la amenaza. Ojo puede haber disponibles y no disponibles</summary>
    ''' <remarks>Se conserva así aunque el procedimiento está anticuado.</remarks>
    Public ReadOnly Property Count() As Integer
        Get
            ' Counts inactive temporalities as well; TrueCount gives only the active ones.
            Return UBound(mvarTempo)
        End Get
    End Property
    Public ReadOnly Property TrueCount() As Integer
        Get
            Dim n As Integer = 0
            Dim t As Integer
            For t = 1 To UBound(mvarTempo)
                If mvarTempo(t) = True Then n = n + 1
            Next
            Return n
        End Get
    End Property
    Default Public ReadOnly Property Elemento(ByVal index As Integer) As Boolean
        Get
            ' An index out of range reads as inactive instead of throwing.
            If index < 0 Or index > UBound(mvarTempo) Then Return False
            Return mvarTempo(index)
        End Get
    End Property

    ''' <summary>Construye un objeto de temporalidad donde todas las temporalidades son 
    ''' cero salvo una única activa </summary>
    Public Shared Function DefaultTemporalidad(ByVal n As Integer, ByVal actual As Integer) As Temporalidad
        ' Example: n = 3, actual = 2 gives False, True, False at 1..3. An actual outside 1..n
        ' leaves all inactive.
        Dim t As New Temporalidad
        Dim k As Integer
        For k = 1 To n
            If k = actual Then
                t.Add(True)
            Else
                t.Add(False)
            End If
        Next
        Return t
    End Function
End Class
