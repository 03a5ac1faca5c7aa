' Reads CSV files through CsvHelper in two ways. In the streaming way, OpenRead keeps the file
' stream, text reader and CsvReader in fields so the caller can fetch the header, step through
' rows, map each row to Buildings or AccountOld, and then call Close. In the table way,
' getDataTable and toDataTable return a DataTable with a fixed typed schema of 46 columns. Both
' ways share the one CsvConfiguration built in the constructor, so its culture, header flag and
' encoding apply to every read. The streaming way expects OpenRead, an optional getHeader,
' HasRecords before each record fetch, and Close at the end.
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Data
Imports CsvHelper
Imports CsvHelper.Configuration

Public Class ClsCSV
    ''' <summary>
    ''' These fields hold the objects opened by OpenRead until Close disposes them. toDataTable
    ''' overwrites fs but reads through its own local sr and csv, leaving these two fields
    ''' untouched.
    ''' </summary>
    Private fs As FileStream
    Private sr As StreamReader
    Private csv As CsvReader
    ''' <summary>
    ''' Built once and passed to every CsvReader this class creates, so later opens cannot change
    ''' the header flag or encoding.
    ''' </summary>
    Private cfg As CsvConfiguration

    ''' <summary>
    ''' The culture is what CsvHelper uses when it converts text fields to Double, Int32 or DateTime
    ''' in the typed reads below.
    ''' </summary>
    Public Sub New(culture As CultureInfo, hasHeaderRecord As Boolean, encoding As Encoding)
        cfg = New CsvConfiguration(culture) With {
            .HasHeaderRecord = hasHeaderRecord,
            .Encoding = encoding
            }
    End Sub

    ''' <summary>
    ''' Opens the file for reading while still letting other readers open it. It then creates the
    ''' reader chain and registers the row mapping. This must run before getHeader, HasRecords, the
    ''' record getters, getDataTable or Close, because those use the fields it sets.
    ''' </summary>
    Public Sub OpenRead(archivoCSV As String, tipo As Integer)
        '--Lectura Base Externa--
        'tipo (-1 no aplica maping)
        '     (1)Insert Bldg
        '     (2)Insert Account  =>Old
        fs = New FileStream(archivoCSV, FileMode.Open, FileAccess.Read, FileShare.Read)
        sr = New StreamReader(fs)
        csv = New CsvReader(sr, cfg)
        Mapping(tipo)
        ' When the file has a header, this only moves the reader onto the first row and does not
        ' parse it as a header. getHeader relies on this step, because ReadHeader takes the
        ' current row as the header.
        If cfg.HasHeaderRecord Then csv.Read()
    End Sub

    ''' <summary>
    ''' Chooses how rows map to objects for getRecord and getAccRecord. Only 1 and 2 register a map.
    ''' Any other value, including -1, leaves CsvHelper to match columns to members by name.
    ''' </summary>
    Private Sub Mapping(tipoCartera As Integer)
        Select Case tipoCartera
            Case 1
                csv.Context.RegisterClassMap(Of BldMap)()
            Case 2
                csv.Context.RegisterClassMap(Of AccountMapOld)()
            Case -1

        End Select
    End Sub

    ''' <summary>
    ''' Returns the column names of the row that OpenRead moved onto. It returns Nothing when
    ''' ReadHeader reports that no header was read.
    ''' </summary>
    Public Function getHeader() As String()
        If csv.ReadHeader Then
            Return csv.HeaderRecord
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Moves to the next row and returns False once the file is exhausted. Each call consumes a
    ''' row, so call it exactly once before each getRecord or getAccRecord.
    ''' </summary>
    Public Function HasRecords() As Boolean
        Return csv.Read
    End Function

    ''' <summary>
    ''' Converts the current row, using the map registered for type 1 when OpenRead was given 1.
    ''' </summary>
    Public Function getRecord() As Buildings
        Return csv.GetRecord(Of Buildings)()
    End Function

    Public Function getAccRecord() As AccountOld
        Return csv.GetRecord(Of AccountOld)()
    End Function

    ''' <summary>
    ''' Disposes the objects in the reverse order of their creation. It needs OpenRead to have run,
    ''' because the fields are Nothing before that.
    ''' </summary>
    Public Sub Close()
        csv.Dispose()
        sr.Dispose()
        fs.Dispose()
    End Sub

    ''' <summary>
    ''' Wraps the reader opened by OpenRead and loads the remaining rows into a table whose columns
    ''' have the same names and types as those in columnas. The reader is disposed when the Using
    ''' block ends, so no further streaming reads follow this call.
    ''' </summary>
    Public Function getDataTable() As DataTable
        Using dr As New CsvDataReader(csv)
            Dim dt As New DataTable()
            ' Agregar los nombres de las columnas y el tipo deseado
            dt.Columns.Add("NUM_POLIZA", Type.GetType("System.String"))
            dt.Columns.Add("NUM_REGISTRO", Type.GetType("System.Int32"))
            dt.Columns.Add("FECHA_INICIO", Type.GetType("System.DateTime"))
            dt.Columns.Add("FECHA_FIN", Type.GetType("System.DateTime"))
            dt.Columns.Add("INM_VALOR_ASEGURABLE", Type.GetType("System.Double"))
            dt.Columns.Add("CONT_VALOR_ASEGURABLE", Type.GetType("System.Double"))
            dt.Columns.Add("CONSEC_VALOR_ASEGURABLE", Type.GetType("System.Double"))
            dt.Columns.Add("CONVENIO_VALOR_ASEGURABLE", Type.GetType("System.Double"))
            dt.Columns.Add("PORCENTAJE_RETENCION", Type.GetType("System.Double"))
            dt.Columns.Add("TIPO_PRIMER_RIESGO", Type.GetType("System.Int32"))
            dt.Columns.Add("MONTO_PRIMER_RIESGO", Type.GetType("System.Double"))
            dt.Columns.Add("CONSEC_LIMITE_MAXIMO", Type.GetType("System.Double"))
            dt.Columns.Add("CONSEC_PERIODO_COBERTURA", Type.GetType("System.Double"))
            dt.Columns.Add("CONVENIO_LIMITE_MAXIMO", Type.GetType("System.Double"))
            dt.Columns.Add("INM_DEDUCIBLE", Type.GetType("System.Double"))
            dt.Columns.Add("CONT_DEDUCIBLE", Type.GetType("System.Double"))
            dt.Columns.Add("CONSEC_DEDUCIBLE", Type.GetType("System.Double"))
            dt.Columns.Add("CONVENIO_DEDUCIBLE", Type.GetType("System.Double"))
            dt.Columns.Add("INM_COASEGURO", Type.GetType("System.Double"))
            dt.Columns.Add("CONT_COASEGURO", Type.GetType("System.Double"))
            dt.Columns.Add("CONSEC_COASEGURO", Type.GetType("System.Double"))
            dt.Columns.Add("CONVENIO_COASEGURO", Type.GetType("System.Double"))
            dt.Columns.Add("CLAVE_ESTADO", Type.GetType("System.Int32"))
            dt.Columns.Add("CODIGO_POSTAL", Type.GetType("System.Int32"))
            dt.Columns.Add("LONGITUD", Type.GetType("System.Double"))
            dt.Columns.Add("LATITUD", Type.GetType("System.Double"))
            dt.Columns.Add("PRIMERA_LINEA_MAR", Type.GetType("System.Int32"))
            dt.Columns.Add("PRIMERA_LINEA_LAGO", Type.GetType("System.Int32"))
            dt.Columns.Add("SOBREELEVACION_DESPLANTE", Type.GetType("System.Int32"))
            dt.Columns.Add("RUGOSIDAD", Type.GetType("System.Int32"))
            dt.Columns.Add("USO_INMUEBLE", Type.GetType("System.Int32"))
            dt.Columns.Add("NUM_PISOS", Type.GetType("System.Int32"))
            dt.Columns.Add("PISO", Type.GetType("System.Int32"))
            dt.Columns.Add("TIPO_CUBIERTA", Type.GetType("System.Int32"))
            dt.Columns.Add("FORMA_CUBIERTA", Type.GetType("System.Int32"))
            dt.Columns.Add("IRRE_PLANTA", Type.GetType("System.Int32"))
            dt.Columns.Add("OBJETOS_CERCA", Type.GetType("System.Int32"))
            dt.Columns.Add("AZOTEA", Type.GetType("System.Int32"))
            dt.Columns.Add("TAMANNO_CRISTAL", Type.GetType("System.Int32"))
            dt.Columns.Add("TIPO_VENTANAS", Type.GetType("System.Int32"))
            dt.Columns.Add("TIPO_DOMOS", Type.GetType("System.Int32"))
            dt.Columns.Add("SOPORTE_VENTANA", Type.GetType("System.Int32"))
            dt.Columns.Add("PORCENTAJE_CRISTAL_FACHADAS", Type.GetType("System.Int32"))
            dt.Columns.Add("PORCENTAJE_DOMOS", Type.GetType("System.Int32"))
            dt.Columns.Add("OTROS_FACHADA", Type.GetType("System.Int32"))
            dt.Columns.Add("MUROS_CONTENCION", Type.GetType("System.Int32"))

            ' Load fills the predefined typed columns from the reader's columns.
            dt.Load(dr)
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Reads a whole file into the typed schema from columnas. The local table dt serves only to
    ''' list the header names in file order. It opens its own file stream, so it does not need
    ''' OpenRead.
    ''' </summary>
    Public Function toDataTable(archivoCSV As String) As DataTable
        Dim dt As New DataTable("RRC1")
        Dim dt2 As DataTable
        dt2 = columnas()

        fs = New FileStream(archivoCSV, FileMode.Open, FileAccess.Read, FileShare.Read)
        Using sr As New StreamReader(fs)
            Using csv As New CsvReader(sr, cfg)
                ' Read followed by ReadHeader takes the first physical row as the header, whatever
                ' cfg says about header records.
                csv.Read()
                csv.ReadHeader()
                ' Each header name becomes a column of dt, so a repeated name in the header makes
                ' Columns.Add throw.
                For Each Column As String In csv.HeaderRecord
                    dt.Columns.Add(Column)
                Next
                While csv.Read
                    Try
                        ' Rows are built against dt2, so every value lands in a typed column.
                        ' Schema columns that the file lacks stay DBNull in each new row.
                        Dim dr As DataRow = dt2.NewRow()
                        For Each col As DataColumn In dt.Columns
                            ' Header columns that are not in the schema are skipped. For example,
                            ' with the header NUM_POLIZA,EXTRA,NUM_PISOS and the row A1,x,3, the
                            ' table row gets NUM_POLIZA "A1" and NUM_PISOS 3, and EXTRA is
                            ' ignored.
                            If dt2.Columns.Contains(col.ColumnName) Then
                                Dim data As String = csv.GetField(col.ColumnName)

                                ' An empty field becomes DBNull instead of being converted, so a
                                ' blank numeric or date cell does not fail conversion.
                                If String.IsNullOrEmpty(data) Then
                                    dr(col.ColumnName) = System.DBNull.Value
                                Else
                                    ' Converts the text to the column's DataType using cfg's
                                    ' culture. For example, "3" in NUM_PISOS becomes Int32 3,
                                    ' while "3.5" there fails the conversion.
                                    dr(col.ColumnName) = csv.GetField(dt2.Columns(col.ColumnName).DataType, col.ColumnName)
                                End If
                            End If
                        Next
                        ' When any field of a row throws, the row never reaches this line: its
                        ' message goes to the console and the error on to the caller.
                        dt2.Rows.Add(dr)
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        Throw
                    End Try
                End While
            End Using
        End Using
        ' Only the typed table is returned, and the header-only table is dropped.
        Return dt2
    End Function

    ''' <summary>
    ''' Defines the typed schema used by toDataTable. Its names and types match those in
    ''' getDataTable, so a change to one list should be made in the other as well.
    ''' </summary>
    Private Function columnas() As DataTable
        Dim dt As New DataTable("RRC1")

        ' Agregar los nombres de las columnas y el tipo deseado
        dt.Columns.Add("NUM_POLIZA", Type.GetType("System.String"))
        dt.Columns.Add("NUM_REGISTRO", Type.GetType("System.Int32"))
        dt.Columns.Add("FECHA_INICIO", Type.GetType("System.DateTime"))
        dt.Columns.Add("FECHA_FIN", Type.GetType("System.DateTime"))
        dt.Columns.Add("INM_VALOR_ASEGURABLE", Type.GetType("System.Double"))
        dt.Columns.Add("CONT_VALOR_ASEGURABLE", Type.GetType("System.Double"))
        dt.Columns.Add("CONSEC_VALOR_ASEGURABLE", Type.GetType("System.Double"))
        dt.Columns.Add("CONVENIO_VALOR_ASEGURABLE", Type.GetType("System.Double"))
        dt.Columns.Add("PORCENTAJE_RETENCION", Type.GetType("System.Double"))
        dt.Columns.Add("TIPO_PRIMER_RIESGO", Type.GetType("System.Int32"))
        dt.Columns.Add("MONTO_PRIMER_RIESGO", Type.GetType("System.Double"))
        dt.Columns.Add("CONSEC_LIMITE_MAXIMO", Type.GetType("System.Double"))
        dt.Columns.Add("CONSEC_PERIODO_COBERTURA", Type.GetType("System.Double"))
        dt.Columns.Add("CONVENIO_LIMITE_MAXIMO", Type.GetType("System.Double"))
        dt.Columns.Add("INM_DEDUCIBLE", Type.GetType("System.Double"))
        dt.Columns.Add("CONT_DEDUCIBLE", Type.GetType("System.Double"))
        dt.Columns.Add("CONSEC_DEDUCIBLE", Type.GetType("System.Double"))
        dt.Columns.Add("CONVENIO_DEDUCIBLE", Type.GetType("System.Double"))
        dt.Columns.Add("INM_COASEGURO", Type.GetType("System.Double"))
        dt.Columns.Add("CONT_COASEGURO", Type.GetType("System.Double"))
        dt.Columns.Add("CONSEC_COASEGURO", Type.GetType("System.Double"))
        dt.Columns.Add("CONVENIO_COASEGURO", Type.GetType("System.Double"))
        dt.Columns.Add("CLAVE_ESTADO", Type.GetType("System.Int32"))
        dt.Columns.Add("CODIGO_POSTAL", Type.GetType("System.Int32"))
        dt.Columns.Add("LONGITUD", Type.GetType("System.Double"))
        dt.Columns.Add("LATITUD", Type.GetType("System.Double"))
        dt.Columns.Add("PRIMERA_LINEA_MAR", Type.GetType("System.Int32"))
        dt.Columns.Add("PRIMERA_LINEA_LAGO", Type.GetType("System.Int32"))
        dt.Columns.Add("SOBREELEVACION_DESPLANTE", Type.GetType("System.Int32"))
        dt.Columns.Add("RUGOSIDAD", Type.GetType("System.Int32"))
        dt.Columns.Add("USO_INMUEBLE", Type.GetType("System.Int32"))
        dt.Columns.Add("NUM_PISOS", Type.GetType("System.Int32"))
        dt.Columns.Add("PISO", Type.GetType("System.Int32"))
        dt.Columns.Add("TIPO_CUBIERTA", Type.GetType("System.Int32"))
        dt.Columns.Add("FORMA_CUBIERTA", Type.GetType("System.Int32"))
        dt.Columns.Add("IRRE_PLANTA", Type.GetType("System.Int32"))
        dt.Columns.Add("OBJETOS_CERCA", Type.GetType("System.Int32"))
        dt.Columns.Add("AZOTEA", Type.GetType("System.Int32"))
        dt.Columns.Add("TAMANNO_CRISTAL", Type.GetType("System.Int32"))
        dt.Columns.Add("TIPO_VENTANAS", Type.GetType("System.Int32"))
        dt.Columns.Add("TIPO_DOMOS", Type.GetType("System.Int32"))
        dt.Columns.Add("SOPORTE_VENTANA", Type.GetType("System.Int32"))
        dt.Columns.Add("PORCENTAJE_CRISTAL_FACHADAS", Type.GetType("System.Int32"))
        dt.Columns.Add("PORCENTAJE_DOMOS", Type.GetType("System.Int32"))
        dt.Columns.Add("OTROS_FACHADA", Type.GetType("System.Int32"))
        dt.Columns.Add("MUROS_CONTENCION", Type.GetType("System.Int32"))
        Return dt
    End Function

End Class
