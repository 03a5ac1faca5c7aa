' Classifies input CSV files by their headers, writes the localized error and warning report,
' defines the empty RRC1 table schema, maps occupancy codes through dtOcc and loads a CSV into a
' table of strings. The report reads shared module state (_analysis, the record counters,
' TBResultados and TBAdvertencias), so these must be filled before EscribeArchivoErrores runs.
' EscribeArchivoErrores writes one block per result row. GuardarResultadosErroresAdvertencias then
' splits that row's comma-separated type and code lists into pairs. AgregarErrorArchivo reads each
' code as a bit mask and writes one numbered message per set bit, taken from the ListaErrores
' table.
Imports System.IO
Imports System.Text.RegularExpressions

Partial Module Program
    ''' <summary>
    ''' Reads only the header row of each file. A file whose header contains the policy-number
    ''' column gets key 2, and any other file gets key 1. Dictionary.Add throws ArgumentException on
    ''' a duplicate key, so two files of the same kind stop the whole call.
    ''' </summary>
    Private Function tipoArchivos(archivosCSV As String()) As Dictionary(Of Integer, String)
        Dim tiposArchivos As New Dictionary(Of Integer, String)
        For Each archCSV In archivosCSV
            Dim csv As New ClsCSV(System.Threading.Thread.CurrentThread.CurrentCulture, True, System.Text.Encoding.UTF8)
            'agregar encabezados del archivo
            csv.OpenRead(archCSV, -1)
            Dim EncProtRC1 As String() = csv.getHeader()
            ' The reader is closed right after getHeader, so no data rows are read here.
            csv.Close()
            ' buscar el tipo de archivo
            If System.Threading.Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName = "en" Then
                If EncProtRC1.Contains("POLICYNUMBER") Then
                    Call tiposArchivos.Add(2, archCSV)
                Else
                    Call tiposArchivos.Add(1, archCSV)
                End If
            Else
                If EncProtRC1.Contains("NUMEROPOLIZA") Then
                    Call tiposArchivos.Add(2, archCSV)
                Else
                    Call tiposArchivos.Add(1, archCSV)
                End If
            End If
        Next
        Return tiposArchivos
    End Function

    ''' <summary>
    ''' The StreamWriter(path) constructor creates the file in ResultsPath or overwrites it, using
    ''' the localized file name plus ".txt". It is closed only at the end of the method.
    ''' </summary>
    Public Sub EscribeArchivoErrores()
        Dim FILE As StreamWriter = New StreamWriter(Path.Combine(_analysis.ResultsPath, My.Resources.Multilenguaje.ArchivoDeErrores & ".txt"))
        FILE.WriteLine(My.Resources.Multilenguaje.ReporteDeErrores)
        FILE.Write(My.Resources.Multilenguaje.ConFechaDeEvaluacion & ": ")
        ' ToLongDateString formats the cut-off date with the current culture, so the report header
        ' follows the UI language.
        FILE.Write(_analysis.CutOffDate.ToLongDateString)
        FILE.WriteLine()
        FILE.WriteLine()
        FILE.Write(My.Resources.Multilenguaje.NumeroDeRegistros & ":")
        FILE.WriteLine(RegistrosTBCartera)
        FILE.Write(My.Resources.Multilenguaje.UbicacionesEvaluadas & ":")
        FILE.WriteLine(RegistrosEvaluadosTBCartera)
        FILE.Write(My.Resources.Multilenguaje.UbicacionesNoEvaluadasPorErrores & ":")
        ' The not-evaluated count is the raw row count of TBResultados, so table-level rows with
        ' no ClaveError are counted as well.
        FILE.WriteLine(TBResultados.Rows.Count)
        FILE.Write(My.Resources.Multilenguaje.UbicacionesEvaluadasConAdvertencias & ":")
        FILE.WriteLine(InmConAdvertenciasDif)
        FILE.WriteLine()
        FILE.WriteLine()
        FILE.WriteLine(MiFormato((My.Resources.Multilenguaje.E_R_R_O_R_E_S), 60))
        FILE.WriteLine("-----------------------------------------------------------------------------------------------------------")
        ' The column titles run in the order key, description, policy, record, table. Data rows
        ' fill description through table first, and the decoded keys follow beneath them.
        FILE.Write((My.Resources.Multilenguaje.Clave))
        FILE.Write(MiFormato(My.Resources.Multilenguaje.DescripcionDelError, 24))
        FILE.Write(MiFormato((My.Resources.Multilenguaje.NumeroDePoliza), 38))
        FILE.Write(MiFormato((My.Resources.Multilenguaje.NoPuntoRegistro), 16))
        FILE.WriteLine(MiFormato(My.Resources.Multilenguaje.Nombre_Tabla, 25))
        FILE.WriteLine("-----------------------------------------------------------------------------------------------------------")
        For Each DRowResultados As DataRow In TBResultados.Rows
            ' A row with a null ClaveError describes a whole table rather than a record. It gets
            ' the table name on its own line, then the fixed key 001 and the description, with no
            ' policy or record columns.
            If IsDBNull(DRowResultados(My.Resources.Multilenguaje.ClaveError)) Then
                FILE.WriteLine(MiFormato(CStr(DRowResultados(My.Resources.Multilenguaje.NombreTabla)), 107))
                FILE.Write("  001  ")
                FILE.WriteLine((DRowResultados(My.Resources.Multilenguaje.DescripcionError)))
            Else
                FILE.Write(MiFormato(CStr(DRowResultados(My.Resources.Multilenguaje.DescripcionError)), 28))
                FILE.Write(MiFormato(CStr(DRowResultados(My.Resources.Multilenguaje.NUMEROPOLIZA)), 38))
                ' A missing record number is written as an empty padded field, so the table-name
                ' column that follows stays in the same position.
                If IsDBNull(DRowResultados(My.Resources.Multilenguaje.NumeroRegistro)) Then
                    FILE.Write(MiFormato("", 16))
                Else
                    FILE.Write(MiFormato(CStr(DRowResultados(My.Resources.Multilenguaje.NumeroRegistro)), 16))
                End If
                FILE.WriteLine(MiFormato(CStr(DRowResultados(My.Resources.Multilenguaje.NombreTabla)), 25))
                ' Each decoded key and its message are written on their own lines under the record
                ' line.
                GuardarResultadosErroresAdvertencias(FILE, DRowResultados)
            End If
            FILE.WriteLine()
            FILE.WriteLine("-----------------------------------------------------------------------------------------------------------")
        Next
        FILE.WriteLine()
        FILE.WriteLine()
        FILE.WriteLine(MiFormato(My.Resources.Multilenguaje.A_D_V_E_R_T_E_N_C_I_A_S, 65))
        FILE.WriteLine("-----------------------------------------------------------------------------------------------------------")
        FILE.Write(My.Resources.Multilenguaje.Clave)
        FILE.Write(MiFormato(My.Resources.Multilenguaje.DescripcionDelError, 24))
        FILE.Write(MiFormato(My.Resources.Multilenguaje.NumeroDePoliza, 38))
        FILE.Write(MiFormato(My.Resources.Multilenguaje.NoPuntoRegistro, 16))
        FILE.WriteLine(MiFormato(My.Resources.Multilenguaje.Nombre_Tabla, 25))
        FILE.WriteLine("-----------------------------------------------------------------------------------------------------------")
        ' Warnings use the same layout and branch rules as the errors above; only the section
        ' title and the source table differ.
        For Each DRowResultados As DataRow In TBAdvertencias.Rows
            If DRowResultados(My.Resources.Multilenguaje.ClaveError) Is DBNull.Value Then
                FILE.WriteLine(MiFormato(CStr(DRowResultados(My.Resources.Multilenguaje.NombreTabla)), 107))
                FILE.Write("  001  ")
                FILE.WriteLine(DRowResultados(My.Resources.Multilenguaje.DescripcionError))
            Else
                FILE.Write(MiFormato(CStr(DRowResultados(My.Resources.Multilenguaje.DescripcionError)), 28))
                FILE.Write(MiFormato(CStr(DRowResultados(My.Resources.Multilenguaje.NUMEROPOLIZA)), 38))
                If IsDBNull(DRowResultados(My.Resources.Multilenguaje.NumeroRegistro)) Then
                    FILE.Write(MiFormato("", 16))
                Else
                    FILE.Write(MiFormato(CStr(DRowResultados(My.Resources.Multilenguaje.NumeroRegistro)), 16))
                End If
                FILE.WriteLine(MiFormato(CStr(DRowResultados(My.Resources.Multilenguaje.NombreTabla)), 25))
                GuardarResultadosErroresAdvertencias(FILE, DRowResultados)
            End If
            FILE.WriteLine()
            FILE.WriteLine("-----------------------------------------------------------------------------------------------------------")
        Next
        FILE.Close()
    End Sub

    ''' <summary>
    ''' The TipoError and ClaveError columns may each hold a comma-separated list, and the two lists
    ''' are read in step. Any exception is only logged, so a record can end up with only some of
    ''' its codes written.
    ''' </summary>
    Private Sub GuardarResultadosErroresAdvertencias(ByRef sw As StreamWriter, DRowResultados As DataRow)
        Try
            If Not DRowResultados(My.Resources.Multilenguaje.ClaveError) Is DBNull.Value Then
                ' The message table is fetched once per row and indexed as (error type, bit
                ' position) by AgregarErrorArchivo.
                Dim arrErrores As String(,) = ListaErrores()
                Dim IndEstadoCamb As Long
                Dim j As Integer
                Dim NumError As Byte
                Dim vlTipoError As String = CType(DRowResultados(My.Resources.Multilenguaje.TipoError), String)
                Dim vlClaveError As String = CType(DRowResultados(My.Resources.Multilenguaje.ClaveError), String)
                Const PuntoNum As Char = ","c

                ' When NumCaracteresRepeti2 returns 0, TipoError and ClaveError are treated as a
                ' single type/code pair.
                Dim hm As Integer = OCHerramientas.NumCaracteresRepeti2(vlTipoError, PuntoNum)
                If hm = 0 Then
                    ' The implicit conversion to Byte throws for a type above 255, and the Catch
                    ' below then only logs it.
                    NumError = DRowResultados(My.Resources.Multilenguaje.TipoError)
                    IndEstadoCamb = DRowResultados(My.Resources.Multilenguaje.ClaveError)
                    AgregarErrorArchivo(sw, NumError, IndEstadoCamb, arrErrores)
                Else
                    ' Each pass writes the pair at the front of both lists and then drops
                    ' everything up to the first comma. The last pass also writes the pair that
                    ' remains. Example: TipoError "1,3" and ClaveError "5,2" give hm = 1, so pair
                    ' (1,5) is written, the strings become "3" and "2", and then pair (3,2) is
                    ' written.
                    For j = 1 To hm
                        NumError = OCHerramientas.SeparacionString(vlTipoError, PuntoNum)
                        IndEstadoCamb = OCHerramientas.SeparacionString(vlClaveError, PuntoNum)
                        AgregarErrorArchivo(sw, NumError, IndEstadoCamb, arrErrores)
                        ' When a list has no comma left, IndexOf gives -1 and Substring(0) keeps
                        ' the whole string. A ClaveError with fewer items than TipoError therefore
                        ' reuses its last code for the remaining types.
                        vlTipoError = vlTipoError.Substring(vlTipoError.IndexOf(",") + 1)
                        vlClaveError = vlClaveError.Substring(vlClaveError.IndexOf(",") + 1)
                        If j = hm Then
                            NumError = OCHerramientas.SeparacionString(vlTipoError, PuntoNum)
                            IndEstadoCamb = OCHerramientas.SeparacionString(vlClaveError, PuntoNum)

                            AgregarErrorArchivo(sw, NumError, IndEstadoCamb, arrErrores)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ErrorLog(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Err is read bit by bit from the lowest bit. Each set bit at position inError (starting at 1)
    ''' writes a key made of TipoError followed by the two-digit position, then the message
    ''' Arreglo(TipoError, inError). Example: TipoError 3 and Err 5 (binary 101) write keys "301"
    ''' and "303". Position 12 gives "312".
    ''' </summary>
    Private Sub AgregarErrorArchivo(sw As StreamWriter, TipoError As Byte, Err As Long, Arreglo As String(,))
        Dim ResError As Byte
        Dim inError As Integer = 1
        ' Do...Loop While runs the body at least once. Err = 0 passes through one iteration and
        ' writes nothing.
        Do
            ResError = Err Mod 2
            If ResError = 1 Then
                If inError < 10 Then
                    sw.Write(MiFormato(CStr(TipoError) & CStr(0) & CStr(inError), 5))
                Else
                    sw.Write(MiFormato(CStr(TipoError) & CStr(inError), 5))
                End If
                sw.WriteLine("  " & Arreglo(TipoError, inError))
            End If
            ' The integer division shifts the next bit into place, and the loop ends as soon as no
            ' higher bits remain.
            Err \= 2
            inError += 1
        Loop While Err <> 0
    End Sub
    ''' <summary>
    ''' Builds an empty table named RRC1 with a fixed column order. The columns hold policy and
    ''' record identifiers and the cover dates. They then hold insured values, first-risk data,
    ''' limits, deductibles and coinsurance per component. Location and exposure fields come next,
    ''' and then physical and vulnerability features. Callers fill the rows.
    ''' </summary>
    Private Function CreateRRC1DataTable() As DataTable
        Dim dt As New DataTable("RRC1")
        Dim column As DataColumn
        column = New DataColumn() With {
            .DataType = Type.GetType("System.String"),
            .ColumnName = "NUM_POLIZA"
        }
        dt.Columns.Add(column)

        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "NUM_REGISTRO"
        }
        dt.Columns.Add(column)

        column = New DataColumn() With {
            .DataType = Type.GetType("System.DateTime"),
            .ColumnName = "FECHA_INICIO"
        }
        dt.Columns.Add(column)

        column = New DataColumn() With {
            .DataType = Type.GetType("System.DateTime"),
            .ColumnName = "FECHA_FIN"
        }
        dt.Columns.Add(column)

        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "INM_VALOR_ASEGURABLE"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "CONT_VALOR_ASEGURABLE"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "CONSEC_VALOR_ASEGURABLE"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "CONVENIO_VALOR_ASEGURABLE"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "PORCENTAJE_RETENCION"
        }
        dt.Columns.Add(column)
        'primerRiesgo
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "TIPO_PRIMER_RIESGO"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "MONTO_PRIMER_RIESGO"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "CONSEC_LIMITE_MAXIMO"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "CONSEC_PERIODO_COBERTURA"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "CONVENIO_LIMITE_MAXIMO"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "INM_DEDUCIBLE"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "CONT_DEDUCIBLE"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "CONSEC_DEDUCIBLE"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "CONVENIO_DEDUCIBLE"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "INM_COASEGURO"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "CONT_COASEGURO"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "CONSEC_COASEGURO"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "CONVENIO_COASEGURO"
        }
        dt.Columns.Add(column)

        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "CLAVE_ESTADO"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.String"),
            .ColumnName = "CODIGO_POSTAL"
        }
        dt.Columns.Add(column)
        ' Longitud
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "LONGITUD"
        }
        dt.Columns.Add(column)
        ' Latitud
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Double"),
            .ColumnName = "LATITUD"
        }
        dt.Columns.Add(column)
        'riesgoExterior
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "PRIMERA_LINEA_MAR"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "PRIMERA_LINEA_LAGO"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "SOBREELEVACION_DESPLANTE"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "RUGOSIDAD"
        }
        dt.Columns.Add(column)
        'características físicas
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "USO_INMUEBLE"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "NUM_PISOS"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "PISO"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "TIPO_CUBIERTA"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "FORMA_CUBIERTA"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "IRRE_PLANTA"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "OBJETOS_CERCA"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "AZOTEA"
        }
        dt.Columns.Add(column)
        'Vulnerabilidades
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "TAMAÑO_CRISTAL"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "TIPO_VENTANAS"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "TIPO_DOMOS"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "SOPORTE_VENTANA"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "PORCENTAJE_CRISTAL_FACHADAS"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "PORCENTAJE_DOMOS"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "OTROS_FACHADA"
        }
        dt.Columns.Add(column)
        column = New DataColumn() With {
            .DataType = Type.GetType("System.Int32"),
            .ColumnName = "MUROS_CONTENCION"
        }
        dt.Columns.Add(column)
        Return dt
    End Function
    ''' <summary>
    ''' Scans dtOcc in order and compares column 0, as text, exactly with valOED. The first match
    ''' supplies column 2 as the result.
    ''' </summary>
    Public Function ConvertUsoInmueble(valOED As String) As Integer
        Try
            Dim strWELTEZO As String = Nothing
            For Each drOCC As DataRow In dtOcc.Rows
                If drOCC(0).ToString = valOED Then
                    strWELTEZO = drOCC(2).ToString
                    Exit For
                End If
            Next
            ' No matching row, or an empty column 2, gives 0 instead of an error.
            If String.IsNullOrEmpty(strWELTEZO) Then
                Return 0
            Else
                ' A non-numeric value in column 2 makes CType throw. The Catch wraps that failure,
                ' like any other, in an exception that names the code.
                Return CType(strWELTEZO, Integer)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("The Occupancy Code {0} does not relation to WELTEZO", valOED), ex)
        End Try
    End Function
    ''' <summary>
    ''' Loads a CSV into a DataTable whose columns are all untyped strings named after the first
    ''' line. An empty file makes ReadLine return Nothing, and the Split then throws out of the
    ''' method.
    ''' </summary>
    Public Function ConvertCSVtoDataTable(fileCSV As String) As DataTable
        Dim dt As New DataTable()
        ' FileShare.Read lets other readers open the file at the same time but refuses writers
        ' while it is loaded.
        Using sr As New FileStream(fileCSV, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using reader As New StreamReader(sr, System.Text.Encoding.UTF8)
                ' The header is split on every comma and only its double quotes are removed. A
                ' quoted header that contains a comma therefore becomes two columns, and a
                ' repeated name makes Columns.Add throw.
                Dim Encabezados As String() = reader.ReadLine().Split(","c)
                'agregar encabezados del archivo
                For Each col As String In Encabezados
                    dt.Columns.Add(col.Replace(ControlChars.Quote, ""))
                Next
                While Not reader.EndOfStream
                    'agregar filas.
                    Try
                        Dim linea As String = reader.ReadLine()
                        ' Splits only on commas followed by an even number of double quotes, that
                        ' is, commas outside quoted fields, and keeps the quotes in the values.
                        ' Example: a,"b,c",d gives a, "b,c" and d.
                        Dim Valores As String() = Regex.Split(linea, ",(?=(?:[^""]*""[^""]*"")*[^""]*$)")
                        Dim dr As DataRow = dt.NewRow()
                        ' Extra values beyond the header count are ignored. A line with fewer
                        ' values throws IndexOutOfRangeException before Rows.Add, so that line is
                        ' dropped entirely, and the Catch reports it only to the debug output.
                        For i As Integer = 0 To Encabezados.Length - 1
                            dr(i) = Valores(i)
                        Next
                        dt.Rows.Add(dr)
                    Catch ex As Exception
                        Debug.WriteLine(ex.Message)
                    End Try
                End While
            End Using
        End Using
        Return dt
    End Function

End Module
