Imports System.IO
Imports System.Reflection
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Module modComunes

    ''' <summary>
    ''' Copies the report template over ArchivoExcel, overwriting any existing file, then fills
    ''' fixed cells of the sheet named "Sheet 1". Any exception is printed to the console and passed
    ''' on to the caller.
    ''' </summary>
    Public Sub EscribeArchivoResultadosGeneralesXls(
            ArchivoExcel As String,
            Primas As modTiposComunes.RES_PEL)

        Dim K As Byte
        Dim I As Byte
        Dim Data As String

        '   *****************************
        '   **** Llenar Archivo EXCEL ***
        '   *****************************

        ' Se copia e abre archivo de Excel con plantilla para reportes
        Try
            '    Se copia e abre archivo de Excel con plantilla para reportes
            File.Copy(
                    Path.Combine(MDeclaracionesGlobales.systemPath, "System", My.Resources.Multilenguaje.ERNCVASEG),
                    ArchivoExcel, True)

            '   *****************************
            '   **** Llenar Archivo EXCEL ***
            '   *****************************

            ' Se copia e abre archivo de Excel con plantilla para reportes
            Using xl As SpreadsheetDocument = SpreadsheetDocument.Open(ArchivoExcel, True)

                ' Reuses the workbook's shared string part when present; InsertSharedStringItem
                ' creates the table inside a new part on first use.
                Dim shareStringPart As SharedStringTablePart
                If xl.WorkbookPart.GetPartsOfType(Of SharedStringTablePart)().Count() > 0 Then
                    shareStringPart = xl.WorkbookPart.GetPartsOfType(Of SharedStringTablePart)().First()
                Else
                    shareStringPart = xl.WorkbookPart.AddNewPart(Of SharedStringTablePart)()
                End If

                Dim worksheetPart As WorksheetPart
                ' The template must contain a sheet named exactly "Sheet 1", with the space;
                ' otherwise the lookup yields Nothing and the Id access throws.
                worksheetPart = InsertWorksheet(xl.WorkbookPart)

                'Se llena fecha de elaboración de análisis
                Call SetValuesInCell(worksheetPart, shareStringPart, "F", 4, String.Format("{0:MMMM dd}, {0:yyyy}", Date.Now))

                'Se llena fecha de cortes de valores
                Call SetValuesInCell(worksheetPart, shareStringPart, "F", 6, String.Format("{0:MMMM dd}, {0:yyyy}", cutoffdate))

                'Se llena el nombre de la empresa
                Call SetValuesInCell(worksheetPart, shareStringPart, "F", 8, "WELTEZO, Servicios de Análisis Ejemplo")

                'Se insertan los archhivos de trabajos
                Dim Zona As String = ""
                Dim Subzona As String = ""
                ' Individual files go to D12 and collective files to D13. With several portfolios
                ' of one type, the last one wins, and other types are not written.
                For Each item In Program._analysis.Portfolios
                    Select Case item.Type
                        Case portfolioType.ind
                            Call SetValuesInCell(worksheetPart, shareStringPart, "D", 12, item.FileName)
                        Case portfolioType.col
                            Call SetValuesInCell(worksheetPart, shareStringPart, "D", 13, item.FileName)
                    End Select
                Next

                ' se ponen las versiones de programa
                Data = Assembly.GetExecutingAssembly().GetName().Name & " " & Assembly.GetExecutingAssembly().GetName.Version.ToString()
                ' The apostrophes become part of the shared string text and show in the cell.
                Call SetValuesInCell(worksheetPart, shareStringPart, "C", 56, "'" & My.Resources.Multilenguaje.AnalisisRealizadoConElSistema & " " & Data & " " & My.Resources.Multilenguaje.DesarrolladoX & " WELTEZO ingenieros consultores, S.C.'")

                ' ******* ESPACIO PARA VERSION EXPRESS ********
                If VersionExpress Then
                Else
                    ' ******* ESPACIO PARA VERSION EXPERTO ********

                    ' **** SE INTRODUCEN TAZAS DE RETORNO

                    ' Se introducen los múltiplos
                    Using leer As New StreamReader(obtenerRutaArchivo(2, False))
                        For I = 1 To 7
                            Call SetValuesInCell(worksheetPart, shareStringPart, "C", 39 + I, CStr(TR(I)))
                        Next I

                        ' Se salta la primera línea
                        Data = leer.ReadLine

                        ' proceso para llenado de archivo de salida de excel
                        Dim tipoPeligro As String = Nothing
                        ' Reads the five lines after the skipped header. Each line needs a numeric
                        ' code in characters 1–7 (0–255 for CByte) and at least 82 characters for the
                        ' 50-character model name at offset 32.
                        For I = 0 To 4
                            Data = leer.ReadLine           ' Line(3 + I)

                            ' Se hace el corte de la linea para ubicar el nombre del peligro y sus modelos
                            Select Case CByte(Data.Substring(1, 7))
                                ' Codes outside 1–6 keep the hazard name of the previous line, because
                                ' tipoPeligro is declared outside the loop.
                                Case 1 : tipoPeligro = My.Resources.Multilenguaje.Marea
                                Case 2 : tipoPeligro = My.Resources.Multilenguaje.Viento
                                Case 3 : tipoPeligro = My.Resources.Multilenguaje.Tsunami
                                Case 4 : tipoPeligro = My.Resources.Multilenguaje.Granizo
                                Case 5 : tipoPeligro = My.Resources.Multilenguaje.Inundacion
                                Case 6 : tipoPeligro = My.Resources.Multilenguaje.Huracan
                            End Select

                            Dim NombreModelo As String = Data.Substring(32, 50)

                            ' se pasa el nombre del modelo y se le inserta antes la preposición por
                            NombreModelo = tipoPeligro & " " & My.Resources.Multilenguaje.Por & " " & Trim(NombreModelo)

                            ' se mandan escribir en la celda
                            Call SetValuesInCell(worksheetPart, shareStringPart, "D", I + 51, NombreModelo)
                        Next I

                        ' proceso para llenado de archivo de salida de excel
                        For I = 0 To 4
                            Data = leer.ReadLine
                            K = CByte(Data.Substring(1, 7))

                            tipoPeligro = ObtieneNombrePeligro(K)

                            Dim NombreModelo As String = Data.Substring(32, 50)

                            ' se pasa el nombre del modelo y se le inserta antes la preposición por
                            NombreModelo = tipoPeligro & " " & My.Resources.Multilenguaje.Por & " " & Trim(NombreModelo)

                            ' se mandan escribir en la celda
                            Call SetValuesInCell(worksheetPart, shareStringPart, "F", I + 51, NombreModelo)
                        Next I
                    End Using

                End If

                ' ******* FIN ESPACIO PARA VERSION EXPERTO ********

                '     **** Se escriben los resultados de las primas puras de riesgos
                '      Información sobre las primas puras

                ' Se introduce el valor asegurado total
                Call SetValuesInCellNumeric(worksheetPart, shareStringPart, "D", 22, CStr(Val_Aseg_Total))

                ' PRIMAS PURAS ANUALES *************************
                ' se insertan los valores de las primas puras anuales
                Call SetValuesInCell(worksheetPart, shareStringPart, "D", 23, CStr(Primas.PPAnual.Total))
                ' Rate per thousand of insured value: 1,500 / 1,000,000 * 1000 gives "1.500". A
                ' zero Val_Aseg_Total writes NaN or infinity text.
                Call SetValuesInCell(worksheetPart, shareStringPart, "F", 23, ((Primas.PPAnual.Total / Val_Aseg_Total * 1000)).ToString("N3"))

                ' PRIMAS PURAS DE ANUALIDADES DEVENGADAS ******************
                Call SetValuesInCell(worksheetPart, shareStringPart, "D", 24, Primas.PPDevengada.Total.ToString("N2"))
                Call SetValuesInCell(worksheetPart, shareStringPart, "F", 24, ((Primas.PPDevengada.Total / Val_Aseg_Total * 1000)).ToString("N3"))

                ' PRIMAS PURAS DE ANUALIDADES POR DEVENGAR ******************
                Call SetValuesInCell(worksheetPart, shareStringPart, "D", 25, Primas.PPNodevengada.Total.ToString("C2"))
                Call SetValuesInCell(worksheetPart, shareStringPart, "F", 25, ((Primas.PPNodevengada.Total / Val_Aseg_Total * 1000)).ToString("N3"))

                ' PERDIDA MAXIMA PROBABLE TOTAL ******************
                Call SetValuesInCell(worksheetPart, shareStringPart, "D", 26, CStr(PML(6).Total))
                ' Per cent, not per thousand: 50,000 / 1,000,000 * 100 gives "5.000".
                Call SetValuesInCell(worksheetPart, shareStringPart, "F", 26, (PML(6).Total / Val_Aseg_Total * 100).ToString("N3"))

                ' RESULTADOS NETOS DE EXCESOS ***********************

                ' Se actualiza el valor de la indemnización real
                ' En el calculo de netos se toma la indemnización real de la póliza
                ' Dado que se estan colocando dos valores en la misma casilla (de retenido y total) se van a tomar variables intermedias
                Dim PP1 As Double = IIf(Double.IsNaN(Primas.PPAnual.Retenida / Val_Aseg_Total), 0, Primas.PPAnual.Retenida / Val_Aseg_Total)
                Dim PP2 As Double = IIf(Double.IsNaN(Primas.PPDevengada.Retenida / Val_Aseg_Total), 0, Primas.PPDevengada.Retenida / Val_Aseg_Total)
                Dim PP3 As Double = IIf(Double.IsNaN(Primas.PPNodevengada.Retenida / Val_Aseg_Total), 0, Primas.PPNodevengada.Retenida / Val_Aseg_Total)

                ' Valor de la indemnización excedente
                Call SetValuesInCell(worksheetPart, shareStringPart, "D", 31, Val_Indem_Ret.ToString("C2"))
                Call SetValuesInCell(worksheetPart, shareStringPart, "F", 31, (Val_Indem_Ret / Val_Aseg_Total * 100).ToString("N3"))

                ' PRIMAS PURAS ANUALES ******* T32
                Call SetValuesInCell(worksheetPart, shareStringPart, "D", 32, Primas.PPAnual.Retenida.ToString("C2"))
                Call SetValuesInCell(worksheetPart, shareStringPart, "F", 32, (PP1 * 1000).ToString("N3"))

                ' PRIMAS PURAS DE ANUALIDADES DEVENGADAS ******* T33
                Call SetValuesInCell(worksheetPart, shareStringPart, "D", 33, Primas.PPDevengada.Retenida.ToString("C2"))
                Call SetValuesInCell(worksheetPart, shareStringPart, "F", 33, (PP2 * 1000).ToString("N3"))

                ' PRIMAS PURAS DE ANUALIDADES POR DEVENGAR ******* T34
                Call SetValuesInCell(worksheetPart, shareStringPart, "D", 34, Primas.PPNodevengada.Retenida.ToString("C2"))
                Call SetValuesInCell(worksheetPart, shareStringPart, "F", 34, (PP3 * 1000).ToString("N3"))

                ' PERDIDA MAXIMA PROBABLE RETENIDA ******* T35
                Call SetValuesInCell(worksheetPart, shareStringPart, "D", 35, PML(6).Retenida.ToString("C2"))

                ' Suristentado en esta validación se lleva a cabo esta operación
                Dim PP4 As Double = IIf(Double.IsNaN(PML(6).Retenida / Val_Aseg_Total), 0, PML(6).Retenida / Val_Aseg_Total)
                ' PP4 also maps Infinity to 0, so F35 always gets a finite number.
                If Double.IsInfinity(PP4) Then PP4 = 0
                Call SetValuesInCell(worksheetPart, shareStringPart, "F", 35, (PP4 * 100).ToString("N3"))

                ' Ahora se escriben los resultados por periodo de retorno
                ' En dólares (T40 - T46)
                For I = 0 To 6
                    ' PML(1)..PML(7) fill rows 40..46. "P3" multiplies by 100, so 0.05 is written
                    ' as 5.000 %.
                    Call SetValuesInCell(worksheetPart, shareStringPart, "D", 40 + I, PML(I + 1).Total.ToString("C2"))
                    Call SetValuesInCell(worksheetPart, shareStringPart, "E", 40 + I, (PML(I + 1).Total / Val_Aseg_Total).ToString("P3"))
                Next I

                ' En pesos (T40 - T46)
                For I = 0 To 6
                    ' Both branches write the same F value. Column G gets the retained amount as
                    ' currency when there is no excess indemnity, and otherwise its share of
                    ' insured value with two decimals.
                    If Val_Indem_Ret = 0 Then     ' SI el valor excedente es de 0, no se pone en esta sección, se pone directo en la sesión de netos
                        Call SetValuesInCell(worksheetPart, shareStringPart, "F", 40 + I, PML(I + 1).Retenida.ToString("C2"))
                        Call SetValuesInCell(worksheetPart, shareStringPart, "G", 40 + I, PML(I + 1).Retenida.ToString("C2"))
                    Else
                        Call SetValuesInCell(worksheetPart, shareStringPart, "F", 40 + I, PML(I + 1).Retenida.ToString("C2"))
                        Call SetValuesInCell(worksheetPart, shareStringPart, "G", 40 + I, (PML(I + 1).Retenida / Val_Aseg_Total).ToString("P2"))
                    End If
                Next I

                ' ******** CERRADO DE ARCHIVO DE EXCEL

                ' Se guardan los resultados.
                worksheetPart.Worksheet.Save()

            End Using

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Uses the second template. Field values are gathered by getExcelFields before FillDocument
    ''' opens the copy. Failures are rethrown as a new Exception carrying only the message, with no
    ''' inner exception attached.
    ''' </summary>
    Public Sub EscribeArchivoResultadosOpenXML(archivoExcel As String,
                                               Primas As RES_PEL)
        '' Reescritura de la función de escritura de archivos de resultados
        Try
            ' Se copia e abre archivo de Excel con plantilla para reportes
            File.Copy(
                    Path.Combine(MDeclaracionesGlobales.systemPath, "System", My.Resources.Multilenguaje.ERNCVASEGx),
                    archivoExcel, True)


            ' Subrutina que obtiene los valores de cada campo
            ' Esta como submetodo privado para tener claro cuáles celdas son consumidas
            getExcelFields(Primas)

            ' LLenar el documento con la funcion de Fill Document
            FillDocument(archivoExcel)

        Catch ex As Exception
            Throw New Exception($"An error ocurred during excel file generation: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Writes text into A1 of "Sheet 1" in an existing workbook and always returns 0.
    ''' </summary>
    Function InsertText(docName As String, text As String)
        ' Open the document for editing.
        Using document As SpreadsheetDocument = SpreadsheetDocument.Open(docName, True)
            Dim sharedStringPart As SharedStringTablePart
            If document.WorkbookPart.GetPartsOfType(Of SharedStringTablePart).Count() > 0 Then
                sharedStringPart = document.WorkbookPart.GetPartsOfType(Of SharedStringTablePart).First()
            Else
                sharedStringPart = document.WorkbookPart.AddNewPart(Of SharedStringTablePart)()
            End If

            Dim index As Integer = InsertSharedStringItem(text, sharedStringPart)

            Dim worksheetPart As WorksheetPart = InsertWorksheet(document.WorkbookPart)

            Dim cell As Cell = InsertCellInWorksheet("A", 1, worksheetPart)

            cell.CellValue = New CellValue(index.ToString())
            cell.DataType = New EnumValue(Of CellValues)(CellValues.SharedString)

            worksheetPart.Worksheet.Save()
            Return 0
        End Using
    End Function

    ''' <summary>
    ''' Linear search, so equal texts share one entry. When text is new, i equals the item count,
    ''' which is the index of the appended item. For example, three items give a new index of 3.
    ''' </summary>
    Private Function InsertSharedStringItem(text As String, shareStringPart As SharedStringTablePart) As Integer
        If shareStringPart.SharedStringTable Is Nothing Then
            shareStringPart.SharedStringTable = New SharedStringTable()
        End If

        Dim i As Integer = 0

        For Each item As SharedStringItem In shareStringPart.SharedStringTable.Elements(Of SharedStringItem)()
            If item.InnerText = text Then
                Return i
            End If
            i += 1
        Next
        shareStringPart.SharedStringTable.AppendChild(New SharedStringItem(New Text(text)))
        ' The table is saved on every append.
        shareStringPart.SharedStringTable.Save()
        Return i
    End Function

    ''' <summary>
    ''' Same behaviour as InsertSharedStringItem, and the value is still stored as text.
    ''' </summary>
    Private Function InsertSharedStringItemNumeric(text As String, shareStringPart As SharedStringTablePart) As Integer
        If shareStringPart.SharedStringTable Is Nothing Then
            shareStringPart.SharedStringTable = New SharedStringTable()
        End If

        Dim i As Integer = 0

        For Each item As SharedStringItem In shareStringPart.SharedStringTable.Elements(Of SharedStringItem)()
            If item.InnerText = text Then
                Return i
            End If
            i += 1
        Next
        shareStringPart.SharedStringTable.AppendChild(New SharedStringItem(New Text(text)))
        shareStringPart.SharedStringTable.Save()
        Return i
    End Function

    Private Function InsertWorksheet(workbookPart As WorkbookPart) As WorksheetPart
        Dim thesheet As Sheet = (From s In workbookPart.Workbook.Descendants(Of Sheet)()
                                 Where s.Name = "Sheet 1"
                                 Select s).FirstOrDefault()

        Dim worksheetPart As WorksheetPart = workbookPart.GetPartById(thesheet.Id)
        Return worksheetPart
    End Function
    ''' <summary>
    ''' The new sheet gets the highest SheetId plus one, named without a space. For example, ids 1
    ''' and 2 give SheetId 3 named "Sheet3".
    ''' </summary>
    Private Function getWorksheet(workbookPart As WorkbookPart) As WorksheetPart
        Dim newWorksheetPart As WorksheetPart = workbookPart.AddNewPart(Of WorksheetPart)()
        newWorksheetPart.Worksheet = New Worksheet(New SheetData())
        newWorksheetPart.Worksheet.Save()

        Dim sheets As Sheets = workbookPart.Workbook.GetFirstChild(Of Sheets)()
        Dim relationshipId As String = workbookPart.GetIdOfPart(newWorksheetPart)

        Dim sheetId As UInteger = 1
        If sheets.Elements(Of Sheet)().Count() > 0 Then
            sheetId = sheets.Elements(Of Sheet)().Select(Function(s) s.SheetId.Value).Max() + 1
        End If

        Dim sheetName As String = "Sheet" & sheetId.ToString()

        Dim sheet As New Sheet() With {
            .Id = relationshipId,
            .SheetId = sheetId,
            .Name = sheetName
        }
        sheets.Append(sheet)
        workbookPart.Workbook.Save()

        Return newWorksheetPart
    End Function

    ''' <summary>
    ''' Returns the existing cell at columnName+rowIndex or creates it. A missing row is appended at
    ''' the end of SheetData.
    ''' </summary>
    Private Function InsertCellInWorksheet(columnName As String, rowIndex As UInteger, worksheetPart As WorksheetPart) As Cell
        Dim worksheet As Worksheet = worksheetPart.Worksheet
        Dim sheetData As SheetData = worksheet.GetFirstChild(Of SheetData)()
        Dim cellReference As String = columnName & rowIndex.ToString()

        Dim row As Row
        If sheetData.Elements(Of Row)().Where(Function(r) r.RowIndex.Value = rowIndex).Count() <> 0 Then
            row = sheetData.Elements(Of Row)().Where(Function(r) r.RowIndex.Value = rowIndex).First()
        Else
            row = New Row() With {
                .RowIndex = rowIndex
            }
            sheetData.Append(row)
        End If

        If row.Elements(Of Cell)().Where(Function(c) c.CellReference.Value = columnName & rowIndex).Count() > 0 Then
            Return row.Elements(Of Cell)().Where(Function(c) c.CellReference.Value = cellReference).First()
        Else
            Dim refCell As Cell = Nothing
            For Each cell As Cell In row.Elements(Of Cell)()
                ' Inserts before the first cell whose reference compares greater, ignoring case,
                ' so that D12 goes before F12. This keeps order only for references of equal
                ' column width, such as the single letters used here.
                If String.Compare(cell.CellReference.Value, cellReference, True) > 0 Then
                    refCell = cell
                    Exit For
                End If
            Next

            Dim newCell As New Cell() With {
                .CellReference = cellReference
            }
            ' With no greater cell, refCell stays Nothing and the new cell is appended last.
            row.InsertBefore(newCell, refCell)

            worksheet.Save()
            Return newCell
        End If
    End Function

    ''' <summary>
    ''' Inserta los valores de cada celda
    ''' </summary>
    Private Sub SetValuesInCell(ByRef worksheetPart As WorksheetPart, ByRef shareStringPart As SharedStringTablePart, columnName As String, rowIndex As UInteger, value As String)
        ' Every value is written as a shared string, so numbers appear as text in Excel. Any
        ' exception is swallowed, so that cell keeps its template content and the remaining cells
        ' are still written.
        Try
            Dim index As Integer = InsertSharedStringItem(value, shareStringPart)
            Dim cell2 As Cell = InsertCellInWorksheet(columnName, rowIndex, worksheetPart)
            cell2.CellValue = New CellValue(index.ToString())
            cell2.DataType = New EnumValue(Of CellValues)(CellValues.SharedString)

        Catch ex As Exception
        End Try
    End Sub

End Module
