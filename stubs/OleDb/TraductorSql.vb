' Part of the stand-in for the Access / Excel OLE DB provider (ACE), which these machines lack: turns the
' Access SQL that the project's files send into SQLite's, for what SQLite lacks or reads otherwise:
' "text" literals, #date# literals, ? and @name markers (bound by position), [name]]s] identifiers,
' SELECT TOP n, SELECT ... INTO table, and workbook sheets [Sheet$] and cell ranges [Sheet$C3:D4]
' (in a range, F1, F2, ... name its columns, as with HDR=NO).
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Friend NotInheritable Class TraductorSql

        Public ReadOnly Sql As String
        Public ReadOnly NumParametros As Integer

        Private Sub New(sql As String, numParametros As Integer)
            Me.Sql = sql
            Me.NumParametros = numParametros
        End Sub

        Public Shared Function Identificador(nombre As String) As String
            Return """" & nombre.Replace("""", """""") & """"
        End Function

        ''' <summary>columnasDe(hoja) gives a sheet's column names, needed by cell ranges.</summary>
        Public Shared Function Traducir(texto As String, columnasDe As Func(Of String, List(Of String))) As TraductorSql
            Dim sb As New StringBuilder()
            Dim n = 0
            Dim esUpdate = Regex.IsMatch(texto, "^\s*UPDATE\b", RegexOptions.IgnoreCase)
            Dim rangoUpdate As Rango = Nothing
            Dim columnasUpdate As List(Of String) = Nothing
            Dim i = 0
            While i < texto.Length
                Dim c = texto(i)
                Dim j As Integer
                Select Case c
                    Case "'"c
                        j = FinDeCita(texto, i, "'"c)
                        sb.Append(texto, i, j - i)
                    Case """"c
                        j = FinDeCita(texto, i, """"c)
                        Dim contenido = texto.Substring(i + 1, j - i - 2).Replace("""""", """")
                        sb.Append("'"c).Append(contenido.Replace("'", "''")).Append("'"c)
                    Case "["c
                        j = i + 1
                        Do
                            j = texto.IndexOf("]"c, j)
                            If j < 0 Then Throw New OleDbException("Syntax error: missing ] in the query.", Nothing)
                            If j + 1 < texto.Length AndAlso texto(j + 1) = "]"c Then j += 2 Else Exit Do
                        Loop
                        Dim nombre = texto.Substring(i + 1, j - i - 1).Replace("]]", "]")
                        j += 1
                        Dim signo = nombre.LastIndexOf("$"c)
                        If signo < 0 OrElse signo = nombre.Length - 1 Then
                            sb.Append(Identificador(If(signo < 0, nombre, nombre.Substring(0, signo))))
                        Else
                            Dim r = New Rango(nombre.Substring(0, signo), nombre.Substring(signo + 1))
                            Dim columnas = columnasDe(r.Hoja)
                            If r.Col2 > columnas.Count Then Throw New OleDbException("The range " & nombre & " lies outside the sheet.", Nothing)
                            If esUpdate Then
                                rangoUpdate = r
                                columnasUpdate = columnas
                                sb.Append(Identificador(r.Hoja))
                            Else
                                sb.Append("(SELECT ")
                                For k = r.Col1 To r.Col2
                                    If k > r.Col1 Then sb.Append(", ")
                                    sb.Append(Identificador(columnas(k - 1))).Append(" AS F").Append(k - r.Col1 + 1)
                                Next
                                sb.Append(" FROM ").Append(Identificador(r.Hoja)).Append(r.Filas()).Append(")")
                            End If
                        End If
                    Case "#"c
                        j = texto.IndexOf("#"c, i + 1)
                        Dim fecha As Date
                        If j < 0 OrElse Not Date.TryParse(texto.Substring(i + 1, j - i - 1), CultureInfo.InvariantCulture, DateTimeStyles.None, fecha) Then
                            Throw New OleDbException("Syntax error in date in query expression.", Nothing)
                        End If
                        j += 1
                        sb.Append("'").Append(fecha.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)).Append("'")
                    Case "?"c
                        j = i + 1
                        n += 1
                        sb.Append("@p").Append(n)
                    Case Else
                        If c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c Then
                            j = i + 1
                            While j < texto.Length AndAlso (Char.IsLetterOrDigit(texto(j)) OrElse texto(j) = "_"c)
                                j += 1
                            End While
                            Dim palabra = texto.Substring(i, j - i)
                            If c = "@"c Then
                                n += 1
                                sb.Append("@p").Append(n)
                            ElseIf rangoUpdate IsNot Nothing AndAlso Regex.IsMatch(palabra, "^F\d+$", RegexOptions.IgnoreCase) Then
                                Dim k = rangoUpdate.Col1 + CInt(palabra.Substring(1)) - 1
                                If k > rangoUpdate.Col2 Then Throw New OleDbException("No column " & palabra & " in the range.", Nothing)
                                sb.Append(Identificador(columnasUpdate(k - 1)))
                            Else
                                ' Words other than markers and range column names pass through
                                ' unchanged, so Access-only functions such as IIf or Nz reach
                                ' SQLite as written.
                                sb.Append(palabra)
                            End If
                        Else
                            j = i + 1
                            sb.Append(c)
                        End If
                End Select
                i = j
            End While

            Dim sql = sb.ToString().Trim().TrimEnd(";"c)
            Dim m = Regex.Match(sql, "^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            ' LIMIT stops at exactly n rows, whereas Access's TOP n also returns the rows tied
            ' with the last one in the ORDER BY.
            If m.Success Then sql = m.Groups(1).Value & sql.Substring(m.Length) & " LIMIT " & m.Groups(2).Value
            m = Regex.Match(sql, "^\s*SELECT\s+(.+?)\s+INTO\s+(""(?:[^""]|"""")*""|\w+)\s*FROM\b", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' SQLite's CREATE TABLE AS declares each new column only by its expression's affinity,
            ' not by the source column's declared type. A DATETIME column copied this way is
            ' declared NUM, so the reader later returns its stored value rather than a Date.
            If m.Success Then sql = "CREATE TABLE " & m.Groups(2).Value & " AS SELECT " & m.Groups(1).Value & " FROM" & sql.Substring(m.Length)
            If rangoUpdate IsNot Nothing Then
                ' A sheet has every row up to the last one written: missing rows are added empty first.
                Dim hoja = Identificador(rangoUpdate.Hoja)
                Dim ultima = rangoUpdate.Fila2 - 1
                sql = "WITH RECURSIVE n(i) AS (SELECT COUNT(*) FROM " & hoja & " UNION ALL SELECT i + 1 FROM n WHERE i < " & ultima & ") " &
                      "INSERT INTO " & hoja & " (rowid) SELECT NULL FROM n WHERE i < " & ultima & "; " &
                      sql & " WHERE rowid IN (SELECT rowid FROM " & hoja & rangoUpdate.Filas() & ")"
            End If
            Return New TraductorSql(sql, n)
        End Function

        ''' <summary>The index just past the quote that closes the one at inicio (a doubled quote stays inside).</summary>
        Private Shared Function FinDeCita(texto As String, inicio As Integer, comilla As Char) As Integer
            Dim j = inicio + 1
            Do
                j = texto.IndexOf(comilla, j)
                If j < 0 Then Throw New OleDbException("Syntax error: unclosed quote in the query.", Nothing)
                If j + 1 < texto.Length AndAlso texto(j + 1) = comilla Then j += 2 Else Return j + 1
            Loop
        End Function

        ''' <summary>A cell range such as C3:D4 of a sheet; row 1 is the column names, so data rows start at 2.</summary>
        Private NotInheritable Class Rango
            Public ReadOnly Hoja As String
            Public ReadOnly Col1, Fila1, Col2, Fila2 As Integer

            Public Sub New(hoja As String, celdas As String)
                Me.Hoja = hoja
                Dim m = Regex.Match(celdas, "^([A-Za-z]+)(\d+)(?::([A-Za-z]+)(\d+))?$")
                If Not m.Success Then Throw New OleDbException("Invalid range " & celdas & ".", Nothing)
                Col1 = Columna(m.Groups(1).Value)
                Fila1 = CInt(m.Groups(2).Value)
                Col2 = If(m.Groups(3).Success, Columna(m.Groups(3).Value), Col1)
                Fila2 = If(m.Groups(4).Success, CInt(m.Groups(4).Value), Fila1)
                ' A range starting in row 1 throws here, while the provider accepts it, since row
                ' 1 of the sheet holds the column names.
                If Fila1 < 2 OrElse Fila2 < Fila1 OrElse Col2 < Col1 Then Throw New OleDbException("Invalid range " & celdas & ": row 1 holds the column names.", Nothing)
            End Sub

            Private Shared Function Columna(letras As String) As Integer
                Dim k = 0
                For Each letra In letras.ToUpperInvariant()
                    k = k * 26 + (AscW(letra) - AscW("A"c) + 1)
                Next
                Return k
            End Function

            ''' <summary>The range's rows of the sheet, in rowid order.</summary>
            Public Function Filas() As String
                Return " ORDER BY rowid LIMIT " & (Fila2 - Fila1 + 1) & " OFFSET " & (Fila1 - 2)
            End Function
        End Class
    End Class

End Namespace
