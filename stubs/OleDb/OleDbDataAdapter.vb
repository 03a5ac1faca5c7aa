' Stand-in for System.Data.OleDb.OleDbDataAdapter and OleDbCommandBuilder of the Access / Excel OLE DB
' provider (ACE), which these machines lack. Fill and Update are ADO.NET's own (DbDataAdapter); the builder
' writes INSERT, UPDATE and DELETE with ? markers from the SELECT's schema, and they run through OleDbCommand.
' Only the members that the project's files call are here.
Imports System.Data.Common

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Event RowUpdating As EventHandler(Of RowUpdatingEventArgs)

        Public Sub New()
        End Sub

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Shadows Property SelectCommand As OleDbCommand
            Get
                Return DirectCast(MyBase.SelectCommand, OleDbCommand)
            End Get
            Set(value As OleDbCommand)
                MyBase.SelectCommand = value
            End Set
        End Property

        Protected Overrides Sub OnRowUpdating(value As RowUpdatingEventArgs)
            RaiseEvent RowUpdating(Me, value)
        End Sub
    End Class

    Public NotInheritable Class OleDbCommandBuilder
        Inherits DbCommandBuilder

        Public Sub New(adapter As OleDbDataAdapter)
            QuotePrefix = "["
            QuoteSuffix = "]"
            DataAdapter = adapter
        End Sub

        Protected Overrides Sub ApplyParameterInfo(parameter As DbParameter, row As DataRow, statementType As StatementType, whereClause As Boolean)
        End Sub

        Protected Overrides Function GetParameterName(parameterOrdinal As Integer) As String
            Return "p" & parameterOrdinal
        End Function

        Protected Overrides Function GetParameterName(parameterName As String) As String
            Return parameterName
        End Function

        Protected Overrides Function GetParameterPlaceholder(parameterOrdinal As Integer) As String
            Return "?"
        End Function

        ''' <summary>Called once to hook the adapter and once more, with the same adapter, to unhook it.</summary>
        Protected Overrides Sub SetRowUpdatingHandler(adapter As DbDataAdapter)
            Dim adaptador = DirectCast(adapter, OleDbDataAdapter)
            If adapter Is DataAdapter Then
                RemoveHandler adaptador.RowUpdating, AddressOf AlActualizarFila
            Else
                AddHandler adaptador.RowUpdating, AddressOf AlActualizarFila
            End If
        End Sub

        Private Sub AlActualizarFila(sender As Object, e As RowUpdatingEventArgs)
            RowUpdatingHandler(e)
        End Sub
    End Class

End Namespace
