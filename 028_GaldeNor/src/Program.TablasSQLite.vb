' Reads a SQLite portfolio file into ADO.NET tables in two stages. First,
' getCollectiveSchemeSQLite builds an empty DataSet whose three tables take their columns and .NET
' types from a one-row query of each SQLite table. Then fillTableSQLite copies rows into tables
' shaped that way, either straight into the DataSet or into a copy that it returns. Both fill
' overloads copy values by column position, so the SQLite result must list its columns in the same
' order as the DataSet table. CrearTablaDReader does the same column-and-row copy for an OLE DB
' reader, taking its types from the reader itself.
Imports System.Data.OleDb
Imports Conexion_DB
Imports CsvHelper
Imports CsvHelper.Configuration
Imports Serilog
Imports System.Text.Json
Imports DocumentFormat.OpenXml.Office2016.Drawing.Command
Imports NetTopologySuite
Imports NetTopologySuite.IO.ShapeFile

Imports DocumentFormat.OpenXml.Spreadsheet
Imports Microsoft.Win32
Imports Microsoft.Data.Sqlite
Imports System.Drawing.Drawing2D
Imports ICSharpCode.SharpZipLib.Checksum
Imports NetTopologySuite.IO

Partial Module Program

    ''' <summary>
    ''' Builds the schema-only DataSet "Cartera" that fillTableSQLite expects. The three tables are
    ''' added to the DataSet only after all three schemas have been read, so on any failure the
    ''' caller gets an exception and no partial DataSet.
    ''' </summary>
    Public Function getCollectiveSchemeSQLite(ByVal RutaNombreArchivoSQLite As String) As DataSet
        Dim myDataSet As New DataSet("Cartera")
        Dim myRRC1 As New DataTable("RRC1")
        Dim myDG As New DataTable("TB_DatosGeneralesCartera")
        Dim myTB_Capas As New DataTable("TB_Capas")

        Try

            Using sqlConnection = New SqliteConnection($"DataSource={RutaNombreArchivoSQLite}")
                ' Initializes the native SQLite provider before the connection opens; each SQLite
                ' method here makes this call again.
                SQLitePCL.Batteries.Init()
                sqlConnection.Open()


                Dim sqlCommand = sqlConnection.CreateCommand()
                ' LIMIT 1 keeps the read small, because only the reader's schema table is used and
                ' never the row itself.
                sqlCommand.CommandText = $"SELECT * FROM '{"RRC1"}' LIMIT 1"

                Using r = sqlCommand.ExecuteReader()
                    Dim output = New System.Text.StringBuilder()
                    Dim schemaTable As DataTable = r.GetSchemaTable
                    For Each row As DataRow In schemaTable.Rows
                        ' RRC1 keeps the type the reader reports, whose name, such as
                        ' "System.Int64", is turned back into a Type with Type.GetType.
                        Dim ColumnName As String = row.Item("BaseColumnName").ToString
                        Dim ColumnType As String = row.Item("DataType").ToString

                        myRRC1.Columns.Add(New DataColumn(ColumnName, System.Type.GetType(ColumnType)))
                    Next

                End Using

                sqlCommand.CommandText = $"SELECT * FROM '{"TB_DatosGeneralesCartera"}' LIMIT 1"

                Using r = sqlCommand.ExecuteReader()
                    Dim output = New System.Text.StringBuilder()
                    Dim schemaTable As DataTable = r.GetSchemaTable
                    For Each row As DataRow In schemaTable.Rows
                        Dim ColumnName As String = row.Item("BaseColumnName").ToString
                        Dim ColumnType As String = row.Item("DataType").ToString
                        'SE HABILITA PARA OBTENER TIPOS NATIVOS DE SQLITE
                        Dim ColumnDataTypeName As String = row.Item("DataTypeName").ToString
                        ' Only the first word of the declared type, without its size, is used, so
                        ' "DOUBLE PRECISION" maps through "DOUBLE" and "VARCHAR(50)" through
                        ' "VARCHAR". Other declared types keep the type the reader reports.
                        Dim ColumnNativeType As String = ColumnDataTypeName.Split({" "c, "("c}, StringSplitOptions.None)(0)
                        ' Declared SQLite types replace the reported type. INTEGER becomes Int32
                        ' rather than the reported type, DOUBLE and REAL become Double, and
                        ' VARCHAR and TEXT become String. Any other declaration, such as NUMERIC,
                        ' keeps the reported type.
                        Select Case ColumnNativeType
                            Case "INTEGER"
                                ColumnType = "System.Int32"
                            Case "DOUBLE"
                                ColumnType = "System.Double"
                            Case "REAL"
                                ColumnType = "System.Double"
                            Case "VARCHAR"
                                ColumnType = "System.String"
                            Case "TEXT"
                                ColumnType = "System.String"
                        End Select

                        myDG.Columns.Add(New DataColumn(ColumnName, System.Type.GetType(ColumnType)))
                    Next

                End Using

                sqlCommand.CommandText = $"SELECT * FROM '{"TB_Capas"}' LIMIT 1"

                Using r = sqlCommand.ExecuteReader()
                    Dim output = New System.Text.StringBuilder()
                    Dim schemaTable As DataTable = r.GetSchemaTable
                    For Each row As DataRow In schemaTable.Rows
                        Dim ColumnName As String = row.Item("BaseColumnName").ToString
                        Dim ColumnType As String = row.Item("DataType").ToString
                        'SE HABILITA PARA OBTENER TIPOS NATIVOS DE SQLITE
                        Dim ColumnDataTypeName As String = row.Item("DataTypeName").ToString
                        Dim ColumnNativeType As String = ColumnDataTypeName.Split({" "c, "("c}, StringSplitOptions.None)(0)
                        ' Uses the same declared-type mapping as TB_DatosGeneralesCartera; the
                        ' column-name rules below run after it and so take precedence.
                        Select Case ColumnNativeType
                            Case "INTEGER"
                                ColumnType = "System.Int32"
                            Case "DOUBLE"
                                ColumnType = "System.Double"
                            Case "REAL"
                                ColumnType = "System.Double"
                            Case "VARCHAR"
                                ColumnType = "System.String"
                            Case "TEXT"
                                ColumnType = "System.String"
                        End Select

                        ' Names are compared in upper case, so "Coaseguro" and "COASEGURO" get the
                        ' same type.
                        Dim ColumnNameUpperCase As String = ColumnName.ToUpper

                        ' Column-name rules override the declared-type mapping. For example, a
                        ' COASEGURO column declared TEXT still becomes Double, and
                        ' A_O_CONSTRUCCION becomes Int32 whatever its declaration.
                        Select Case ColumnNameUpperCase
                            Case "FUE_REFORZADO"
                            Case "ESQUINA"
                            Case "COLUMNAS_CORTAS"
                            Case "SOBREPESO"
                            Case "HUNDIMIENTOS"
                            Case "FUE_REPARADO"
                                ColumnType = "System.Byte"
                            Case "GOLPETEO"
                            Case "IRRE_ELEVACION"
                                ColumnType = "System.Int32"
                            Case "A_O_CONSTRUCCION"
                                ColumnType = "System.Int32"
                            Case "DA_OS_PREVIOS"
                                ColumnType = "System.Byte"
                            Case "A_O_REFUERZO"
                                ColumnType = "System.Int32"
                            Case "SOBREELEVACION_DESPLANTE"
                                ColumnType = "System.Double"
                            Case "RETENCION"
                                ColumnType = "System.Double"
                            Case "COASEGURO"
                                ColumnType = "System.Double"
                            Case "LIMITEMAXIMO"
                                ColumnType = "System.Double"
                        End Select

                        ' If the table already has a column with this name, Columns.Add throws,
                        ' which ends the whole schema read.
                        myTB_Capas.Columns.Add(New DataColumn(ColumnName, System.Type.GetType(ColumnType)))
                    Next

                End Using

            End Using

            myDataSet.Tables.Add(myRRC1)
            myDataSet.Tables.Add(myDG)
            myDataSet.Tables.Add(myTB_Capas)

        Catch ex As Exception
            ' The log entry and the rethrown exception carry only the message, so callers do not
            ' receive the original exception type or stack trace.
            ErrorLog($"getSchemeSQLite - {ex.Message}")
            Throw New Exception(ex.Message)
        End Try
        Return myDataSet
    End Function

    ''' <summary>
    ''' Reads every row of NombreTabla into ds.Tables(NombreTabla), which must already exist with
    ''' columns, for example from getCollectiveSchemeSQLite. The returned table is a new, empty one
    ''' with the same name; the rows are stored only in ds.
    ''' </summary>
    Public Function fillTableSQLite(ByVal RutaNombreArchivoSQLite As String, ByVal NombreTabla As String, ByVal ds As DataSet) As DataTable
        Dim myDataTable As DataTable = New DataTable(NombreTabla)
        Dim consecutivo As Integer
        Try

            Using sqlConnection = New SqliteConnection($"DataSource={RutaNombreArchivoSQLite}")
                SQLitePCL.Batteries.Init()
                sqlConnection.Open()

                Dim sqlCommand = sqlConnection.CreateCommand()
                ' The table name is quoted as an identifier and any double quote inside it is
                ' doubled, so a name like My"Tab becomes "My""Tab".
                sqlCommand.CommandText = $"SELECT * FROM ""{NombreTabla.Replace("""", """""")}"""
                consecutivo = 0
                Using r = sqlCommand.ExecuteReader()
                    Dim schemaTable As DataTable = r.GetSchemaTable
                    ' The outer loop walks the schema rows, but its first pass runs the inner
                    ' While until the reader is exhausted. Later passes therefore find no rows,
                    ' and each record is added once.
                    For Each row As DataRow In schemaTable.Rows
                        While r.Read
                            Dim drow As DataRow = ds.Tables(NombreTabla).NewRow
                            ' Values are copied by position: DataSet column k receives reader
                            ' column k. The SQLite table therefore needs at least as many columns
                            ' as the DataSet table, in the same order.
                            For column As Integer = 0 To ds.Tables(NombreTabla).Columns.Count - 1
                                If ds.Tables(NombreTabla).Columns(column).ColumnName = "FECHA_INICIO" Or ds.Tables(NombreTabla).Columns(column).ColumnName = "FECHA_FIN" Then
                                    ' NULL or empty start or end dates are stored as DBNull, so
                                    ' they are treated as missing rather than as empty text.
                                    If r.IsDBNull(column) OrElse String.IsNullOrEmpty(CStr(r.GetFieldValue(Of Object)(column))) Then
                                        drow(column) = DBNull.Value
                                    Else
                                        drow(column) = r.GetFieldValue(Of Object)(column)
                                    End If
                                Else
                                    drow(column) = r.GetFieldValue(Of Object)(column)
                                End If
                            Next
                            ds.Tables(NombreTabla).Rows.Add(drow)
                            ' consecutivo counts the rows added and is logged after the reader
                            ' closes.
                            consecutivo += 1
                        End While
                    Next
                End Using
                WriteLog($"'{NombreTabla}' records: {consecutivo}")
            End Using
        Catch ex As Exception
            ErrorLog($"getSchemeSQLite - {ex.Message}")
            Throw New Exception(ex.Message)
        End Try
        Return myDataTable
    End Function
    ''' <summary>
    ''' Runs the caller's complete query sqlStr and returns its rows in a new table that copies the
    ''' column names and types of ds.Tables(NombreTabla). ds itself is left unchanged, and no row
    ''' count is logged.
    ''' </summary>
    Public Function fillTableSQLite(ByVal RutaNombreArchivoSQLite As String, ByVal NombreTabla As String, ByVal sqlStr As String, ByVal ds As DataSet) As DataTable
        Dim myDataTable As DataTable = New DataTable(NombreTabla)
        Dim consecutivo As Integer
        ' The copy is built before the query runs, so if ds has no table named NombreTabla the
        ' failure happens outside the Try and is not logged.
        For Each columna As DataColumn In ds.Tables(NombreTabla).Columns
            myDataTable.Columns.Add(columna.ColumnName, columna.DataType)
        Next
        Try

            Using sqlConnection = New SqliteConnection($"DataSource={RutaNombreArchivoSQLite}")
                SQLitePCL.Batteries.Init()
                sqlConnection.Open()

                Dim sqlCommand = sqlConnection.CreateCommand()
                ' sqlStr must select its columns in the order of the template table, since the
                ' loop below fills by position. Extra trailing columns in the query are ignored
                ' because the loop stops at the template's column count.
                sqlCommand.CommandText = sqlStr
                consecutivo = 0
                Using r = sqlCommand.ExecuteReader()
                    Dim schemaTable As DataTable = r.GetSchemaTable
                    For Each row As DataRow In schemaTable.Rows
                        While r.Read
                            Dim drow As DataRow = myDataTable.NewRow
                            For column As Integer = 0 To myDataTable.Columns.Count - 1
                                ' Follows the same date rule as the other overload: NULL or empty
                                ' FECHA_INICIO and FECHA_FIN values become DBNull.
                                If myDataTable.Columns(column).ColumnName = "FECHA_INICIO" Or myDataTable.Columns(column).ColumnName = "FECHA_FIN" Then
                                    If r.IsDBNull(column) OrElse String.IsNullOrEmpty(CStr(r.GetFieldValue(Of Object)(column))) Then
                                        drow(column) = DBNull.Value
                                    Else
                                        drow(column) = r.GetFieldValue(Of Object)(column)
                                    End If
                                Else
                                    drow(column) = r.GetFieldValue(Of Object)(column)
                                End If
                            Next
                            myDataTable.Rows.Add(drow)
                            consecutivo += 1
                        End While
                    Next
                End Using
            End Using
        Catch ex As Exception
            ErrorLog($"getSchemeSQLite - {ex.Message}")
            Throw New Exception(ex.Message)
        End Try
        Return myDataTable
    End Function


    ''' <summary>
    ''' Copies every record an open OleDbDataReader still has to return into a new DataTable named
    ''' NombreTabla. The reader is read to its end but not closed here, so the caller remains its
    ''' owner.
    ''' </summary>
    Public Function CrearTablaDReader(ByVal ODReader As OleDbDataReader, ByVal NombreTabla As String) As DataTable


        Dim DataTable As New DataTable(NombreTabla)
        Dim column As DataColumn
        Dim i, row As Integer
        With ODReader
            ' create the columns

            For i = 0 To .FieldCount - 1


                column = New DataColumn
                ' Column types and names come straight from the reader, so no mapping is applied.
                ' Caption is "Parent" plus the ordinal, for example "Parent0" for the first field.
                column.DataType = .GetFieldType(i)
                column.ColumnName = .GetName(i)
                column.AutoIncrement = False
                column.Caption = "Parent" & i
                column.ReadOnly = False
                column.Unique = False

                ' add it to the columns collection
                DataTable.Columns.Add(column)

            Next


            ' create the rows
            Dim NewRow As DataRow


            ' Each record is copied field by field by ordinal, and the loop variable row counts
            ' fields, not records. A DBNull field is copied as DBNull.
            While .Read
                NewRow = DataTable.NewRow

                For row = 0 To .FieldCount - 1
                    NewRow(row) = .Item(row)
                Next
                DataTable.Rows.Add(NewRow)
            End While
        End With
        Return DataTable
    End Function

End Module
