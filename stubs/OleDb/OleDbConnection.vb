' Stand-in for System.Data.OleDb.OleDbConnection, OleDbTransaction, OleDbException, OleDbSchemaGuid and
' OleDbMetaDataCollectionNames: the Access / Excel OLE DB provider (ACE) that these machines lack.
' The file named by "Data Source=" is a SQLite database, opened through Microsoft.Data.Sqlite. An Excel
' workbook ("Extended Properties=Excel ...") is the same kind of file with one table per sheet: the table's
' column names are row 1 of the sheet, its rows in rowid order are rows 2, 3, ..., its n-th column is
' column letter n; a workbook in the Office Open XML format (.xlsx) is read as such a file (LibroOpenXml).
' Only the members that the project's files call are here.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.IO
Imports Sqlite = Microsoft.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbConnection
        Inherits DbConnection

        Private _cadena As String = ""
        Private _interna As Sqlite.SqliteConnection
        Private _transaccion As OleDbTransaction

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return _cadena
            End Get
            Set(value As String)
                _cadena = If(value, "")
            End Set
        End Property

        ''' <summary>The file named by Data Source, with \ turned into this system's separator.</summary>
        Public Overrides ReadOnly Property DataSource As String
            Get
                Dim ruta = Valor("Data Source")
                If Path.DirectorySeparatorChar <> "\"c Then ruta = ruta.Replace("\"c, Path.DirectorySeparatorChar)
                Return ruta
            End Get
        End Property

        ''' <summary>True for a workbook: sheets are then listed as "Name$".</summary>
        Friend ReadOnly Property EsExcel As Boolean
            Get
                Return Valor("Extended Properties").IndexOf("Excel", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        Private Function Valor(clave As String) As String
            Dim lector As New DbConnectionStringBuilder()
            lector.ConnectionString = _cadena
            Dim v As Object = Nothing
            If lector.TryGetValue(clave, v) AndAlso v IsNot Nothing Then Return v.ToString().Trim()
            Return ""
        End Function

        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                ' A closed connection gives an empty string here, where the provider's
                ' ServerVersion throws InvalidOperationException. An open one reports SQLite's
                ' version, not the provider's.
                Return If(_interna Is Nothing, "", _interna.ServerVersion)
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return If(_interna Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Friend ReadOnly Property Interna As Sqlite.SqliteConnection
            Get
                If _interna Is Nothing Then Throw New InvalidOperationException("The connection is not open.")
                Return _interna
            End Get
        End Property

        ''' <summary>Opens the existing file read-write; a missing file fails as the provider does.</summary>
        Public Overrides Sub Open()
            If _interna IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            Dim ruta = DataSource
            If Not File.Exists(ruta) Then Throw New OleDbException("Could not find file '" & ruta & "'.", Nothing)
            If EsExcel AndAlso LibroOpenXml.EsPaquete(ruta) Then
                _interna = LibroOpenXml.Abrir(ruta)
                Return
            End If
            Dim cadena As New Sqlite.SqliteConnectionStringBuilder()
            cadena.DataSource = ruta
            cadena.Mode = Sqlite.SqliteOpenMode.ReadWrite
            cadena.Pooling = False
            Dim nueva As New Sqlite.SqliteConnection(cadena.ToString())
            Try
                nueva.Open()
            Catch ex As Sqlite.SqliteException
                nueva.Dispose()
                Throw New OleDbException(ex.Message, ex)
            End Try
            _interna = nueva
        End Sub

        Public Overrides Sub Close()
            If _interna Is Nothing Then Return
            _transaccion = Nothing
            _interna.Dispose()
            _interna = Nothing
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Public Shadows Function BeginTransaction() As OleDbTransaction
            Return DirectCast(BeginDbTransaction(IsolationLevel.Unspecified), OleDbTransaction)
        End Function

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            ' The isolation level is ignored and SQLite's own default transaction is begun,
            ' whereas the provider passes the requested level on to OLE DB.
            _transaccion = New OleDbTransaction(Me, Interna.BeginTransaction())
            Return _transaccion
        End Function

        Friend Sub FinTransaccion(transaccion As OleDbTransaction)
            If _transaccion Is transaccion Then _transaccion = Nothing
        End Sub

        Public Shadows Function CreateCommand() As OleDbCommand
            Return New OleDbCommand("", Me)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return CreateCommand()
        End Function

        ''' <summary>
        ''' Tables: TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE, restricted by {catalog, schema, table,
        ''' type}. Columns: TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION, restricted by
        ''' {catalog, schema, table, column}. Both are read from SQLite's catalogue.
        ''' </summary>
        Public Function GetOleDbSchemaTable(schema As Guid, restrictions As Object()) As DataTable
            ' The catalog and schema restrictions (positions 0 and 1) are ignored. The result
            ' carries only the columns listed above, not the provider's fuller set. Any schema
            ' other than Tables and Columns throws ArgumentException.
            Dim restriccion = Function(i As Integer) As String
                                  If restrictions Is Nothing OrElse restrictions.Length <= i OrElse restrictions(i) Is Nothing Then Return Nothing
                                  Return restrictions(i).ToString()
                              End Function
            If schema = OleDbSchemaGuid.Tables Then Return Tablas(restriccion(2), restriccion(3))
            If schema <> OleDbSchemaGuid.Columns Then Throw New ArgumentException("Schema not supported by this stand-in.", NameOf(schema))

            Dim resultado As New DataTable("Columns")
            For Each nombre In New String() {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "COLUMN_NAME"}
                resultado.Columns.Add(nombre, GetType(String))
            Next
            resultado.Columns.Add("ORDINAL_POSITION", GetType(Long))
            For Each fila As DataRow In Tablas(restriccion(2), Nothing).Rows
                Dim tabla = CStr(fila("TABLE_NAME"))
                Dim columnas = ColumnasDe(NombreEnArchivo(tabla))
                For posicion = 0 To columnas.Count - 1
                    If restriccion(3) IsNot Nothing AndAlso Not String.Equals(restriccion(3), columnas(posicion), StringComparison.OrdinalIgnoreCase) Then Continue For
                    resultado.Rows.Add(Nothing, Nothing, tabla, columnas(posicion), CLng(posicion + 1))
                Next
            Next
            Return resultado
        End Function

        ''' <summary>Only the "Tables" collection, the same table as GetOleDbSchemaTable(Tables).</summary>
        Public Overrides Function GetSchema(collectionName As String) As DataTable
            If Not String.Equals(collectionName, OleDbMetaDataCollectionNames.Tables, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Collection not supported by this stand-in.", NameOf(collectionName))
            End If
            Return Tablas(Nothing, Nothing)
        End Function

        Private Function Tablas(nombre As String, tipo As String) As DataTable
            Dim resultado As New DataTable("Tables")
            For Each columna In New String() {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE"}
                resultado.Columns.Add(columna, GetType(String))
            Next
            Using comando = Interna.CreateCommand()
                ' Only tables and views are listed, as TABLE or VIEW, and SQLite's internal tables
                ' are left out. The Access provider also lists its own system tables, under types
                ' of their own.
                comando.CommandText = "SELECT name, upper(type) FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite\_%' ESCAPE '\' ORDER BY name"
                Using lector = comando.ExecuteReader()
                    While lector.Read()
                        Dim tabla = lector.GetString(0) & If(EsExcel, "$", "")
                        If nombre IsNot Nothing AndAlso Not String.Equals(nombre, tabla, StringComparison.OrdinalIgnoreCase) Then Continue While
                        If tipo IsNot Nothing AndAlso Not String.Equals(tipo, lector.GetString(1), StringComparison.OrdinalIgnoreCase) Then Continue While
                        resultado.Rows.Add(Nothing, Nothing, tabla, lector.GetString(1))
                    End While
                End Using
            End Using
            Return resultado
        End Function

        ''' <summary>"Sheet$" of a workbook is table "Sheet" in the file.</summary>
        Private Function NombreEnArchivo(tabla As String) As String
            If EsExcel AndAlso tabla.EndsWith("$") Then Return tabla.Substring(0, tabla.Length - 1)
            Return tabla
        End Function

        ''' <summary>The table's column names in order; a missing table throws OleDbException.</summary>
        Friend Function ColumnasDe(tabla As String) As List(Of String)
            Dim columnas As New List(Of String)
            Using comando = Interna.CreateCommand()
                comando.CommandText = "SELECT * FROM " & TraductorSql.Identificador(tabla) & " LIMIT 0"
                Try
                    Using lector = comando.ExecuteReader()
                        For i = 0 To lector.FieldCount - 1
                            columnas.Add(lector.GetName(i))
                        Next
                    End Using
                Catch ex As Sqlite.SqliteException
                    Throw New OleDbException(ex.Message, ex)
                End Try
            End Using
            Return columnas
        End Function
    End Class

    ''' <summary>
    ''' Dispose is not overridden, so disposing an uncommitted transaction does not roll it back as
    ''' the provider's does. The SQLite transaction stays open until Commit or Rollback is called or
    ''' the connection closes.
    ''' </summary>
    Public NotInheritable Class OleDbTransaction
        Inherits DbTransaction

        Private ReadOnly _conexion As OleDbConnection
        Private ReadOnly _interna As Sqlite.SqliteTransaction

        Friend Sub New(conexion As OleDbConnection, interna As Sqlite.SqliteTransaction)
            _conexion = conexion
            _interna = interna
        End Sub

        Public Shadows ReadOnly Property Connection As OleDbConnection
            Get
                Return _conexion
            End Get
        End Property

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return _conexion
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return _interna.IsolationLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            _interna.Commit()
            _conexion.FinTransaccion(Me)
        End Sub

        Public Overrides Sub Rollback()
            _interna.Rollback()
            _conexion.FinTransaccion(Me)
        End Sub
    End Class

    ''' <summary>The error the provider raises; it carries SQLite's message.</summary>
    Public NotInheritable Class OleDbException
        Inherits DbException

        ''' <summary>
        ''' Only the message and inner exception are kept. There is no Errors collection of OLE DB
        ''' errors, which the provider's exception fills.
        ''' </summary>
        Friend Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
        Public Shared ReadOnly Columns As New Guid("c8b52214-5cf3-11ce-ade5-00aa0044773d")

        Private Sub New()
        End Sub
    End Class

    Public NotInheritable Class OleDbMetaDataCollectionNames
        Public Const Tables As String = "Tables"

        Private Sub New()
        End Sub
    End Class

End Namespace
