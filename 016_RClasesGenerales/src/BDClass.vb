' Opens an Access database file through a single OLE DB connection and reads its tables. After
' AbrirConexion, ObtenerTabla fills a DataTable with a whole table, and Obtener_NumReg or
' Obtener_NumRegNew store a row count that NumReg returns. CrearColumnas builds an empty DataTable
' with the table's schema and leaves a reader open, so ObtenerRegistro can then copy rows one at a
' time. The command, adapter, dataset and reader are shared fields, so each query first closes any
' reader that is still open. CerrarConexion disposes these objects and recreates them, so
' AbrirConexion can be called again afterwards.
Imports System
Imports System.Collections
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class BDClass
    Dim OConn As New OleDbConnection
    Dim OCmd As New OleDbCommand
    Dim ODa As New OleDbDataAdapter
    Dim ODs As New DataSet
    Dim ODr As OleDbDataReader
    Public miDataTable As DataTable
    Dim mvar_Nfilas As Integer

    Public Sub AbrirConexion(ByVal RutaNombreArchivoAccess As String)
        ' The file path is appended directly as the Data Source, so it must not contain a
        ' semicolon.
        OConn = New OleDbConnection( _
        "Provider=Microsoft.ACE.OLEDB.12.0;User ID=Admin;Data Source=" & RutaNombreArchivoAccess)
        OConn.Open()
    End Sub
    Public Sub CerrarConexion()
        CerrarLector()
        OCmd.Dispose()
        OConn.Dispose()
        ODa.Dispose()
        ODs.Dispose()
        OConn.Close()

        ' These are replaced with new objects so later calls after a reopen do not use the ones
        ' disposed above.
        OCmd = New OleDbCommand
        OConn = Nothing
        ODa = New OleDbDataAdapter
        ODs = New DataSet
    End Sub
    Public Sub ObtenerTabla(ByVal NombreTablaAcceess As String, ByRef TablaCartera As DataTable)
        CerrarLector()
        OCmd.CommandText = "SELECT * FROM " & NombreTablaAcceess
        OCmd.Connection = OConn
        ODa.SelectCommand = OCmd
        ' Fill adds rows to an existing table of the same name, so the old rows are cleared first.
        ' The returned DataTable is the one cached in ODs, and the next call for that name reuses
        ' it.
        If ODs.Tables.Contains(NombreTablaAcceess) Then ODs.Tables(NombreTablaAcceess).Clear()
        ODa.Fill(ODs, NombreTablaAcceess)
        TablaCartera = ODs.Tables(NombreTablaAcceess)
    End Sub
    Public Sub Obtener_NumReg(ByVal NombreTablaAcceess As String)
        Dim Query As String = "SELECT * FROM " & NombreTablaAcceess
        OCmd = New OleDbCommand(Query, OConn)
        CerrarLector()
        ' Each row read adds one to mvar_Nfilas, which keeps whatever value it already held.
        ODr = OCmd.ExecuteReader()
        While ODr.Read
            mvar_Nfilas += 1
        End While
        ODr.Close()
    End Sub
    Public Sub Obtener_NumRegNew(ByVal NombreTablaAcceess As String)
        Dim Query As String = "SELECT COUNT(*) FROM " & NombreTablaAcceess
        OCmd = New OleDbCommand(Query, OConn)
        CerrarLector()
        ' COUNT(*) returns one scalar, and this replaces the stored count rather than adding to
        ' it.
        mvar_Nfilas = CInt(OCmd.ExecuteScalar.ToString)
    End Sub
    Private Sub CerrarLector()
        If ODr IsNot Nothing AndAlso Not ODr.IsClosed Then ODr.Close()
    End Sub
    Public ReadOnly Property NumReg() As Integer
        Get
            NumReg = mvar_Nfilas
        End Get
    End Property

    Public Sub CrearColumnas(ByVal NombreTablaAcceess As String)
        Dim Column As DataColumn
        Dim I As Integer

        miDataTable = New DataTable(NombreTablaAcceess)
        Dim Query As String = "SELECT * FROM " & NombreTablaAcceess
        OCmd = New OleDbCommand(Query, OConn)
        CerrarLector()
        ' The reader stays open after this method returns so ObtenerRegistro can read rows from
        ' it. CerrarLector closes it at the next query.
        ODr = OCmd.ExecuteReader()

        With ODr
            For I = 0 To .FieldCount - 1
                Column = New DataColumn()
                Column.DataType = .GetFieldType(I)
                Column.ColumnName = .GetName(I)
                Column.AutoIncrement = False
                ' The captions are positional, for example "Parent0" and "Parent1".
                Column.Caption = "Parent" & I
                Column.ReadOnly = False
                Column.Unique = False
                miDataTable.Columns.Add(Column)
            Next
        End With
        Column = Nothing
    End Sub
    Public Sub ObtieneEncabezados(ByVal NombreTablaAcceess As String, ByRef Encabezados As DataColumnCollection)
        CrearColumnas(NombreTablaAcceess)
        Encabezados = miDataTable.Columns
    End Sub
    Public Sub ObtieneEncabezados(ByVal NombreTablaAcceess As String, ByRef Encabezados As ArrayList)
        Dim mvarColumnas As Integer
        Encabezados = New ArrayList
        CrearColumnas(NombreTablaAcceess)
        mvarColumnas = miDataTable.Columns.Count
        ' The loop counts from 1, so column I - 1 is read, covering indexes 0 to Count - 1.
        For I As Integer = 1 To mvarColumnas
            Encabezados.Add(miDataTable.Columns(I - 1).ColumnName.ToString)
        Next I
    End Sub
    ''' <summary>
    ''' This copies at most one row, the next one from the reader CrearColumnas left open. DRow
    ''' needs at least FieldCount columns, for example a row from miDataTable.NewRow(). If no rows
    ''' remain, DRow is left unchanged.
    ''' </summary>
    Public Sub ObtenerRegistro(ByRef DRow As DataRow)
        Dim I As Integer
        While ODr.Read()
            For I = 0 To ODr.FieldCount - 1
                DRow(I) = ODr(I)
            Next
            Exit While
        End While
    End Sub
End Class
