' Stand-in for Microsoft.Office.Interop.Excel: Excel automation, which these machines lack. Only the members
' that CResEvaluacion.ArchivoCNSFExcel.vb calls are here: open a workbook, take a sheet, set the font colour and weight of
' a cell, save, close and quit. A workbook is the file that the OLE DB stand-in (stubs/OleDb) reads as one:
' a SQLite database with one table per sheet, sheet n being the n-th table. Fonts have no place in that
' layout, so Save writes them to the table "_Fuentes" (sheet, cell, ColorIndex, Bold) of the same file.
Imports System.Collections.Generic
Imports Microsoft.Data.Sqlite

Namespace Microsoft.Office.Interop.Excel

    Public Class Application
        Private ReadOnly _libros As New Workbooks(Me)

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return _libros
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return _libros.Activo
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        Public Sub Quit()
            _libros.CerrarTodos()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly _lista As New List(Of Workbook)
        Friend Activo As Workbook

        Friend Sub New(app As Application)
        End Sub

        Public Function Open(Filename As String) As Workbook
            Dim libro As New Workbook(Me, Filename)
            _lista.Add(libro)
            If Activo Is Nothing Then Activo = libro
            Return libro
        End Function

        ''' <summary>The workbooks in the order opened, from 1.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                Return _lista(CInt(Index) - 1)
            End Get
        End Property

        Friend Sub Quitar(libro As Workbook)
            _lista.Remove(libro)
            If Activo Is libro Then Activo = If(_lista.Count > 0, _lista(0), Nothing)
        End Sub

        Friend Sub CerrarTodos()
            For Each libro In _lista.ToArray()
                libro.Close()
            Next
        End Sub
    End Class

    Public Class Workbook
        Private ReadOnly _libros As Workbooks
        Private ReadOnly _archivo As String
        Private ReadOnly _hojas As New List(Of Worksheet)

        Friend Sub New(libros As Workbooks, archivo As String)
            _libros = libros
            _archivo = archivo
            Using con = Abrir()
                Dim cmd = con.CreateCommand()
                cmd.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' AND name <> '_Fuentes' ORDER BY rowid"
                Using lector = cmd.ExecuteReader()
                    While lector.Read()
                        _hojas.Add(New Worksheet(lector.GetString(0)))
                    End While
                End Using
            End Using
        End Sub

        Private Function Abrir() As SqliteConnection
            Dim con As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = _archivo, .Pooling = False}.ToString())
            con.Open()
            Return con
        End Function

        Public Sub Activate()
            _libros.Activo = Me
        End Sub

        ''' <summary>The sheets in the workbook's order, from 1.</summary>
        Public ReadOnly Property Worksheets(Index As Object) As Worksheet
            Get
                Return _hojas(CInt(Index) - 1)
            End Get
        End Property

        Public Sub Save()
            Using con = Abrir()
                Dim cmd = con.CreateCommand()
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS _Fuentes (Hoja TEXT, Celda TEXT, ColorIndex INTEGER, Bold INTEGER, PRIMARY KEY (Hoja, Celda))"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "INSERT OR REPLACE INTO _Fuentes (Hoja, Celda, ColorIndex, Bold) VALUES ($hoja, $celda, $color, $negrita)"
                For Each hoja In _hojas
                    For Each rango In hoja.Rangos.Values
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("$hoja", hoja.Name)
                        cmd.Parameters.AddWithValue("$celda", rango.Celda)
                        cmd.Parameters.AddWithValue("$color", rango.Font.ColorIndex)
                        cmd.Parameters.AddWithValue("$negrita", If(rango.Font.Bold, 1, 0))
                        cmd.ExecuteNonQuery()
                    Next
                Next
            End Using
        End Sub

        ''' <summary>Closes without saving what Save has not written.</summary>
        Public Sub Close()
            _libros.Quitar(Me)
        End Sub
    End Class

    Public Class Worksheet
        Public ReadOnly Name As String
        Friend ReadOnly Rangos As New Dictionary(Of String, Range)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(nombre As String)
            Name = nombre
        End Sub

        ''' <summary>One cell named as "C9".</summary>
        Public ReadOnly Property Range(Cell1 As Object) As Range
            Get
                Dim celda = CStr(Cell1).Trim().ToUpperInvariant()
                Dim r As Range = Nothing
                If Not Rangos.TryGetValue(celda, r) Then
                    r = New Range(celda)
                    Rangos.Add(celda, r)
                End If
                Return r
            End Get
        End Property
    End Class

    Public Class Range
        Public ReadOnly Celda As String
        Public ReadOnly Font As New Font()

        Friend Sub New(celda As String)
            Me.Celda = celda
        End Sub
    End Class

    Public Class Font
        Public Property ColorIndex As Object = 1
        Public Property Bold As Object = False
    End Class

End Namespace
