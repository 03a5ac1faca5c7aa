' Part of the stand-in for the Access / Excel OLE DB provider (ACE), which these machines lack: a workbook in
' the Office Open XML format (.xlsx, a zip package), as programs write it with other tools, is read into an
' in-memory SQLite database laid out as the stand-in's own workbooks are: one table a sheet, its column names
' the cells of row 1 (the column letters where that cell is empty or repeats an earlier name), its rows in
' rowid order the sheet's rows 2, 3, ... up to the last one written. Numbers stay numbers, other cells text.
' Such a workbook is read, not written: the database refuses writes.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports Sqlite = Microsoft.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend NotInheritable Class LibroOpenXml

        Private Const Hoja = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Private Const Relacion = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Private Const Paquete = "http://schemas.openxmlformats.org/package/2006/relationships"

        Private Sub New()
        End Sub

        ''' <summary>True when the file begins as a zip package does.</summary>
        Public Shared Function EsPaquete(ruta As String) As Boolean
            Dim cabecera(3) As Byte
            Using archivo = File.OpenRead(ruta)
                If archivo.Read(cabecera, 0, 4) < 4 Then Return False
            End Using
            Return cabecera(0) = &H50 AndAlso cabecera(1) = &H4B AndAlso cabecera(2) = 3 AndAlso cabecera(3) = 4
        End Function

        ''' <summary>An open in-memory database with the workbook's sheets.</summary>
        Public Shared Function Abrir(ruta As String) As Sqlite.SqliteConnection
            Dim conexion As New Sqlite.SqliteConnection("Data Source=:memory:")
            conexion.Open()
            Using zip As New ZipArchive(File.OpenRead(ruta), ZipArchiveMode.Read)
                Dim textos = TextosCompartidos(zip)
                Dim libro = Documento(zip, "xl/workbook.xml")
                Dim destinos As New Dictionary(Of String, String)
                For Each r As XmlElement In Documento(zip, "xl/_rels/workbook.xml.rels").GetElementsByTagName("Relationship", Paquete)
                    Dim destino = r.GetAttribute("Target")
                    destinos(r.GetAttribute("Id")) = If(destino.StartsWith("/"), destino.Substring(1), "xl/" & destino)
                Next
                For Each h As XmlElement In libro.GetElementsByTagName("sheet", Hoja)
                    Dim celdas = LeeCeldas(Documento(zip, destinos(h.GetAttributeNode("id", Relacion).Value)), textos)
                    Crea(conexion, h.GetAttribute("name"), celdas)
                Next
            End Using
            Using comando = conexion.CreateCommand()
                comando.CommandText = "PRAGMA query_only = ON"
                comando.ExecuteNonQuery()
            End Using
            Return conexion
        End Function

        Private Shared Function Documento(zip As ZipArchive, nombre As String) As XmlDocument
            Dim doc As New XmlDocument()
            Dim entrada = zip.GetEntry(nombre)
            If entrada Is Nothing Then Return doc
            Using flujo = entrada.Open()
                doc.Load(flujo)
            End Using
            Return doc
        End Function

        Private Shared Function TextosCompartidos(zip As ZipArchive) As List(Of String)
            Dim textos As New List(Of String)
            For Each si As XmlElement In Documento(zip, "xl/sharedStrings.xml").GetElementsByTagName("si", Hoja)
                Dim texto = ""
                For Each t As XmlElement In si.GetElementsByTagName("t", Hoja)
                    If t.ParentNode.LocalName <> "rPh" Then texto &= t.InnerText
                Next
                textos.Add(texto)
            Next
            Return textos
        End Function

        ''' <summary>The written cells of a sheet by (row, column), both from 1.</summary>
        Private Shared Function LeeCeldas(hojaXml As XmlDocument, textos As List(Of String)) As Dictionary(Of (Integer, Integer), Object)
            Dim resultado As New Dictionary(Of (Integer, Integer), Object)
            Dim fila = 0
            For Each r As XmlElement In hojaXml.GetElementsByTagName("row", Hoja)
                fila = If(r.HasAttribute("r"), CInt(r.GetAttribute("r")), fila + 1)
                Dim columna = 0
                For Each c As XmlElement In r.GetElementsByTagName("c", Hoja)
                    columna = If(c.HasAttribute("r"), NumeroColumna(c.GetAttribute("r")), columna + 1)
                    Dim v = c.GetElementsByTagName("v", Hoja)
                    Dim valor As String = If(v.Count > 0, v(0).InnerText, Nothing)
                    Select Case c.GetAttribute("t")
                        Case "s"
                            If valor IsNot Nothing Then resultado((fila, columna)) = textos(CInt(valor))
                        Case "inlineStr"
                            resultado((fila, columna)) = c.InnerText
                        Case "", "n"
                            If valor IsNot Nothing Then resultado((fila, columna)) = Double.Parse(valor, CultureInfo.InvariantCulture)
                        Case Else
                            If valor IsNot Nothing Then resultado((fila, columna)) = valor
                    End Select
                Next
            Next
            Return resultado
        End Function

        Private Shared Function NumeroColumna(referencia As String) As Integer
            Dim k = 0
            For Each letra In referencia.ToUpperInvariant()
                If letra < "A"c OrElse letra > "Z"c Then Exit For
                k = k * 26 + (AscW(letra) - AscW("A"c) + 1)
            Next
            Return k
        End Function

        Private Shared Function Letras(columna As Integer) As String
            Dim texto = ""
            While columna > 0
                texto = ChrW(AscW("A"c) + (columna - 1) Mod 26) & texto
                columna = (columna - 1) \ 26
            End While
            Return texto
        End Function

        ''' <summary>The sheet's table: row 1 names the columns, the other rows are its rows in order.</summary>
        Private Shared Sub Crea(conexion As Sqlite.SqliteConnection, nombre As String, celdas As Dictionary(Of (Integer, Integer), Object))
            Dim filas = 1, columnas = 1
            For Each k In celdas.Keys
                filas = Math.Max(filas, k.Item1)
                columnas = Math.Max(columnas, k.Item2)
            Next
            Dim nombres As New List(Of String)
            Dim usados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For j = 1 To columnas
                Dim cabecera As Object = Nothing
                Dim texto = If(celdas.TryGetValue((1, j), cabecera), Convert.ToString(cabecera, CultureInfo.InvariantCulture).Trim(), "")
                If texto = "" OrElse usados.Contains(texto) Then texto = Letras(j)
                While usados.Contains(texto)
                    texto &= "_"
                End While
                usados.Add(texto)
                nombres.Add(TraductorSql.Identificador(texto))
            Next
            Using comando = conexion.CreateCommand()
                comando.CommandText = "CREATE TABLE " & TraductorSql.Identificador(nombre) & " (" & String.Join(", ", nombres) & ")"
                comando.ExecuteNonQuery()
                Dim marcas As New List(Of String)
                For j = 1 To columnas
                    marcas.Add("@c" & j)
                Next
                comando.CommandText = "INSERT INTO " & TraductorSql.Identificador(nombre) & " VALUES (" & String.Join(", ", marcas) & ")"
                For i = 2 To filas
                    comando.Parameters.Clear()
                    For j = 1 To columnas
                        Dim valor As Object = Nothing
                        comando.Parameters.AddWithValue("@c" & j, If(celdas.TryGetValue((i, j), valor), valor, DBNull.Value))
                    Next
                    comando.ExecuteNonQuery()
                Next
            End Using
        End Sub
    End Class

End Namespace
