' Stand-in for System.Data.OleDb.OleDbDataReader of the Access / Excel OLE DB provider (ACE), which these
' machines lack. It reads the rows of a Microsoft.Data.Sqlite reader and gives each column the type that
' Access gives its declared type (DATETIME as Date, BIT as Boolean, INTEGER as Integer, ...), where SQLite
' would give its storage class. Only the members that the project's files call, and those an ADO.NET reader
' must have, are here.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Sqlite = Microsoft.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbDataReader
        Inherits DbDataReader

        Private ReadOnly _interno As Sqlite.SqliteDataReader
        Private ReadOnly _comando As Sqlite.SqliteCommand
        Private _tipos As Type()

        Friend Sub New(interno As Sqlite.SqliteDataReader, comando As Sqlite.SqliteCommand)
            _interno = interno
            _comando = comando
        End Sub

        ''' <summary>
        ''' The Access type of each column that comes from a table column with a declared type; Nothing where
        ''' each value keeps SQLite's own type (expressions, undeclared columns), which may differ row by row.
        ''' </summary>
        Private Function Tipos() As Type()
            If _tipos IsNot Nothing Then Return _tipos
            Dim resultado(_interno.FieldCount - 1) As Type
            Dim declarados As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
            Dim esquema = _interno.GetSchemaTable()
            For i = 0 To resultado.Length - 1
                Dim tabla = esquema.Rows(i)("BaseTableName").ToString()
                If tabla = "" Then Continue For
                If Not declarados.ContainsKey(tabla) Then declarados(tabla) = TiposDeclarados(tabla)
                Dim tipo As String = Nothing
                If declarados(tabla).TryGetValue(esquema.Rows(i)("BaseColumnName").ToString(), tipo) Then resultado(i) = TipoAccess(tipo)
            Next
            _tipos = resultado
            Return resultado
        End Function

        Private Function TiposDeclarados(tabla As String) As Dictionary(Of String, String)
            Dim tipos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Using comando = _comando.Connection.CreateCommand()
                comando.CommandText = "SELECT name, type FROM pragma_table_info(@t)"
                comando.Parameters.AddWithValue("@t", tabla)
                Using lector = comando.ExecuteReader()
                    While lector.Read()
                        tipos(lector.GetString(0)) = lector.GetString(1)
                    End While
                End Using
            End Using
            Return tipos
        End Function

        ''' <summary>The .NET type Access reads for a declared column type; Nothing for none.</summary>
        Private Shared Function TipoAccess(declarado As String) As Type
            Dim t = declarado.ToUpperInvariant()
            If t = "" Then Return Nothing
            If Regex.IsMatch(t, "CHAR|TEXT|CLOB|MEMO|STRING") Then Return GetType(String)
            If Regex.IsMatch(t, "BLOB|BINARY|IMAGE|OLEOBJECT") Then Return GetType(Byte())
            If Regex.IsMatch(t, "DATE|TIME") Then Return GetType(Date)
            If Regex.IsMatch(t, "BIT|BOOL|YESNO|LOGICAL") Then Return GetType(Boolean)
            If t.Contains("BIGINT") Then Return GetType(Long)
            ' SMALLINT and TINYINT also land here as Integer, where Access reads a SMALLINT as
            ' Short and a TINYINT as Byte. BYTE and SHORT match no pattern and keep SQLite's own
            ' type.
            If Regex.IsMatch(t, "INT|LONG|COUNTER|AUTOINCREMENT") Then Return GetType(Integer)
            If Regex.IsMatch(t, "DEC|NUMERIC|CURRENCY|MONEY") Then Return GetType(Decimal)
            If Regex.IsMatch(t, "REAL|FLOA|DOUB|NUMBER|SINGLE") Then Return GetType(Double)
            Return Nothing
        End Function

        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            ' Columns without a declared type report Object, where the provider reports the type
            ' of the value it computes.
            Return If(Tipos()(ordinal), GetType(Object))
        End Function

        Public Overrides Function GetValue(ordinal As Integer) As Object
            Dim valor = _interno.GetValue(ordinal)
            Dim tipo = Tipos()(ordinal)
            If tipo Is Nothing OrElse TypeOf valor Is DBNull OrElse tipo.IsInstanceOfType(valor) OrElse TypeOf valor Is Byte() Then Return valor
            Return Convert.ChangeType(valor, tipo, CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetValues(values As Object()) As Integer
            Dim n = Math.Min(values.Length, FieldCount)
            For i = 0 To n - 1
                values(i) = GetValue(i)
            Next
            Return n
        End Function

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        Public Overrides Function Read() As Boolean
            Return _interno.Read()
        End Function

        Public Overrides Function NextResult() As Boolean
            _tipos = Nothing
            Return _interno.NextResult()
        End Function

        Public Overrides Sub Close()
            _interno.Dispose()
            _comando.Dispose()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides Function GetSchemaTable() As DataTable
            ' SQLite's schema table is returned as it stands, so its DataType and other columns
            ' describe SQLite's view of each column, not the Access types that GetValue yields.
            Return _interno.GetSchemaTable()
        End Function

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return _interno.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return _interno.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return _interno.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return _interno.RecordsAffected
            End Get
        End Property

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides Function GetName(ordinal As Integer) As String
            Return _interno.GetName(ordinal)
        End Function

        Public Overrides Function GetOrdinal(name As String) As Integer
            Return _interno.GetOrdinal(name)
        End Function

        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            ' Gives SQLite's declared type name, where the provider gives OLE DB names beginning
            ' with DBTYPE_.
            Return _interno.GetDataTypeName(ordinal)
        End Function

        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return _interno.IsDBNull(ordinal)
        End Function

        ''' <summary>
        ''' The typed getters below that go through GetValue convert with Convert and the invariant
        ''' culture. So GetInt32 on a value of 2.0 returns 2, where the provider performs no
        ''' conversion and throws InvalidCastException for a value of another type.
        ''' </summary>
        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return Convert.ToBoolean(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return Convert.ToByte(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer As Byte(), bufferOffset As Integer, length As Integer) As Long
            Return _interno.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return Convert.ToChar(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer As Char(), bufferOffset As Integer, length As Integer) As Long
            Return _interno.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return Convert.ToDateTime(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return Convert.ToDecimal(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return Convert.ToDouble(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return Convert.ToSingle(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return _interno.GetGuid(ordinal)
        End Function

        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return Convert.ToInt16(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return Convert.ToInt32(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return Convert.ToInt64(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetString(ordinal As Integer) As String
            Return Convert.ToString(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function
    End Class

End Namespace
