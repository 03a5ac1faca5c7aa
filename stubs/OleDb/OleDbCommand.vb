' Stand-in for System.Data.OleDb.OleDbCommand, OleDbParameter, OleDbParameterCollection and OleDbType of the
' Access / Excel OLE DB provider (ACE), which these machines lack. A command runs on the SQLite file of its
' OleDbConnection through Microsoft.Data.Sqlite, after TraductorSql has turned its Access SQL into SQLite's;
' parameters bind by position, as OLE DB binds them. Only the members that the project's files call are here.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data.Common
Imports Sqlite = Microsoft.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbCommand
        Inherits DbCommand

        Private _texto As String = ""
        Private _conexion As OleDbConnection
        ''' <summary>
        ''' Stored but never passed on: the SQLite command takes the connection's pending
        ''' transaction, whereas OleDb throws when the connection has a pending transaction that
        ''' this property does not name.
        ''' </summary>
        Private _transaccion As OleDbTransaction
        Private ReadOnly _parametros As New OleDbParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String)
            CommandText = cmdText
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            _conexion = connection
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection, transaction As OleDbTransaction)
            Me.New(cmdText, connection)
            _transaccion = transaction
        End Sub

        Public Overrides Property CommandText As String
            Get
                Return _texto
            End Get
            Set(value As String)
                _texto = If(value, "")
            End Set
        End Property

        Public Overrides Property CommandTimeout As Integer = 30
        ''' <summary>
        ''' Only read back here, so the text always runs as SQL, whereas OleDb also honours
        ''' StoredProcedure and TableDirect.
        ''' </summary>
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.Both

        Public Shadows Property Connection As OleDbConnection
            Get
                Return _conexion
            End Get
            Set(value As OleDbConnection)
                _conexion = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return _conexion
            End Get
            Set(value As DbConnection)
                _conexion = DirectCast(value, OleDbConnection)
            End Set
        End Property

        Public Shadows Property Transaction As OleDbTransaction
            Get
                Return _transaccion
            End Get
            Set(value As OleDbTransaction)
                _transaccion = value
            End Set
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return _transaccion
            End Get
            Set(value As DbTransaction)
                _transaccion = DirectCast(value, OleDbTransaction)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return _parametros
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return _parametros
            End Get
        End Property

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OleDbParameter()
        End Function

        ''' <summary>
        ''' Does nothing here, whereas OleDb prepares the command on the provider and throws without
        ''' an open connection.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Using comando = ComandoSqlite()
                Try
                    Return comando.ExecuteNonQuery()
                Catch ex As Sqlite.SqliteException
                    Throw New OleDbException(ex.Message, ex)
                End Try
            End Using
        End Function

        ''' <summary>The first column of the first row, typed as the reader types it.</summary>
        Public Overrides Function ExecuteScalar() As Object
            Using lector = ExecuteReader()
                If lector.Read() AndAlso lector.FieldCount > 0 Then Return lector.GetValue(0)
                Return Nothing
            End Using
        End Function

        Public Shadows Function ExecuteReader() As OleDbDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        Public Shadows Function ExecuteReader(behavior As CommandBehavior) As OleDbDataReader
            Dim comando = ComandoSqlite()
            Try
                Return New OleDbDataReader(comando.ExecuteReader(behavior), comando)
            Catch ex As Sqlite.SqliteException
                comando.Dispose()
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader(behavior)
        End Function

        ''' <summary>The SQLite command for this text, on the open connection and its pending transaction.</summary>
        Private Function ComandoSqlite() As Sqlite.SqliteCommand
            If _conexion Is Nothing Then Throw New InvalidOperationException("The Connection property has not been initialized.")
            If _conexion.State <> ConnectionState.Open Then Throw New InvalidOperationException("The command needs an open connection.")
            Dim traduccion = TraductorSql.Traducir(_texto, AddressOf _conexion.ColumnasDe)
            If traduccion.NumParametros > _parametros.Count Then
                Throw New OleDbException("No value given for one or more required parameters.", Nothing)
            End If
            ' CreateCommand hands on the connection's pending transaction.
            Dim comando = _conexion.Interna.CreateCommand()
            comando.CommandText = traduccion.Sql
            comando.CommandTimeout = CommandTimeout
            For i = 1 To traduccion.NumParametros
                Dim valor = _parametros(i - 1).Value
                comando.Parameters.AddWithValue("@p" & i, If(valor, DBNull.Value))
            Next
            Return comando
        End Function
    End Class

    ''' <summary>
    ''' Only two members, numbered 0 and 1 rather than OleDb's provider type codes.
    ''' </summary>
    Public Enum OleDbType
        VarBinary
        UnsignedInt
    End Enum

    Public NotInheritable Class OleDbParameter
        Inherits DbParameter

        Private _nombre As String = ""
        Private _columna As String = ""

        Public Sub New()
        End Sub

        Public Sub New(name As String, value As Object)
            ParameterName = name
            Me.Value = value
        End Sub

        Public Sub New(name As String, dataType As OleDbType, size As Integer)
            ParameterName = name
            OleDbType = dataType
            Me.Size = size
        End Sub

        ''' <summary>
        ''' Kept apart from DbType here, whereas in OleDb setting either one also sets the other.
        ''' </summary>
        Public Property OleDbType As OleDbType

        Public Overrides Property DbType As DbType = DbType.Object
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object

        Public Overrides Property ParameterName As String
            Get
                Return _nombre
            End Get
            Set(value As String)
                _nombre = If(value, "")
            End Set
        End Property

        Public Overrides Property SourceColumn As String
            Get
                Return _columna
            End Get
            Set(value As String)
                _columna = If(value, "")
            End Set
        End Property

        Public Overrides Sub ResetDbType()
            DbType = DbType.Object
        End Sub
    End Class

    ''' <summary>The parameters in the order their ? markers take them.</summary>
    Public NotInheritable Class OleDbParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly _lista As New List(Of OleDbParameter)

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Nothing here rejects a null parameter or one already held by another collection, and
        ''' OleDb rejects both.
        ''' </summary>
        Public Overloads Function Add(value As OleDbParameter) As OleDbParameter
            _lista.Add(value)
            Return value
        End Function

        Public Overrides Function Add(value As Object) As Integer
            Add(DirectCast(value, OleDbParameter))
            Return _lista.Count - 1
        End Function

        Public Function AddWithValue(parameterName As String, value As Object) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, value))
        End Function

        Default Public Shadows ReadOnly Property Item(index As Integer) As OleDbParameter
            Get
                Return _lista(index)
            End Get
        End Property

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _lista.Count
            End Get
        End Property

        Public Overrides ReadOnly Property IsFixedSize As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsSynchronized As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return _lista
            End Get
        End Property

        Public Overrides Sub AddRange(values As Array)
            For Each valor In values
                Add(valor)
            Next
        End Sub

        Public Overrides Sub Clear()
            _lista.Clear()
        End Sub

        Public Overrides Function Contains(value As Object) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(array As Array, index As Integer)
            DirectCast(_lista, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return _lista.GetEnumerator()
        End Function

        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return _lista(index)
        End Function

        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            Return _lista(IndexOf(parameterName))
        End Function

        Public Overrides Function IndexOf(value As Object) As Integer
            Return _lista.IndexOf(TryCast(value, OleDbParameter))
        End Function

        Public Overrides Function IndexOf(parameterName As String) As Integer
            Return _lista.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(index As Integer, value As Object)
            _lista.Insert(index, DirectCast(value, OleDbParameter))
        End Sub

        ''' <summary>
        ''' A parameter that is not in the list is ignored here, whereas OleDb throws.
        ''' </summary>
        Public Overrides Sub Remove(value As Object)
            _lista.Remove(DirectCast(value, OleDbParameter))
        End Sub

        Public Overrides Sub RemoveAt(index As Integer)
            _lista.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(parameterName As String)
            _lista.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            _lista(index) = DirectCast(value, OleDbParameter)
        End Sub

        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            _lista(IndexOf(parameterName)) = DirectCast(value, OleDbParameter)
        End Sub
    End Class

End Namespace
