' Fills an Excel report from a binary template and writes it to a chosen path. The template is
' picked by VersionCompleta and copied over the target. Excel automation then styles the portfolio
' labels, and an OLE DB connection writes each value with single-cell UPDATE statements. The
' summary sheet is written in every mode. When the full version is asked for and that first pass
' finished, a second pass in the Finally block styles worksheet 2 and fills a longer sheet with
' totals, premiums, a nine-row PML table and critical scenario names. Both passes read members of
' the partial class and fixed positions in the passed arrays, and each Excel instance is saved,
' quit and released before OLE DB opens the same file.
Imports System.IO
Imports System.Runtime.InteropServices

Imports WELTEZO.MiniGraph.CGraphs
Imports WELTEZO.LossFunctions.CLossFunctionsV2
Imports WELTEZO.Seguro.Polizas
Imports WELTEZO.Seguro.Cartera
Imports WELTEZO.Seguro.Coberturas
Imports WELTEZO.Herramientas
Imports R.ClasesGenerales
Imports R.ClasesVarias
Imports R.Cartera
Imports WELTEZO.FileTypes

Partial Public Class CResEvaluacion


#Region " Graficas "


#End Region

#Region " Archivos Externos "

    ''' <summary>
    ''' Arrays are read by fixed position. NumeroRegistrosXCartera, NumeroErrorexXCartera and
    ''' NumeroAdvertenciasXCartera need indexes 1 to 3, and index 0 is not read.
    ''' ValoresInformacionComplementaria needs indexes 0 to 13. A shorter array raises an exception,
    ''' which is rethrown as SystemException. Sheet rows 9, 10 and 11 go with RutaIndep, RutaColect
    ''' and RutaRiesgoNoVal and with array index 1, 2 and 3, in that order.
    ''' </summary>
    Public Sub generaArchivoCNSF(ByVal systemPath As String, _
                                ByVal archivoExcel As String, _
                                ByVal RutaIndep As String, _
                                ByVal RutaColect As String, _
                                ByVal RutaCumulos As String, _
                                ByVal RutaRiesgoNoVal As String, _
                                ByVal VersionCompleta As Boolean, _
                                ByVal VARiesNoVal As Double, _
                                ByVal VRRiesNoVal As Double, _
                                ByVal PrimasRiesgosNoValuables As DatosRiesgosNoValuables.PrimaRiesgoNovaluables, _
                                ByVal SumaRetenida As Double, _
                                ByVal SumasAseguradasRiesgosValuables As Double, _
                                ByVal NumeroErrorexXCartera() As Integer, _
                                ByVal NumeroRegistrosXCartera() As Integer, _
                                ByVal NumeroAdvertenciasXCartera() As Integer, _
                                ByVal ValoresInformacionComplementaria() As Double)

        ' Both passes share this variable: the outer Finally closes whatever connection it holds,
        ' and the second pass then assigns a new one.
        Dim mvarOleDbConnection As OleDb.OleDbConnection
        Dim pathNameBinFile As String
        ' Palette indexes for the label fonts, one per array position 1 to 4, each filled from
        ' that position's error count through DeterminaColorCelda.
        Dim ColorCld1_Antes As Integer = 0
        Dim ColorCld2_Antes As Integer = 0
        Dim ColorCld3_Antes As Integer = 0
        Dim ColorCld4_Antes As Integer = 0
        ' Set True only as the last step of the first Try block, so the Finally block can tell a
        ' finished first pass from one that threw or returned early.
        Dim primeraParteCompleta As Boolean = False

        mvarOleDbConnection = Nothing

        Try
            If Not VersionCompleta Then
                ' The summary template and the full template are different files under
                ' systemPath\System. The full one must also hold a second worksheet and the sheet
                ' named by ResultadosGeneralesCompleto, because the second pass uses both.
                pathNameBinFile = Path.Combine(systemPath, "System", "ERNCVASEG.bin")
            Else
                pathNameBinFile = Path.Combine(systemPath, "System", "ERNCVASEGCOMP.bin")
            End If

            ' A missing template ends the method quietly, with no file created and no exception
            ' raised. The second pass is also skipped, since primeraParteCompleta is still False.
            If Not File.Exists(pathNameBinFile) Then Exit Sub

            ' An empty name falls back to ERNCVASEG.xls in systemPath. The extension check
            ' ignores case, so "Report.XLS" is kept as given.
            If archivoExcel.Length <= 0 Then
                archivoExcel = Path.Combine(systemPath, "ERNCVASEG.xls")
            Else
                If Not archivoExcel.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) Then
                    archivoExcel &= ".xls"
                End If
            End If

            ' The template is copied over the target and overwrites any existing file of that
            ' name. Each run therefore starts from the unfilled template, and earlier results at
            ' this path are replaced.
            File.Copy(pathNameBinFile, archivoExcel, True)

            Dim excelApp As Microsoft.Office.Interop.Excel.Application
            Dim excelWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Dim excelWS As Microsoft.Office.Interop.Excel.Worksheet = Nothing

            ' A fresh Excel instance is used here only for font formatting; the values are written
            ' later through OLE DB. Because the instance is new, the file just opened is item 1 of
            ' its Workbooks collection, and its first worksheet is the one styled.
            excelApp = New Microsoft.Office.Interop.Excel.Application()
            excelApp.Workbooks.Open(archivoExcel)
            excelApp.Workbooks.Item(1).Activate()

            excelWB = excelApp.Workbooks.Item(1)
            excelWS = excelWB.Worksheets(1)

            Dim ArregloProcesosDespues() As System.Diagnostics.Process

            ' Position 0 is skipped. Positions 1 to 4 each map to one color variable, and
            ' positions above 4 match no If and are stored nowhere. With a four-element array,
            ' only the first three colors are set and the fourth stays 0.
            For i As Integer = 1 To NumeroErrorexXCartera.Length - 1
                If i = 1 Then ColorCld1_Antes = DeterminaColorCelda(NumeroErrorexXCartera(i))
                If i = 2 Then ColorCld2_Antes = DeterminaColorCelda(NumeroErrorexXCartera(i))
                If i = 3 Then ColorCld3_Antes = DeterminaColorCelda(NumeroErrorexXCartera(i))
                If i = 4 Then ColorCld4_Antes = DeterminaColorCelda(NumeroErrorexXCartera(i))
            Next

            ' A portfolio with records gets a bold label in the color chosen from its error count.
            ' A portfolio with no records is reset to palette index 1, which is black in Excel's
            ' default palette, and is not bold. Either way the template's own font on C9 to C11 is
            ' replaced.
            If NumeroRegistrosXCartera(1) > 0 Then
                excelWS.Range("C" & 9).Font.ColorIndex = ColorCld1_Antes
                excelWS.Range("C" & 9).Font.Bold = True
            Else
                excelWS.Range("C" & 9).Font.ColorIndex = 1
                excelWS.Range("C" & 9).Font.Bold = False
            End If

            If NumeroRegistrosXCartera(2) > 0 Then
                excelWS.Range("C" & 10).Font.ColorIndex = ColorCld2_Antes
                excelWS.Range("C" & 10).Font.Bold = True
            Else
                excelWS.Range("C" & 10).Font.ColorIndex = 1
                excelWS.Range("C" & 10).Font.Bold = False
            End If

            If NumeroRegistrosXCartera(3) > 0 Then
                excelWS.Range("C" & 11).Font.ColorIndex = ColorCld3_Antes
                excelWS.Range("C" & 11).Font.Bold = True
            Else
                excelWS.Range("C" & 11).Font.ColorIndex = 1
                excelWS.Range("C" & 11).Font.Bold = False
            End If

            ' The styled workbook is saved and Excel shut down before the OLE DB connection opens
            ' the same file, so the two writers never hold it at the same time.
            excelApp.ActiveWorkbook.Save()

            If excelApp IsNot Nothing Then
                If excelApp.ActiveWorkbook IsNot Nothing Then
                    excelApp.ActiveWorkbook.Close()
                End If
                excelApp.Application.Quit()
            End If

            ' ReleaseComObject returns the remaining reference count, so each loop runs until the
            ' wrapper holds none. Children are released before the parent that produced them: the
            ' worksheet first, then the workbook, then the application.
            While Marshal.ReleaseComObject(excelWS) > 0 : End While
            excelWS = Nothing

            While Marshal.ReleaseComObject(excelWB) > 0 : End While
            excelWB = Nothing

            While Marshal.ReleaseComObject(excelApp) > 0 : End While
            excelApp = Nothing

            ' Matamos Todos los EXCEL.EXE posibles
            ArregloProcesosDespues = System.Diagnostics.Process.GetProcessesByName("Excel")
            ' Each process named Excel whose main window title is blank is ended. This includes
            ' the hidden instance started above and also any other windowless Excel process
            ' running at that moment. A process with a visible window is left running.
            For Each Currentp As System.Diagnostics.Process In ArregloProcesosDespues
                Dim vP As String = Currentp.MainWindowTitle
                If vP.Trim = "" Then
                    If Not Currentp.HasExited Then
                        Currentp.Kill()
                        Currentp.Close()
                    End If
                End If
            Next

            ' Sheet name from the localized resource. It must match a sheet in the summary
            ' template exactly, because every UPDATE below addresses a range as [name$D4:D4].
            Dim mHojaBase As String = My.Resources.Idioma.ResultadosGenerales

            mvarOleDbConnection = New OleDb.OleDbConnection
            mvarOleDbConnection.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" _
                & archivoExcel _
                & ";Extended Properties=""Excel 8.0;HDR=YES"""


            ' The real connection uses HDR=NO. Without a header row, the ACE provider names the
            ' single column of each one-cell range F1, which is the column every UPDATE sets. The
            ' HDR=YES string built just above serves only as the text to rewrite.
            mvarOleDbConnection = New OleDb.OleDbConnection(mvarOleDbConnection.ConnectionString.Replace("HDR=YES", "HDR=NO"))
            mvarOleDbConnection.Open()

            ' One command object serves every statement, and CommandText is replaced each time.
            ' After each parameterized call, Parameters must be cleared so the next statement does
            ' not carry a leftover value.
            Dim Command As New OleDb.OleDbCommand
            Command.Connection = mvarOleDbConnection

            ' The test holds for either value of VersionCompleta, so this summary sheet is filled
            ' in both modes.
            If VersionCompleta Or Not VersionCompleta Then

                ' Now is turned into text with the current culture's default date-time format, so
                ' D4 reads differently under different regional settings. mvarFechaCorte, a member
                ' of the partial class, goes into D5 as its string form.
                Command.CommandText = "UPDATE [" & mHojaBase & "$D4:D4] SET F1 = '" & Now & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$D5:D5] SET F1 = '" & mvarFechaCorte & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$D6:D6] SET F1 = 'WELTEZO, Evaluación de Riesgos Naturales'"
                Command.ExecuteNonQuery()

                ' The path is passed as a positional ? parameter instead of being pasted into the
                ' SQL, so quotes inside a path cannot break the statement. OLE DB matches
                ' parameters by order, and the name F1 given to AddWithValue plays no part in
                ' matching. A Nothing path blanks D9 instead.
                If RutaIndep IsNot Nothing Then
                    Command.CommandText = "UPDATE [" & mHojaBase & "$D9:D9] SET F1 = ?"
                    Command.Parameters.AddWithValue("F1", RutaIndep)
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()
                Else
                    Command.CommandText = "UPDATE [" & mHojaBase & "$D9:D9] SET F1 = ''"
                    Command.ExecuteNonQuery()
                End If

                If RutaColect IsNot Nothing Then
                    Command.CommandText = "UPDATE [" & mHojaBase & "$D10:D10] SET F1 = ?"
                    Command.Parameters.AddWithValue("F1", RutaColect)
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()
                Else
                    Command.CommandText = "UPDATE [" & mHojaBase & "$D10:D10] SET F1 = ''"
                    Command.ExecuteNonQuery()
                End If

                If RutaRiesgoNoVal IsNot Nothing Then
                    Command.CommandText = "UPDATE [" & mHojaBase & "$D11:D11] SET F1 = ?"
                    Command.Parameters.AddWithValue("F1", RutaRiesgoNoVal)
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()
                Else
                    Command.CommandText = "UPDATE [" & mHojaBase & "$D11:D11] SET F1 = ''"
                    Command.ExecuteNonQuery()
                End If

                ' Counts appear only when the portfolio has records and its path was given;
                ' otherwise E, F and G of that row are blanked. For example, 120 records, 3 errors
                ' and 5 warnings at index 1 fill E9 to G9 with the texts 120, 3 and 5.
                If NumeroRegistrosXCartera(1) > 0 And RutaIndep IsNot Nothing Then
                    Command.CommandText = "UPDATE [" & mHojaBase & "$E9:E9] SET F1 =  '" & NumeroRegistrosXCartera(1).ToString & "'" : Command.ExecuteNonQuery()
                    Command.CommandText = "UPDATE [" & mHojaBase & "$F9:F9] SET F1 = '" & NumeroErrorexXCartera(1).ToString & "'" : Command.ExecuteNonQuery()
                    Command.CommandText = "UPDATE [" & mHojaBase & "$G9:G9] SET F1 = '" & NumeroAdvertenciasXCartera(1).ToString & "'" : Command.ExecuteNonQuery()
                Else
                    Command.CommandText = "UPDATE [" & mHojaBase & "$E9:E9] SET F1 =  ''" : Command.ExecuteNonQuery()
                    Command.CommandText = "UPDATE [" & mHojaBase & "$F9:F9] SET F1 = ''" : Command.ExecuteNonQuery()
                    Command.CommandText = "UPDATE [" & mHojaBase & "$G9:G9] SET F1 = ''" : Command.ExecuteNonQuery()
                End If

                ' Same rule for row 10, using index 2 and RutaColect.
                If NumeroRegistrosXCartera(2) > 0 And RutaColect IsNot Nothing Then
                    Command.CommandText = "UPDATE [" & mHojaBase & "$E10:E10] SET F1 = '" & NumeroRegistrosXCartera(2).ToString & "'" : Command.ExecuteNonQuery()
                    Command.CommandText = "UPDATE [" & mHojaBase & "$F10:F10] SET F1 = '" & NumeroErrorexXCartera(2).ToString & "'" : Command.ExecuteNonQuery()
                    Command.CommandText = "UPDATE [" & mHojaBase & "$G10:G10] SET F1 = '" & NumeroAdvertenciasXCartera(2).ToString & "'" : Command.ExecuteNonQuery()
                Else
                    Command.CommandText = "UPDATE [" & mHojaBase & "$E10:E10] SET F1 = ''" : Command.ExecuteNonQuery()
                    Command.CommandText = "UPDATE [" & mHojaBase & "$F10:F10] SET F1 = ''" : Command.ExecuteNonQuery()
                    Command.CommandText = "UPDATE [" & mHojaBase & "$G10:G10] SET F1 = ''" : Command.ExecuteNonQuery()
                End If

                ' Same rule for row 11, using index 3 and RutaRiesgoNoVal.
                If NumeroRegistrosXCartera(3) > 0 And RutaRiesgoNoVal IsNot Nothing Then
                    Command.CommandText = "UPDATE [" & mHojaBase & "$E11:E11] SET F1 = '" & NumeroRegistrosXCartera(3).ToString & "'" : Command.ExecuteNonQuery()
                    Command.CommandText = "UPDATE [" & mHojaBase & "$F11:F11] SET F1 = '" & NumeroErrorexXCartera(3).ToString & "'" : Command.ExecuteNonQuery()
                    Command.CommandText = "UPDATE [" & mHojaBase & "$G11:G11] SET F1= '" & NumeroAdvertenciasXCartera(3).ToString & "'" : Command.ExecuteNonQuery()
                Else
                    Command.CommandText = "UPDATE [" & mHojaBase & "$E11:E11] SET F1=''" : Command.ExecuteNonQuery()
                    Command.CommandText = "UPDATE [" & mHojaBase & "$F11:F11] SET F1 = ''" : Command.ExecuteNonQuery()
                    Command.CommandText = "UPDATE [" & mHojaBase & "$G11:G11] SET F1= ''" : Command.ExecuteNonQuery()
                End If

                ' D15 adds array positions 1 and 3 and VARiesNoVal. F15 adds position 11 and
                ' VRRiesNoVal. The D15 sum is used again below as the denominator of the rate in
                ' D35.
                Command.CommandText = "UPDATE [" & mHojaBase & "$D15:D15] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal, 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$F15:F15] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(11) + VRRiesNoVal, 2) & "'"
                Command.ExecuteNonQuery()

                ' Prima and PrimaDevengada are members of the partial class that expose Total and
                ' Retenida. Each cell adds the matching figure from PrimasRiesgosNoValuables.
                Command.CommandText = "UPDATE [" & mHojaBase & "$D16:D16] SET F1 = '" & VBUtils.FormatCurrency(Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$F16:F16] SET F1 = '" & VBUtils.FormatCurrency(Prima.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2) & "'"
                Command.ExecuteNonQuery()

                ' The PML table needs at least nine rows, since rows 0 to 8 are read by position.
                ' It also needs the columns TR, PMLTotal (Moneda) and PMLRetenido (Moneda). A
                ' shorter table raises IndexOutOfRangeException, which surfaces as
                ' SystemException.
                Dim TablaPML As System.Data.DataTable = generaTablaPML_v2()
                Dim tablaPMLRiesgosNoValuables As System.Data.DataTable
                Dim tablaPrimasRiesgosNoValuables As System.Data.DataTable

                Dim PMLTotal_1500 As Double = 0.0
                Dim PMLTotal_2500 As Double = 0.0
                Dim PMLRetenido_1500 As Double = 0.0
                Dim PMLRetenido_2500 As Double = 0.0

                ' An upper bound of 8 gives nine elements, one per PML row. The array is passed to
                ' the non-valuable PML builder.
                Dim PMLTotal_FIL(8) As Double

                Dim RP As Integer = 0
                Dim i As Integer = 0

                ' Pasamos los PML Totales a vector
                For i = 0 To 8
                    PMLTotal_FIL(i) = ConvierteADouble(AgregaValorCampo(TablaPML.Rows.Item(i)("PMLTotal (Moneda)")), 1)
                Next

                ' Tabla con PML ampliado de Riesgos No Valuables
                tablaPMLRiesgosNoValuables = generaTablaPMLRiesgoNoValuables_v2(VARiesNoVal, VRRiesNoVal, PMLTotal_FIL, SumasAseguradasRiesgosValuables)

                ' Tabla con Primas de Riesgos No Valuables
                tablaPrimasRiesgosNoValuables = generaTablaDePrimasRiesgosNoValuables_v2(VARiesNoVal, VRRiesNoVal, PrimasRiesgosNoValuables)


                ' Only the first seven rows are searched for a TR of 1500; the first match sets
                ' all four values and ends the loop. For example, TR values 10, 50, 100, 250, 500,
                ' 1000 and 1500 match at index 6. If none of the seven rows holds 1500, the four
                ' values stay 0.0 and D17, F17, D18 and F18 are written from zeros.
                For i = 1 To 7
                    RP = TablaPML.Rows.Item(i - 1)("TR")
                    If RP = 1500 Then
                        PMLTotal_1500 = ConvierteADouble(AgregaValorCampo(TablaPML.Rows.Item(i - 1)("PMLTotal (Moneda)")), 1) + ConvierteADouble(AgregaValorCampo(tablaPMLRiesgosNoValuables.Rows.Item(i - 1)("PMLTotal (Moneda)")), 1)
                        ' Unlike the two sums beside them, these two values are ratios of the
                        ' valuable-risk PML alone. For example, a PMLTotal of 2,000,000 over
                        ' SumasAseguradasRiesgosValuables of 80,000,000 gives 0.025, which D18
                        ' shows as 2.5 with two decimals. The retained ratio divides by array
                        ' position 11 instead.
                        PMLTotal_2500 = DivideDouble(ConvierteADouble(AgregaValorCampo(TablaPML.Rows.Item(i - 1)("PMLTotal (Moneda)")), 1), SumasAseguradasRiesgosValuables)
                        PMLRetenido_1500 = ConvierteADouble(AgregaValorCampo(TablaPML.Rows.Item(i - 1)("PMLRetenido (Moneda)")), 1) + ConvierteADouble(AgregaValorCampo(tablaPMLRiesgosNoValuables.Rows.Item(i - 1)("PMLRetenido (Moneda)")), 1)
                        PMLRetenido_2500 = DivideDouble(ConvierteADouble(AgregaValorCampo(TablaPML.Rows.Item(i - 1)("PMLRetenido (Moneda)")), 1), ValoresInformacionComplementaria(11))
                        Exit For
                    End If
                Next

                ' The references are dropped here, but the tables are not disposed in this pass.
                TablaPML = Nothing
                tablaPMLRiesgosNoValuables = Nothing

                Command.CommandText = "UPDATE [" & mHojaBase & "$D17:D17] SET F1 = '" & VBUtils.FormatCurrency(PMLTotal_1500, 2) & "'"
                Command.ExecuteNonQuery()
                Command.CommandText = "UPDATE [" & mHojaBase & "$F17:F17] SET F1 = '" & VBUtils.FormatCurrency(PMLRetenido_1500, 2) & "'"
                Command.ExecuteNonQuery()

                ' The ratios are scaled by 100 and a literal % is appended, so the cell receives
                ' text rather than an Excel percentage value.
                Command.CommandText = "UPDATE [" & mHojaBase & "$D18:D18] SET F1 = '" & VBUtils.FormatNumber(PMLTotal_2500 * 100, 2) & "%'"
                Command.ExecuteNonQuery()
                Command.CommandText = "UPDATE [" & mHojaBase & "$F18:F18] SET F1 = '" & VBUtils.FormatNumber(PMLRetenido_2500 * 100, 2) & "%'"
                Command.ExecuteNonQuery()

                ' Row 19 adds mvarPrimaEmitidaTotalDevengada and mvarPrimaEmitidaRetenidaDevengada
                ' to the PrimaDevengada pair.
                Command.CommandText = "UPDATE [" & mHojaBase & "$D19:D19] SET F1 = '" & VBUtils.FormatCurrency(PrimaDevengada.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$F19:F19] SET F1= '" & VBUtils.FormatCurrency(PrimaDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada, 2) & "'"
                Command.ExecuteNonQuery()

                ' Rows 25 to 34 copy single array positions or inputs without combining them.
                ' Array positions map to cells in this order: 0, 12, 13, 7, 8, 9, 10, then 1 to 4,
                ' then 5 and 6. Reordering the array means rewriting these cells.
                Command.CommandText = "UPDATE [" & mHojaBase & "$D25:D25] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(0), 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$D26:D26] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(12), 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$F26:F26] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(13), 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$D27:D27] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(7), 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$F27:F27] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(8), 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$D28:D28] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(9), 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$F28:F28] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(10), 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$D29:D29] SET F1 = '" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$F29:F29] SET F1 = '" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$D30:D30] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1), 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$F30:F30] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(2), 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$D31:D31] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(3), 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$F31:F31] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(4), 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$D32:D32] SET F1 = '" & VBUtils.FormatCurrency(VARiesNoVal, 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$F32:F32] SET F1 = '" & VBUtils.FormatCurrency(VRRiesNoVal, 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$D33:D33] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(5), 2) & "'"
                Command.ExecuteNonQuery()

                Command.CommandText = "UPDATE [" & mHojaBase & "$D34:D34] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(6), 2) & "'"
                Command.ExecuteNonQuery()

                ' The rate is per thousand: the D16 premium over the D15 sum, times 1000. For
                ' example, 60,000 over 40,000,000 is 0.0015, which gives 1.5. The number is
                ' formatted to three decimals, and then al millar is appended.
                Command.CommandText = "UPDATE [" & mHojaBase & "$D35:D35] SET F1 = '" & VBUtils.FormatNumber((DivideDouble(Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal)) * 1000, 3) & " al millar'"
                Command.ExecuteNonQuery()

                ' InfoResGra is a format string whose placeholder receives the literal 2.0.0.
                Command.CommandText = "UPDATE [" & mHojaBase & "$C36:C36] SET F1 = '" & String.Format(My.Resources.Idioma.InfoResGra, "2.0.0") & "'"
                Command.ExecuteNonQuery()
            End If

            primeraParteCompleta = True

        Catch ex As Exception
            ' Any failure in the first pass is rethrown as a SystemException that carries only the
            ' original message. The Finally block then closes the connection and skips the second
            ' pass.
            Throw New System.SystemException(ex.Message)
        Finally
            ' Closing here frees the file before the second pass opens it again, both in Excel and
            ' through a fresh connection.
            If mvarOleDbConnection IsNot Nothing Then mvarOleDbConnection.Close()

            ' This pass sits in the Finally block, so it runs when the full version is asked
            ' for and the first block has finished. It is skipped when the first block has
            ' thrown or has left through Exit Sub.
            If VersionCompleta AndAlso primeraParteCompleta Then

                Dim excelAppCompleto As Microsoft.Office.Interop.Excel.Application
                Dim excelWBCompleto As Microsoft.Office.Interop.Excel.Workbook = Nothing
                Dim excelWSCompleto As Microsoft.Office.Interop.Excel.Worksheet = Nothing

                ' A second Excel instance reopens the finished file to style worksheet 2. It
                ' follows the same open, style, save, quit, release and process-sweep order as the
                ' first pass.
                excelAppCompleto = New Microsoft.Office.Interop.Excel.Application()
                excelAppCompleto.Workbooks.Open(archivoExcel)
                excelAppCompleto.Workbooks.Item(1).Activate()

                excelWBCompleto = excelAppCompleto.Workbooks.Item(1)
                excelWSCompleto = excelWBCompleto.Worksheets(2)

                Dim ArregloProcesosDespues() As System.Diagnostics.Process

                ' The colors are recomputed from the same, unchanged error counts, so they equal
                ' those of the first pass.
                For i As Integer = 1 To NumeroErrorexXCartera.Length - 1
                    If i = 1 Then ColorCld1_Antes = DeterminaColorCelda(NumeroErrorexXCartera(i))
                    If i = 2 Then ColorCld2_Antes = DeterminaColorCelda(NumeroErrorexXCartera(i))
                    If i = 3 Then ColorCld3_Antes = DeterminaColorCelda(NumeroErrorexXCartera(i))
                    If i = 4 Then ColorCld4_Antes = DeterminaColorCelda(NumeroErrorexXCartera(i))
                Next

                If NumeroRegistrosXCartera(1) > 0 Then
                    excelWSCompleto.Range("C" & 9).Font.ColorIndex = ColorCld1_Antes
                    excelWSCompleto.Range("C" & 9).Font.Bold = True
                Else
                    excelWSCompleto.Range("C" & 9).Font.ColorIndex = 1
                    excelWSCompleto.Range("C" & 9).Font.Bold = False
                End If

                If NumeroRegistrosXCartera(2) > 0 Then
                    excelWSCompleto.Range("C" & 10).Font.ColorIndex = ColorCld2_Antes
                    excelWSCompleto.Range("C" & 10).Font.Bold = True
                Else
                    excelWSCompleto.Range("C" & 10).Font.ColorIndex = 1
                    excelWSCompleto.Range("C" & 10).Font.Bold = False
                End If

                If NumeroRegistrosXCartera(3) > 0 Then
                    excelWSCompleto.Range("C" & 11).Font.ColorIndex = ColorCld3_Antes
                    excelWSCompleto.Range("C" & 11).Font.Bold = True
                Else
                    excelWSCompleto.Range("C" & 11).Font.ColorIndex = 1
                    excelWSCompleto.Range("C" & 11).Font.Bold = False
                End If

                ' The workbook is saved and closed before the OLE DB writes, for the same reason
                ' as in the first pass.
                excelAppCompleto.ActiveWorkbook.Save()

                If excelAppCompleto IsNot Nothing Then
                    If excelAppCompleto.ActiveWorkbook IsNot Nothing Then
                        excelAppCompleto.ActiveWorkbook.Close()
                    End If
                    excelAppCompleto.Application.Quit()
                End If

                While Marshal.ReleaseComObject(excelWSCompleto) > 0 : End While
                excelWSCompleto = Nothing

                While Marshal.ReleaseComObject(excelWBCompleto) > 0 : End While
                excelWBCompleto = Nothing

                While Marshal.ReleaseComObject(excelAppCompleto) > 0 : End While
                excelAppCompleto = Nothing

                ' Matamos Todos los EXCEL.EXE posibles
                ArregloProcesosDespues = System.Diagnostics.Process.GetProcessesByName("Excel")
                For Each Currentp As System.Diagnostics.Process In ArregloProcesosDespues
                    Dim vP As String = Currentp.MainWindowTitle
                    If vP.Trim = "" Then
                        If Not Currentp.HasExited Then
                            Currentp.Kill()
                            Currentp.Close()
                        End If
                    End If
                Next

                ' The full sheet's name comes from a different resource and must exist in the full
                ' template. Its header block sits one row lower than the summary sheet's: D5 to D7
                ' instead of D4 to D6.
                Dim mHojaBase As String = My.Resources.Idioma.ResultadosGeneralesCompleto

                mvarOleDbConnection = New OleDb.OleDbConnection

                mvarOleDbConnection.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" _
                    & archivoExcel _
                        & ";Extended Properties=""Excel 8.0;HDR=YES"""

                ' HDR=NO again, so each one-cell range exposes its column as F1.
                mvarOleDbConnection = New OleDb.OleDbConnection(mvarOleDbConnection.ConnectionString.Replace("HDR=YES", "HDR=NO"))
                mvarOleDbConnection.Open()

                Dim Command As New OleDb.OleDbCommand
                Command.Connection = mvarOleDbConnection

                ' Errors here are wrapped the same way. Because this code runs inside the outer
                ' Finally, the wrapped exception leaves the method directly.
                Try
                    ' Como todos los OFFSETs son iguales - empiezo a definir celdas.
                    ' Datos Generales Riesgos NO Valuables
                    Command.CommandText = "UPDATE [" & mHojaBase & "$D5:D5] SET F1 = '" & Now.ToString("dd/MM/yyyy") & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$D6:D6] SET F1 = '" & mvarFechaCorte & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$D7:D7] SET F1 = 'WELTEZO, Evaluación de Riesgos Naturales'"
                    Command.ExecuteNonQuery()

                    If RutaIndep IsNot Nothing Then
                        Command.CommandText = "UPDATE [" & mHojaBase & "$D9:D9] SET F1 = ?"
                        Command.Parameters.AddWithValue("F1", RutaIndep)
                        Command.ExecuteNonQuery()
                        Command.Parameters.Clear()
                    Else
                        Command.CommandText = "UPDATE [" & mHojaBase & "$D9:D9] SET F1 = ''"
                        Command.ExecuteNonQuery()
                    End If

                    If RutaColect IsNot Nothing Then
                        Command.CommandText = "UPDATE [" & mHojaBase & "$D10:D10] SET F1 = ?"
                        Command.Parameters.AddWithValue("F1", RutaColect)
                        Command.ExecuteNonQuery()
                        Command.Parameters.Clear()
                    Else
                        Command.CommandText = "UPDATE [" & mHojaBase & "$D10:D10] SET F1 = ''"
                        Command.ExecuteNonQuery()
                    End If

                    If RutaRiesgoNoVal IsNot Nothing Then
                        Command.CommandText = "UPDATE [" & mHojaBase & "$D11:D11] SET F1 = ?"
                        Command.Parameters.AddWithValue("F1", RutaRiesgoNoVal)
                        Command.ExecuteNonQuery()
                        Command.Parameters.Clear()
                    Else
                        Command.CommandText = "UPDATE [" & mHojaBase & "$D11:D11] SET F1 = ''"
                        Command.ExecuteNonQuery()
                    End If

                    ' The amount rows follow one column pattern: E holds the combined figure, F
                    ' the part from array positions or the Prima objects, and G the non-valuable
                    ' part, so E equals F plus G. Row 16 uses positions 1 and 3 with VARiesNoVal.
                    ' Row 17 uses positions 2 and 4 with VRRiesNoVal.
                    Command.CommandText = "UPDATE [" & mHojaBase & "$E16:E16] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F16:F16] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3), 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$G16:G16] SET F1='" & VBUtils.FormatCurrency(VARiesNoVal, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$E17:E17] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4) + VRRiesNoVal, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F17:F17] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4), 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$G17:G17] SET F1='" & VBUtils.FormatCurrency(VRRiesNoVal, 2) & "'"
                    Command.ExecuteNonQuery()

                    ' Como todos los OFFSETs son iguales, empiezo a modificar.
                    ' Datos Generales Todas las Tablas
                    Dim Porcentaje As Double = 0.0
                    ' Row 18 divides each column's row-17 amount by its row-16 amount. For
                    ' example, 30,000,000 over 40,000,000 is 0.75, written as 75 with two decimals
                    ' and a %. In column G the ratio is VRRiesNoVal over VARiesNoVal.
                    Porcentaje = DivideDouble(ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4) + VRRiesNoVal, ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal)

                    Command.CommandText = "UPDATE [" & mHojaBase & "$E18:E18] SET F1='" & VBUtils.FormatNumber(Porcentaje * 100, 2) & "%'"
                    Command.ExecuteNonQuery()

                    Porcentaje = DivideDouble(ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4), ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3))

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F18:F18] SET F1='" & VBUtils.FormatNumber(Porcentaje * 100, 2) & "%'"
                    Command.ExecuteNonQuery()

                    Porcentaje = DivideDouble(VRRiesNoVal, VARiesNoVal)

                    Command.CommandText = "UPDATE [" & mHojaBase & "$G18:G18] SET F1='" & VBUtils.FormatNumber(Porcentaje * 100, 2) & "%'"
                    Command.ExecuteNonQuery()

                    ' Usado para valores numericos de los PML
                    Porcentaje = 0.0
                    Dim valorTemporal As Double = 0.0

                    ' Empezamos a definir las celdas relativas a la tabla PML
                    ' Tabla PML (Total y Retenido)
                    Dim TablaPML As System.Data.DataTable = generaTablaPML_v2()

                    Dim PMLTotal_1500 As Double = 0.0
                    Dim PMLTotal_2500 As Double = 0.0
                    Dim PMLTotal_RNVs As Double = 0.0
                    Dim PMLRetenido_1500 As Double = 0.0
                    Dim PMLRetenido_2500 As Double = 0.0
                    Dim PMLRetenido_RNVs As Double = 0.0

                    Dim PMLTotal_FIL(8) As Double

                    Dim RP As Integer = 0
                    Dim i As Integer = 0

                    For i = 0 To 8
                        PMLTotal_FIL(i) = ConvierteADouble(AgregaValorCampo(TablaPML.Rows.Item(i)("PMLTotal (Moneda)")), 1)
                    Next

                    ' Tabla con PML ampliado de Riesgos No Valuables
                    Dim tablaPMLRiesgosNoValuables As System.Data.DataTable
                    tablaPMLRiesgosNoValuables = generaTablaPMLRiesgoNoValuables_v2(VARiesNoVal, VRRiesNoVal, PMLTotal_FIL, SumasAseguradasRiesgosValuables)


                    ' En lugar de BUSCAR, compruebo valores.
                    For i = 1 To 7
                        RP = TablaPML.Rows.Item(i - 1)("TR")
                        If RP = 1500 Then
                            PMLTotal_1500 = ConvierteADouble(AgregaValorCampo(TablaPML.Rows.Item(i - 1)("PMLTotal (Moneda)")), 1) + ConvierteADouble(AgregaValorCampo(tablaPMLRiesgosNoValuables.Rows.Item(i - 1)("PMLTotal (Moneda)")), 1)

                            Command.CommandText = "UPDATE [" & mHojaBase & "$E19:E19] SET F1='" & VBUtils.FormatCurrency(PMLTotal_1500, 2) & "'"
                            Command.ExecuteNonQuery()

                            ' Here the variable holds the valuable-risk PML as a currency amount,
                            ' not the ratio it held in the summary pass.
                            PMLTotal_2500 = ConvierteADouble(AgregaValorCampo(TablaPML.Rows.Item(i - 1)("PMLTotal (Moneda)")), 1)

                            Command.CommandText = "UPDATE [" & mHojaBase & "$F19:F19] SET F1='" & VBUtils.FormatCurrency(PMLTotal_2500, 2) & "'"
                            Command.ExecuteNonQuery()

                            PMLTotal_RNVs = ConvierteADouble(AgregaValorCampo(tablaPMLRiesgosNoValuables.Rows.Item(i - 1)("PMLTotal (Moneda)")), 1)

                            Command.CommandText = "UPDATE [" & mHojaBase & "$G19:G19] SET F1='" & VBUtils.FormatCurrency(PMLTotal_RNVs, 2) & "'"
                            Command.ExecuteNonQuery()

                            ' Each row-20 cell divides its column's row-19 amount by the row-16
                            ' denominator of the same column.
                            valorTemporal = DivideDouble(PMLTotal_1500, ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal)

                            Command.CommandText = "UPDATE [" & mHojaBase & "$E20:E20] SET F1='" & VBUtils.FormatNumber(valorTemporal * 100, 2) & "%'"
                            Command.ExecuteNonQuery()

                            valorTemporal = DivideDouble(PMLTotal_2500, ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3))

                            Command.CommandText = "UPDATE [" & mHojaBase & "$F20:F20] SET F1='" & VBUtils.FormatNumber(valorTemporal * 100, 2) & "%'"
                            Command.ExecuteNonQuery()

                            valorTemporal = DivideDouble(PMLTotal_RNVs, VARiesNoVal)

                            Command.CommandText = "UPDATE [" & mHojaBase & "$G20:G20] SET F1='" & VBUtils.FormatNumber(valorTemporal * 100, 2) & "%'"
                            Command.ExecuteNonQuery()

                            PMLRetenido_1500 = ConvierteADouble(AgregaValorCampo(TablaPML.Rows.Item(i - 1)("PMLRetenido (Moneda)")), 1) + ConvierteADouble(AgregaValorCampo(tablaPMLRiesgosNoValuables.Rows.Item(i - 1)("PMLRetenido (Moneda)")), 1)

                            Command.CommandText = "UPDATE [" & mHojaBase & "$E22:E22] SET F1='" & VBUtils.FormatCurrency(PMLRetenido_1500, 2) & "'"
                            Command.ExecuteNonQuery()

                            PMLRetenido_2500 = ConvierteADouble(AgregaValorCampo(TablaPML.Rows.Item(i - 1)("PMLRetenido (Moneda)")), 1)

                            Command.CommandText = "UPDATE [" & mHojaBase & "$F22:F22] SET F1='" & VBUtils.FormatCurrency(PMLRetenido_2500, 2) & "'"
                            Command.ExecuteNonQuery()

                            PMLRetenido_RNVs = ConvierteADouble(AgregaValorCampo(tablaPMLRiesgosNoValuables.Rows.Item(i - 1)("PMLRetenido (Moneda)")), 1)

                            Command.CommandText = "UPDATE [" & mHojaBase & "$G22:G22] SET F1='" & VBUtils.FormatCurrency(PMLRetenido_RNVs, 2) & "'"
                            Command.ExecuteNonQuery()

                            ' Retained rates use different denominators per column: E23 uses
                            ' position 11 plus VRRiesNoVal, F23 uses positions 2 plus 4, and G23
                            ' uses VRRiesNoVal.
                            valorTemporal = DivideDouble(PMLRetenido_1500, ValoresInformacionComplementaria(11) + VRRiesNoVal)

                            Command.CommandText = "UPDATE [" & mHojaBase & "$E23:E23] SET F1='" & VBUtils.FormatNumber(valorTemporal * 100, 2) & "%'"
                            Command.ExecuteNonQuery()

                            valorTemporal = DivideDouble(PMLRetenido_2500, ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4))

                            Command.CommandText = "UPDATE [" & mHojaBase & "$F23:F23] SET F1='" & VBUtils.FormatNumber(valorTemporal * 100, 2) & "%'"
                            Command.ExecuteNonQuery()

                            valorTemporal = DivideDouble(PMLRetenido_RNVs, VRRiesNoVal)

                            Command.CommandText = "UPDATE [" & mHojaBase & "$G23:G23] SET F1='" & VBUtils.FormatNumber(valorTemporal * 100, 2) & "%'"
                            Command.ExecuteNonQuery()

                            Exit For
                        End If
                    Next

                    ' Información Complementaria - Primas
                    Command.CommandText = "UPDATE [" & mHojaBase & "$E25:E25] SET F1='" & VBUtils.FormatCurrency(Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE  [" & mHojaBase & "$F25:F25] SET F1='" & VBUtils.FormatCurrency(Prima.Total, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$G25:G25] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$E26:E26] SET F1='" & VBUtils.FormatCurrency(PrimaDevengada.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F26:F26] SET F1='" & VBUtils.FormatCurrency(PrimaDevengada.Total, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$G26:G26] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$E27:E27] SET F1='" & VBUtils.FormatCurrency(PrimaNoDevengada.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalNoDevengada, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F27:F27] SET F1='" & VBUtils.FormatCurrency(PrimaNoDevengada.Total, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$G27:G27] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalNoDevengada, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$E28:E28] SET F1='" & VBUtils.FormatCurrency(Prima.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F28:F28] SET F1='" & VBUtils.FormatCurrency(Prima.Retenida, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$G28:G28] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$E29:E29] SET F1='" & VBUtils.FormatCurrency(PrimaDevengada.Retenida + PrimaNoDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F29:F29] SET F1='" & VBUtils.FormatCurrency(PrimaNoDevengada.Retenida + PrimaDevengada.Retenida, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$G29:G29] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$E30:E30] SET F1='" & VBUtils.FormatCurrency(PrimaDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F30:F30] SET F1='" & VBUtils.FormatCurrency(PrimaDevengada.Retenida, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$G30:G30] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$E31:E31] SET F1='" & VBUtils.FormatCurrency(PrimaNoDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F31:F31] SET F1='" & VBUtils.FormatCurrency(PrimaNoDevengada.Retenida, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$G31:G31] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2) & "'"
                    Command.ExecuteNonQuery()

                    ' Información Complementaria - Sumas Aseguradas
                    Command.CommandText = "UPDATE [" & mHojaBase & "$E35:E35] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(0), 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F35:F35] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(0), 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$E36:E36] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal, 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F36:F36] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3), 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$G36:G36] SET F1='" & VBUtils.FormatCurrency(VARiesNoVal, 2) & "'"
                    Command.ExecuteNonQuery()

                    ' Position 12 fills both E37 and F37, and G37 receives a fixed dash string.
                    Command.CommandText = "UPDATE [" & mHojaBase & "$E37:E37] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(12), 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F37:F37] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(12), 2) & "'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$G37:G37] SET F1='- - - - -'"
                    Command.ExecuteNonQuery()

                    ' Información Complementaria - Tasa Prima Media Bruta (‰)
                    Command.CommandText = "UPDATE [" & mHojaBase & "$E38:E38] SET F1='" & VBUtils.FormatNumber((DivideDouble(Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, ValoresInformacionComplementaria(0))) * 1000, 3) & " al millar'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F38:F38] SET F1='" & VBUtils.FormatNumber((DivideDouble(Prima.Total, ValoresInformacionComplementaria(0))) * 1000, 3) & " al millar'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$E39:E39] SET F1='" & VBUtils.FormatNumber((DivideDouble(Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal)) * 1000, 3) & " al millar'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$F39:F39] SET F1='" & VBUtils.FormatNumber((DivideDouble(Prima.Total, ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3))) * 1000, 3) & " al millar'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$G39:G39] SET F1='" & VBUtils.FormatNumber((DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, VARiesNoVal)) * 1000, 3) & " al millar'"
                    Command.ExecuteNonQuery()

                    Command.CommandText = "UPDATE [" & mHojaBase & "$C41:C41] SET F1='" & String.Format(My.Resources.Idioma.InfoResGra, "2.0.0") & "'"
                    Command.ExecuteNonQuery()

                    ' Vamos con los PML ...

                    Dim IIs As Integer = 0

                    Dim PMLTotal_iRP As Double = 0.0
                    Dim PMLRetenido_iRP As Double = 0.0
                    Dim TasaPML_Total_iRP As Double = 0.0
                    Dim TasaPML_Retenido_iRP As Double = 0.0
                    ' SIAS_Total equals the E16 amount, and SIAS_Retenido equals the E23
                    ' denominator. Every row of the PML table below is therefore measured against
                    ' the same two bases.
                    Dim SIAS_Total As Double = ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal
                    Dim SIAS_Retenido As Double = ValoresInformacionComplementaria(11) + VRRiesNoVal

                    ' All nine PML rows are written here, including the two beyond the seven that
                    ' the 1500 search inspects. IIs counts from 0, so row RiesgoPML lands on sheet
                    ' row 44 plus RiesgoPML: the first on 45, the ninth on 53.
                    For RiesgoPML As Integer = 1 To 9
                        RP = TablaPML.Rows.Item(RiesgoPML - 1)("TR")

                        Command.CommandText = "UPDATE [" & mHojaBase & "$C" & 45 + IIs & ":C" & 45 + IIs & "] SET F1='" & RP & "'"
                        Command.ExecuteNonQuery()

                        PMLTotal_iRP = ConvierteADouble(AgregaValorCampo(TablaPML.Rows.Item(RiesgoPML - 1)("PMLTotal (Moneda)")), 1) + ConvierteADouble(AgregaValorCampo(tablaPMLRiesgosNoValuables.Rows.Item(RiesgoPML - 1)("PMLTotal (Moneda)")), 1)

                        Command.CommandText = "UPDATE [" & mHojaBase & "$D" & 45 + IIs & ":D" & 45 + IIs & "] SET F1='" & VBUtils.FormatCurrency(PMLTotal_iRP, 2) & "'"
                        Command.ExecuteNonQuery()

                        ' The product by 100 is taken before the division, so the result is
                        ' already a percent. For example, a combined PML of 3,000,000 against a
                        ' SIAS_Total of 120,000,000 gives 2.5, written with two decimals and a %.
                        TasaPML_Total_iRP = DivideDouble((PMLTotal_iRP * 100), SIAS_Total)

                        Command.CommandText = "UPDATE [" & mHojaBase & "$E" & 45 + IIs & ":E" & 45 + IIs & "] SET F1='" & VBUtils.FormatNumber(TasaPML_Total_iRP, 2) & "%'"
                        Command.ExecuteNonQuery()

                        PMLRetenido_iRP = ConvierteADouble(AgregaValorCampo(TablaPML.Rows.Item(RiesgoPML - 1)("PMLRetenido (Moneda)")), 1) + ConvierteADouble(AgregaValorCampo(tablaPMLRiesgosNoValuables.Rows.Item(RiesgoPML - 1)("PMLRetenido (Moneda)")), 1)

                        Command.CommandText = "UPDATE [" & mHojaBase & "$F" & 45 + IIs & ":F" & 45 + IIs & "] SET F1='" & VBUtils.FormatCurrency(PMLRetenido_iRP, 2) & "'"
                        Command.ExecuteNonQuery()

                        TasaPML_Retenido_iRP = DivideDouble((PMLRetenido_iRP * 100), SIAS_Retenido)

                        Command.CommandText = "UPDATE [" & mHojaBase & "$G" & 45 + IIs & ":G" & 45 + IIs & "] SET F1='" & VBUtils.FormatNumber(TasaPML_Retenido_iRP, 2) & "%'"
                        Command.ExecuteNonQuery()

                        IIs += 1
                    Next

                    IIs = 0

                    ' Both PML tables are disposed here because nothing after this point reads
                    ' them.
                    TablaPML.Dispose()
                    tablaPMLRiesgosNoValuables.Dispose()

                    TablaPML = Nothing
                    tablaPMLRiesgosNoValuables = Nothing

                    ' Escenarios Criticos
                    Dim TablaCarterasCriticas As System.Data.DataTable = Nothing
                    Dim TablaEscenariosCriticos As System.Data.DataTable = Nothing
                    Dim NombreEscenarioCritico As String = Nothing

                    ' Right after this call, the tables are read from these two variables, so the
                    ' call must fill them through its arguments. Each table must provide at least
                    ' five rows with a Nombre column, since positions 0 to 4 are read.
                    generaTablasEscenariosCriticos(5, TablaCarterasCriticas, TablaEscenariosCriticos)

                    ' Escribimos los nombres de los escenarios - cartera
                    IIs = 0
                    ' Names go to D58 through D62 as a parameter, so a name containing an
                    ' apostrophe cannot end a SQL literal. Parameters.Clear keeps each statement
                    ' to a single value.
                    For EscenariosCarteras As Integer = 0 To 4
                        NombreEscenarioCritico = TablaCarterasCriticas.Rows.Item(EscenariosCarteras)("Nombre")

                        Command.CommandText = "UPDATE [" & mHojaBase & "$D" & 58 + IIs & ":D" & 58 + IIs & "] SET F1=?"
                        Command.Parameters.AddWithValue("F1", NombreEscenarioCritico)
                        Command.ExecuteNonQuery()
                        Command.Parameters.Clear()

                        IIs += 1
                    Next

                    ' Escribimos los nombre de los escenarios - acumulacion
                    IIs = 0
                    ' The second table fills F58 through F62 the same way, so each name sits
                    ' beside the D name at the same position.
                    For EscenariosAcumulacion As Integer = 0 To 4
                        NombreEscenarioCritico = TablaEscenariosCriticos.Rows.Item(EscenariosAcumulacion)("Nombre")

                        Command.CommandText = "UPDATE [" & mHojaBase & "$F" & 58 + IIs & ":F" & 58 + IIs & "] SET F1=?"
                        Command.Parameters.AddWithValue("F1", NombreEscenarioCritico)
                        Command.ExecuteNonQuery()
                        Command.Parameters.Clear()

                        IIs += 1
                    Next

                    ' Both tables are disposed only after both loops have read their Nombre
                    ' values.
                    TablaCarterasCriticas.Dispose()
                    TablaEscenariosCriticos.Dispose()
                    TablaCarterasCriticas = Nothing
                    TablaEscenariosCriticos = Nothing

                Catch ex As Exception
                    Throw New System.SystemException(ex.Message)
                Finally
                    ' Closes the second connection whether or not the full sheet was completed;
                    ' this is the method's last hold on the file.
                    If mvarOleDbConnection IsNot Nothing Then mvarOleDbConnection.Close()
                End Try

            End If

        End Try

    End Sub

#End Region

End Class
