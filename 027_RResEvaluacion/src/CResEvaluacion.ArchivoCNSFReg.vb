' Writes the results of an earthquake premium and PML valuation into an Excel workbook. It copies
' a template and then updates single cells through OLE DB UPDATE statements. The caller's
' per-portfolio counts and complementary values flow into formatted text cells, together with the
' class's Prima, PrimaDevengada and PrimaNoDevengada totals and the tables built by
' generaTablaPML_v2 and generaTablaPMLRiesgoNoValuables_v2. The template must be copied before any
' connection opens, since every UPDATE targets the copy. The "Resultados Generales" sheet is
' filled first and its connection closed. Only when VersionCompleta is set does a second
' connection fill "Resultados Generales Completo" with PML by return period and critical scenario
' names.
Imports R.ClasesVarias
Imports WELTEZO.FileTypes

Partial Public Class CResEvaluacion

#Region "Generación Excel"
    ''' <summary>
    ''' Once the template exists, the arrays are read by fixed index. NumeroRegistrosXCartera is
    ''' read at 1 and 2 always, at 3 only when MostrarRiesgosNoValuables is set and at 4 only when
    ''' VersionCompleta is set; index 0 is never read. The error and warning arrays are read at the
    ''' same index only where the record count is positive and the matching path is set.
    ''' ValoresInformacionComplementaria is read at indices 0 through 13. As a side effect,
    ''' mvarFechaCorte keeps its date but takes the current time of day.
    ''' </summary>
    Public Sub generaArchivoCNSF_Reg(ByVal systemPath As String, _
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
                         ByVal ValoresInformacionComplementaria() As Double, _
                         ByVal MostrarRiesgosNoValuables As Boolean, _
                         Optional ByVal EscribeGoundUp As Boolean = False, _
                         Optional ByVal SP As Boolean = False)

        Dim VersionCompletaBool As Boolean = True
        Dim cadRutaAMB As String
        Dim WBBase As String
        ' Declared outside the Try so that the Finally can close it even when an UPDATE fails. The
        ' same variable is later given a fresh connection for the complete sheet.
        Dim CnMSXInfoPM As OleDb.OleDbConnection

        Dim moneda As String = Nothing   'INDICA EL CARACTER DE LA MONEDA PARA RESULTADOS GENERALES
        Dim NumeroErrorexXCartera1 As Integer = 0
        Dim NumeroErrorexXCartera2 As Integer = 0
        Dim NumeroErrorexXCartera3 As Integer = 0
        Dim NumeroErrorexXCartera4 As Integer = 0

        Dim ElOtroIdioma As String = Nothing
        Dim ElDatoAyuda As String = Nothing
        ' Passed to String.Format with the InfoResGra resource text, which ends up in C36 of the
        ' summary sheet and in C41 of the complete sheet.
        Dim InfoDispo As String = "2.0"

        ' Rebuilds the cutoff with its own year, month and day and the current hour, minute and
        ' second. For example, a cutoff of 31/12 at 00:00:00 taken at 14:05:09 becomes 31/12
        ' 14:05:09. The "hh:mm:ss tt" pattern used later writes it as a 12-hour time with the
        ' culture's AM/PM designator.
        mvarFechaCorte = New Date(mvarFechaCorte.Year, mvarFechaCorte.Month, mvarFechaCorte.Day, Date.Now.Hour, Date.Now.Minute, Date.Now.Second)
        ' Reduces the current culture name to its upper-cased two-letter language part. For
        ' example, "es-MX" becomes "ES". It is only compared against "ES" when choosing the
        ' template.
        ElOtroIdioma = Globalization.CultureInfo.CurrentCulture.Name
        ElOtroIdioma = ElOtroIdioma.Substring(0, 2)
        ElOtroIdioma = ElOtroIdioma.ToUpper

        ' Decimal comma and group dot. This object is handed to every ConvertToDoubleRegional call
        ' that turns PML table cells into Double, so those conversions do not depend on the
        ' culture read above.
        Dim myInfo As New Globalization.NumberFormatInfo()
        myInfo.NumberDecimalSeparator = ","
        myInfo.NumberGroupSeparator = "."
        ' Title text that is written into C3 of the summary sheet.
        ElDatoAyuda = "RESULTADOS DE LA VALUACIÓN DE LA PRIMA DE RIESGO Y PML DE LOS SEGUROS DE TERREMOTO"
        ' Both language branches pick the same files, so only VersionCompleta decides the
        ' template. False gives System\ERNCVASEG.bin under systemPath, and True gives
        ' System\ERNCVASEGCOMP.bin. The two Select cases cover both Boolean values, so cadRutaAMB
        ' is always assigned.
        If ElOtroIdioma = "ES" Then
            Select Case VersionCompleta
                Case False
                    cadRutaAMB = IO.Path.Combine(systemPath, "System", "ERNCVASEG.bin")
                Case True
                    cadRutaAMB = IO.Path.Combine(systemPath, "System", "ERNCVASEGCOMP.bin")
            End Select

        Else
            Select Case VersionCompleta
                Case False
                    cadRutaAMB = IO.Path.Combine(systemPath, "System", "ERNCVASEG.bin")
                Case True
                    cadRutaAMB = IO.Path.Combine(systemPath, "System", "ERNCVASEGCOMP.bin")
            End Select
        End If

        CnMSXInfoPM = Nothing
        Try
            ' A missing template ends the method with no file written and no exception. The
            ' Finally still runs but finds no connection, and the complete-sheet block after the
            ' Try is skipped as well.
            If Not System.IO.File.Exists(cadRutaAMB) Then
                Exit Sub
            End If

            'OBTIENES EL NOMBRE Y EL DIRECTORIO QUE TENDRÁ EL DESGLOSE.

            If archivoExcel.Length <= 0 Then
                ' An empty name places the output as ERNCVASEG.xls in the same System folder that
                ' holds the templates.
                archivoExcel = IO.Path.Combine(systemPath, "System", "ERNCVASEG.xls")
            Else
                ' The comparison is case-sensitive. For example, "Reporte" becomes "Reporte.xls",
                ' while "Reporte.XLS" becomes "Reporte.XLS.xls".
                If archivoExcel.EndsWith(".xls") = False Then
                    archivoExcel = archivoExcel & ".xls"
                End If
            End If

            'COPIAS EL ARCHIVO DEL AMBIENTE CON EL NOMBRE QUE ASIGNASTE
            System.IO.File.Copy(cadRutaAMB, archivoExcel, True)

            'COMIENZA LOS AJUSTES ADECUADOS EN RESULTADOS GENERALES

            WBBase = "Resultados Generales"
            ' The copy just above passes True for overwrite, so an existing file with the output
            ' name is replaced and every run starts from the unfilled template. The ACE OLE DB
            ' 12.0 provider then opens that copy as an Excel 8.0 workbook.
            CnMSXInfoPM = New OleDb.OleDbConnection
            CnMSXInfoPM.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & archivoExcel & ";Extended Properties=""Excel 8.0;HDR=YES"""
            ' Swapping HDR=YES for HDR=NO makes the provider treat the first row of a range as
            ' data and name its columns F1, F2 and so on. Each UPDATE addresses a one-cell range
            ' such as $C3:C3 and sets F1. With a header row, that single cell would be taken as a
            ' header and there would be no data row to change.
            CnMSXInfoPM = New OleDb.OleDbConnection(CnMSXInfoPM.ConnectionString.Replace("HDR=YES", "HDR=NO"))
            ' Inside the Try, so a failure to open is caught and rethrown as SystemException like
            ' any failed UPDATE.
            CnMSXInfoPM.Open()

            ' One command object serves every write on this sheet; only CommandText changes
            ' between ExecuteNonQuery calls.
            Dim IMSXCmd As New OleDb.OleDbCommand
            IMSXCmd.Connection = CnMSXInfoPM

            'Escribe información relativa al objetivo de la evaluación y que versión se está obteniendo
            If VersionCompleta Or Not VersionCompleta Then
                ' The enclosing condition is true for either value of VersionCompleta, so this
                ' whole block runs whenever the template was found. C3 receives the title and D4
                ' the run date. D5 receives the cutoff with its time, and D6 a fixed literal.
                IMSXCmd.CommandText = "UPDATE [" & WBBase & "$C3:C3] SET F1 = '" & ElDatoAyuda & "'"
                IMSXCmd.ExecuteNonQuery()
                IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D4:D4] SET F1 = '" & Date.Now.ToString("dd/MM/yyyy") & "'"
                IMSXCmd.ExecuteNonQuery()
                IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D5:D5] SET F1 = '" & String.Format("{0:dd/MM/yyyy hh:mm:ss tt}", mvarFechaCorte) & "'"
                IMSXCmd.ExecuteNonQuery()
                IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D6:D6] SET F1 = 'Valuadora Ejemplo, Análisis Sísmico'"
                IMSXCmd.ExecuteNonQuery()
                'DESPUES COMIENZAN A LLENAR INFORMACION DE RESULTADOS GEN
                'Escribe las rutas 
                If Not RutaIndep Is Nothing Then
                    ' Rows 9 to 12 list the input portfolios: the path in D, then record, error
                    ' and warning counts in E, F and G. Single quotes are doubled so the SQL
                    ' literal stays closed; for example, a path containing ab'c is sent as ab''c.
                    ' The null case writes an empty string, which blanks whatever the template had
                    ' in the cell.
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D9:D9] SET F1 = '" & RutaIndep.Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                Else
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D9:D9] SET F1 = ''"
                    IMSXCmd.ExecuteNonQuery()
                End If

                If Not RutaColect Is Nothing Then
                    ' Same rule as row 9, applied to the collective portfolio path in D10.
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D10:D10] SET F1 = '" & RutaColect.Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                Else
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D10:D10] SET F1 = ''"
                    IMSXCmd.ExecuteNonQuery()
                End If

                ' Row 11 belongs to the non-valuable risks only when they are shown. Otherwise the
                ' cumulus line moves up into row 11, as the later blocks show.
                If MostrarRiesgosNoValuables Then
                    If Not RutaRiesgoNoVal Is Nothing Then
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D11:D11] SET F1 = '" & RutaRiesgoNoVal.Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                    Else
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D11:D11] SET F1 = ''"
                        IMSXCmd.ExecuteNonQuery()
                    End If
                Else
                    If Not VersionCompleta Then
                        ' Only the short template blanks the C11 label here. With the complete
                        ' template, row 11 is reused for the cumulus line, so its label must stay.
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$C11:C11] SET F1 = ''"
                        IMSXCmd.ExecuteNonQuery()
                    End If
                End If

                If VersionCompleta Then
                    If MostrarRiesgosNoValuables Then
                        ' A non-null cumulus path writes nothing, leaving the template's own cell
                        ' content; only a missing path clears the cell. The target is D12 when
                        ' non-valuable risks are shown and D11 when they are not.
                        If Not RutaCumulos Is Nothing Then
                        Else
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D12:D12] SET F1 = ''"
                            IMSXCmd.ExecuteNonQuery()
                        End If
                    Else
                        If Not RutaCumulos Is Nothing Then
                        Else
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D11:D11] SET F1 = ''"
                            IMSXCmd.ExecuteNonQuery()
                        End If
                    End If
                End If


                'ESCRIBE EL NÚMERO DE REGISTROS ANALIZADOS CON TODOS LOS CONCEPTOS DE ERROR Y DE 
                'ADVERTENCIA
                If NumeroRegistrosXCartera(1) > 0 And Not RutaIndep Is Nothing Then
                    ' Counts for the independent portfolio, index 1, are written only when at
                    ' least one record was read and the path is set; otherwise E9, F9 and G9 are
                    ' blanked. And evaluates both operands. For example, 120 records with a null
                    ' RutaIndep still leave all three cells empty.
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$E9:E9] SET F1 =  '" & NumeroRegistrosXCartera(1).ToString & "'"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F9:F9] SET F1 = '" & NumeroErrorexXCartera(1).ToString & "'"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$G9:G9] SET F1 = '" & NumeroAdvertenciasXCartera(1).ToString & "'"
                    IMSXCmd.ExecuteNonQuery()
                Else
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$E9:E9] SET F1 = ''"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F9:F9] SET F1 = ''"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$G9:G9] SET F1 = ''"
                    IMSXCmd.ExecuteNonQuery()
                End If


                If NumeroRegistrosXCartera(2) > 0 And Not RutaColect Is Nothing Then
                    ' Index 2 maps to the collective portfolio in row 10, under the same
                    ' records-and-path rule.
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$E10:E10] SET F1 = '" & NumeroRegistrosXCartera(2).ToString & "'"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F10:F10] SET F1 = '" & NumeroErrorexXCartera(2).ToString & "'"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$G10:G10] SET F1 = '" & NumeroAdvertenciasXCartera(2).ToString & "'"
                    IMSXCmd.ExecuteNonQuery()
                Else
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$E10:E10] SET F1 = ''"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F10:F10] SET F1 = ''"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$G10:G10] SET F1 = ''"
                    IMSXCmd.ExecuteNonQuery()
                End If

                If MostrarRiesgosNoValuables Then
                    If NumeroRegistrosXCartera(3) > 0 And Not RutaRiesgoNoVal Is Nothing Then
                        ' Index 3 maps to the non-valuable risks in row 11. It is written only
                        ' when they are shown, so NumeroRegistrosXCartera(3) is not read
                        ' otherwise.
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$E11:E11] SET F1 = '" & NumeroRegistrosXCartera(3).ToString & "'"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F11:F11] SET F1 = '" & NumeroErrorexXCartera(3).ToString & "'"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$G11:G11] SET F1= '" & NumeroAdvertenciasXCartera(3).ToString & "'"
                        IMSXCmd.ExecuteNonQuery()
                    Else
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$E11:E11] SET F1=''"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F11:F11] SET F1 = ''"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$G11:G11] SET F1= ''"
                        IMSXCmd.ExecuteNonQuery()
                    End If
                End If

                If VersionCompleta Then
                    If MostrarRiesgosNoValuables Then
                        If NumeroRegistrosXCartera(4) > 0 And Not RutaCumulos Is Nothing Then
                            ' Index 4 maps to the cumulus portfolio, which lands in row 12 when
                            ' non-valuable risks occupy row 11. This matches the D12 path rule
                            ' above.
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$E12:E12] SET F1= '" & NumeroRegistrosXCartera(4).ToString & "'"
                            IMSXCmd.ExecuteNonQuery()
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F12:F12] SET F1= '" & NumeroErrorexXCartera(4).ToString & "'"
                            IMSXCmd.ExecuteNonQuery()
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$G12:G12] SET F1= '" & NumeroAdvertenciasXCartera(4).ToString & "'"
                            IMSXCmd.ExecuteNonQuery()
                        Else
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$E12:E12] SET F1= ''"
                            IMSXCmd.ExecuteNonQuery()
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F12:F12] SET F1= ''"
                            IMSXCmd.ExecuteNonQuery()
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$G12:G12] SET F1= ''"
                            IMSXCmd.ExecuteNonQuery()
                        End If
                    Else
                        If (NumeroRegistrosXCartera(4) > 0 And Not RutaCumulos Is Nothing) Then
                            ' Without the non-valuable row, the cumulus counts move up to row 11.
                            ' For example, 50 cumulus records with a path set put 50 in E11 and
                            ' the error and warning counts in F11 and G11.
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$E11:E11] SET F1= '" & NumeroRegistrosXCartera(4).ToString & "'"
                            IMSXCmd.ExecuteNonQuery()
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F11:F11] SET F1= '" & NumeroErrorexXCartera(4).ToString & "'"
                            IMSXCmd.ExecuteNonQuery()
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$G11:G11] SET F1= '" & NumeroAdvertenciasXCartera(4).ToString & "'"
                            IMSXCmd.ExecuteNonQuery()
                        Else
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$E11:E11] SET F1= ''"
                            IMSXCmd.ExecuteNonQuery()
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F11:F11] SET F1= ''"
                            IMSXCmd.ExecuteNonQuery()
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$G11:G11] SET F1= ''"
                            IMSXCmd.ExecuteNonQuery()
                        End If
                    End If
                End If

                ' Exactly one of the two summary branches runs, because the Else checks
                ' VersionCompleta = True. Both fill the same cells, D15 through C36. The
                ' differences lie in how many PML rows are read and in the final clearing of C11.
                If VersionCompleta = False Then
                    'Suma asegurada Terremoto
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D15:D15] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                    ' D15 adds the valuable sums at indices 1 and 3 to VARiesNoVal. For example,
                    ' 40,000,000 + 15,000,000 + 5,000,000 gives 60,000,000. D15 therefore equals
                    ' the sum of D30, D31 and D32, and the same total is the divisor of the rate
                    ' in D35.
                    IMSXCmd.ExecuteNonQuery()
                    'Suma asegurada retenida Terremoto
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F15:F15] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(11) + VRRiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                    ' F15 uses index 11 plus VRRiesNoVal, not the F30 + F31 + F32 values (indices
                    ' 2 and 4 plus VRRiesNoVal).
                    IMSXCmd.ExecuteNonQuery()
                    'Prima emitida total
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D16:D16] SET F1 = '" & VBUtils.FormatCurrency(Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2, -1, -1, -1).Replace("'", "''") & "'"
                    ' Issued premium in D16 and F16 combines the class's Prima totals with the
                    ' non-valuable premium record. Total goes in column D and retained in column
                    ' F.
                    IMSXCmd.ExecuteNonQuery()
                    'Prima emitida retenida
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F16:F16] SET F1 = '" & VBUtils.FormatCurrency(Prima.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    'obtener el PML de terremoto
                    Dim TablaResPML As DataTable
                    ' The PML table is read by row index and by the column names TR, "PMLTotal
                    ' (Moneda)" and "PMLRetenido (Moneda)". Each value passes through
                    ' AgregaValorCampo and ConvertToDoubleRegional before any arithmetic.
                    TablaResPML = Me.generaTablaPML_v2()
                    Dim TablaResPMLRNV As DataTable
                    Dim TablaResPrimas As DataTable
                    Dim DPMLI_TOT1500 As Double = 0
                    Dim DPMLR_TOT1500 As Double = 0
                    Dim DPEPMLI_TOT1500 As Double = 0 'PML en porcentaje de la suma asegurada
                    Dim DPEPMLR_TOT1500 As Double = 0 'PML en porcentaje de la suma asegurada

                    Dim I As Integer = 0
                    Dim periodoRetorno As Integer = 0
                    Dim DVPML() As Double ' Obtiene el PML en el riesgo no valuable = Periodo de retorno * exposición * ND
                    ' ReDim with 8 gives indices 0 through 8, nine values in all. This branch
                    ' therefore reads table rows 0 to 8 regardless of the row count, so
                    ' generaTablaPML_v2 must return at least nine rows here.
                    ReDim DVPML(8)
                    For I2 As Integer = 0 To 8 'El máximo número de períodos de retorno está definido en 9
                        DVPML(I2) = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I2).Item("PMLTotal (Moneda)")), myInfo, 1)
                    Next
                    ' The non-valuable PML table is built from VARiesNoVal, VRRiesNoVal, the
                    ' per-period valuable PML totals in DVPML and the valuable insured sum. Its
                    ' rows are later read with the same index as TablaResPML, so both tables must
                    ' list return periods in the same order.
                    TablaResPMLRNV = Me.generaTablaPMLRiesgoNoValuables_v2(VARiesNoVal, VRRiesNoVal, DVPML, SumasAseguradasRiesgosValuables)
                    TablaResPrimas = Me.generaTablaDePrimasRiesgosNoValuables_v2(VARiesNoVal, VRRiesNoVal, PrimasRiesgosNoValuables)
                    ' Searches only rows 0 to 6 for the 1500-year return period. If TR = 1500 is
                    ' not among them, all four results stay 0 and zeros are written to D17 through
                    ' F18.
                    For I = 1 To 7
                        periodoRetorno = TablaResPML.Rows(I - 1).Item("TR")
                        If periodoRetorno = 1500 Then
                            ' Total PML at 1500 years adds the valuable and non-valuable amounts
                            ' from the same row. For example, 3,000,000 plus 200,000 gives
                            ' 3,200,000 in D17.
                            DPMLI_TOT1500 = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLTotal (Moneda)")), myInfo, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaResPMLRNV.Rows(I - 1).Item("PMLTotal (Moneda)")), myInfo, 1)
                            ' The percentage uses only the valuable PML over
                            ' SumasAseguradasRiesgosValuables. For example, 3,000,000 / 60,000,000
                            ' = 0.05, which becomes 5 in D18 after the later multiplication by
                            ' 100.
                            DPEPMLI_TOT1500 = DivideDouble(ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLTotal (Moneda)")), myInfo, 1), SumasAseguradasRiesgosValuables)
                            DPMLR_TOT1500 = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLRetenido (Moneda)")), myInfo, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaResPMLRNV.Rows(I - 1).Item("PMLRetenido (Moneda)")), myInfo, 1)
                            ' The retained amount in F17 includes the non-valuable part, but this
                            ' retained percentage divides only the valuable retained PML by
                            ' ValoresInformacionComplementaria(11).
                            DPEPMLR_TOT1500 = DivideDouble(ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLRetenido (Moneda)")), myInfo, 1), ValoresInformacionComplementaria(11))
                            ' Stops at the first row whose TR is 1500, so a repeated period later
                            ' in the table is ignored.
                            Exit For
                        End If
                    Next
                    ' The tables are dropped only after their 1500-year figures have been copied
                    ' into local Doubles.
                    TablaResPML = Nothing
                    TablaResPMLRNV = Nothing
                    'PML total, 1500 años de periodo de retorno
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D17:D17] SET F1 = '" & VBUtils.FormatCurrency(DPMLI_TOT1500, 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    'PML retenido, 1500 años de periodo de retorno
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F17:F17] SET F1 = '" & VBUtils.FormatCurrency(DPMLR_TOT1500, 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()

                    ' The ratio is multiplied by 100 and a literal % is appended to the text. For
                    ' example, 0.05 is written as 5 followed by %.
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D18:D18] SET F1 = '" & VBUtils.FormatNumber(DPEPMLI_TOT1500 * 100, 2, -1, -1, -1).Replace("'", "''") & "%'"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F18:F18] SET F1 = '" & VBUtils.FormatNumber(DPEPMLR_TOT1500 * 100, 2, -1, -1, -1).Replace("'", "''") & "%'"
                    IMSXCmd.ExecuteNonQuery()

                    'Prima total devengada
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D19:D19] SET F1 = '" & VBUtils.FormatCurrency(PrimaDevengada.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"
                    ' Earned premium in row 19 combines PrimaDevengada with the earned part of the
                    ' non-valuable premium record, total in D and retained in F.
                    IMSXCmd.ExecuteNonQuery()
                    'Prima retenida devengada
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F19:F19] SET F1= '" & VBUtils.FormatCurrency(PrimaDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    'suma asegurada total emitida (terremoto)indemnización
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D25:D25] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(0), 2, -1, -1, -1) & "'"
                    IMSXCmd.ExecuteNonQuery()
                    'Suma asegurada retenida (terremoto)
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D26:D26] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(12), 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    'Prima de sinietralidad emitida
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F26:F26] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(13), 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    'Prima de sinietralidad retenida
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D27:D27] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(7), 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    'pérdida Útil  emitida
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F27:F27] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(8), 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    'pérdida útil retenida
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D28:D28] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(9), 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    'pérdida Esperada  emitida
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F28:F28] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(10), 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    'pérdida esperada retenida
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D29:D29] SET F1 = '" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2, -1, -1, -1).Replace("'", "''") & "'"
                    ' D29 and F29 hold the non-valuable issued premium, total and retained. These
                    ' two cells are blanked again later when the non-valuable risks are hidden.
                    IMSXCmd.ExecuteNonQuery()


                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F29:F29] SET F1 = '" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2, -1, -1, -1).Replace("'", "''") & "'"

                    IMSXCmd.ExecuteNonQuery()

                    ' Rows 30 and 31 split the valuable sums: indices 1 and 2 in row 30 and
                    ' indices 3 and 4 in row 31, with total in D and retained in F.
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D30:D30] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1), 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F30:F30] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(2), 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D31:D31] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(3), 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F31:F31] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(4), 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    ' Row 32 holds the non-valuable sums, VARiesNoVal in D and VRRiesNoVal in F.
                    ' The first of these is the third term of the D15 total.
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D32:D32] SET F1 = '" & VBUtils.FormatCurrency(VARiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F32:F32] SET F1 = '" & VBUtils.FormatCurrency(VRRiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D33:D33] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(5), 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()

                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D34:D34] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(6), 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd.ExecuteNonQuery()

                    ' The rate per thousand is the issued premium over the D15 total, times 1000.
                    ' For example, 150,000 / 60,000,000 = 0.0025, which gives 2.5, written with
                    ' the suffix " al millar". Unlike the percentage cells, this call passes 3
                    ' instead of 2.
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D35:D35] SET F1 = '" & VBUtils.FormatNumber(DivideDouble(Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal)) * 1000, 3, -1, -1, -1).Replace("'", "''") & " al millar'"
                    IMSXCmd.ExecuteNonQuery()
                    ' String.Format inserts InfoDispo into the InfoResGra resource text before it
                    ' is placed in C36.
                    IMSXCmd.CommandText = "UPDATE [" & WBBase & "$C36:C36] SET F1 = '" & String.Format(My.Resources.Idioma.InfoResGra, InfoDispo) & "'"
                    IMSXCmd.ExecuteNonQuery()

                    If MostrarRiesgosNoValuables = False Then
                        'En caso de que no se muestren los riesgos no valuables se eliminan los renglones
                        'correspondientes para que no salgan en el excel, la tabla del resumen
                        'va a hacer que dichos datos de la prima no se exporten nuevamente
                        'y mucho menos que cualpudieran servir para otros efectos en la presente
                        'generación del archivo que sirven para dar la semantica del archivo obtenido
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$C11:C11] SET F1 = ''"
                        ' The clearing runs after the values were written, so the hidden rows end
                        ' up empty; reversing the order would let the writes above refill them.
                        ' This short branch also blanks the C11 label, which the complete-template
                        ' branch leaves alone.
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$C29:C29] SET F1 = ''"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D29:D29] SET F1 = ''"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F29:F29] SET F1 = ''"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$C32:C32] SET F1 = ''"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D32:D32] SET F1 = ''"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F32:F32] SET F1 = ''"
                        IMSXCmd.ExecuteNonQuery()
                    End If
                Else
                    ' Same cell map as the short branch. Here, though, DVPML takes its size from
                    ' the PML table, and the 1500-year search covers more rows.
                    If VersionCompleta = True Then
                        'Suma asegurada Terremoto
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D15:D15] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'Suma asegurada retenida Terremoto
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F15:F15] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(11) + VRRiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'Prima emitida total
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D16:D16] SET F1 = '" & VBUtils.FormatCurrency(Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'Prima emitida retenida
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F16:F16] SET F1 = '" & VBUtils.FormatCurrency(Prima.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'obtener el PML de terremoto
                        Dim TablaResPML As DataTable
                        TablaResPML = Me.generaTablaPML_v2()
                        Dim TablaResPMLRNV As DataTable
                        Dim TablaResPrimas As DataTable
                        Dim DPMLI_TOT1500 As Double = 0
                        Dim DPMLR_TOT1500 As Double = 0
                        Dim DPEPMLI_TOT1500 As Double = 0 'PML en porcentaje de la suma asegurada
                        Dim DPEPMLR_TOT1500 As Double = 0 'PML en porcentaje de la suma asegurada

                        Dim I As Integer = 0
                        Dim periodoRetorno As Integer = 0
                        Dim DVPML() As Double ' Obtiene el PML en el riesgo no valuable = Periodo de retorno * exposición * ND
                        ' Sized to the table instead of a fixed nine entries. For example, a
                        ' nine-row table gives indices 0 to 8, the same as the short branch.
                        ReDim DVPML(TablaResPML.Rows.Count - 1)
                        For I2 As Integer = 0 To DVPML.Count - 1
                            DVPML(I2) = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I2).Item("PMLTotal (Moneda)")), myInfo, 1)
                        Next
                        TablaResPMLRNV = Me.generaTablaPMLRiesgoNoValuables_v2(VARiesNoVal, VRRiesNoVal, DVPML, SumasAseguradasRiesgosValuables)
                        TablaResPrimas = Me.generaTablaDePrimasRiesgosNoValuables_v2(VARiesNoVal, VRRiesNoVal, PrimasRiesgosNoValuables)
                        ' Scans rows 0 through Count - 2 for TR = 1500. With nine rows, that means
                        ' rows 0 to 7, one more than the short branch's seven.
                        For I = 1 To TablaResPML.Rows.Count - 1
                            periodoRetorno = TablaResPML.Rows(I - 1).Item("TR")
                            If periodoRetorno = 1500 Then
                                ' Same arithmetic as the short branch: total and retained PML add
                                ' the valuable and non-valuable values from the same row index.
                                ' The percentages divide only the valuable amounts.
                                DPMLI_TOT1500 = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLTotal (Moneda)")), myInfo, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaResPMLRNV.Rows(I - 1).Item("PMLTotal (Moneda)")), myInfo, 1)
                                DPEPMLI_TOT1500 = DivideDouble(ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLTotal (Moneda)")), myInfo, 1), SumasAseguradasRiesgosValuables)
                                DPMLR_TOT1500 = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLRetenido (Moneda)")), myInfo, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaResPMLRNV.Rows(I - 1).Item("PMLRetenido (Moneda)")), myInfo, 1)
                                DPEPMLR_TOT1500 = DivideDouble(ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLRetenido (Moneda)")), myInfo, 1), ValoresInformacionComplementaria(11))
                                Exit For
                            End If
                        Next
                        TablaResPML = Nothing
                        TablaResPMLRNV = Nothing
                        'PML total, 1500 años de periodo de retorno
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D17:D17] SET F1 = '" & VBUtils.FormatCurrency(DPMLI_TOT1500, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'PML retenido, 1500 años de periodo de retorno
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F17:F17] SET F1 = '" & VBUtils.FormatCurrency(DPMLR_TOT1500, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()

                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D18:D18] SET F1 = '" & VBUtils.FormatNumber(DPEPMLI_TOT1500 * 100, 2, -1, -1, -1).Replace("'", "''") & "%'"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F18:F18] SET F1 = '" & VBUtils.FormatNumber(DPEPMLR_TOT1500 * 100, 2, -1, -1, -1).Replace("'", "''") & "%'"
                        IMSXCmd.ExecuteNonQuery()

                        'Prima total devengada
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D19:D19] SET F1 = '" & VBUtils.FormatCurrency(PrimaDevengada.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'Prima retenida devengada
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F19:F19] SET F1= '" & VBUtils.FormatCurrency(PrimaDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'suma asegurada total emitida (terremoto)indemnización
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D25:D25] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(0), 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'Suma asegurada retenida (terremoto)
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D26:D26] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(12), 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'Prima de sinietralidad emitida
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F26:F26] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(13), 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'Prima de sinietralidad retenida
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D27:D27] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(7), 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'pérdida Útil  emitida
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F27:F27] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(8), 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'pérdida útil retenida
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D28:D28] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(9), 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'pérdida Esperada  emitida
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F28:F28] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(10), 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        'pérdida esperada retenida
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D29:D29] SET F1 = '" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()


                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F29:F29] SET F1 = '" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2, -1, -1, -1).Replace("'", "''") & "'"

                        IMSXCmd.ExecuteNonQuery()

                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D30:D30] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1), 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F30:F30] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(2), 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D31:D31] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(3), 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F31:F31] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(4), 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D32:D32] SET F1 = '" & VBUtils.FormatCurrency(VARiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F32:F32] SET F1 = '" & VBUtils.FormatCurrency(VRRiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D33:D33] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(5), 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()

                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D34:D34] SET F1 = '" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(6), 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd.ExecuteNonQuery()

                        ' D35 divides by the same three-term sum written in D15.
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D35:D35] SET F1 = '" & VBUtils.FormatNumber(DivideDouble(Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal)) * 1000, 3, -1, -1, -1).Replace("'", "''") & " al millar'"
                        IMSXCmd.ExecuteNonQuery()
                        IMSXCmd.CommandText = "UPDATE [" & WBBase & "$C36:C36] SET F1 = '" & String.Format(My.Resources.Idioma.InfoResGra, InfoDispo) & "'"
                        IMSXCmd.ExecuteNonQuery()

                        ' In this branch the cleared rows are 29 and 32, the same rows that are
                        ' cleared for the short template.
                        If MostrarRiesgosNoValuables = False Then
                            'En caso de que no se muestren los riesgos no valuables se eliminan los renglones
                            'correspondientes para que no salgan en el excel, la tabla del resumen
                            'va a hacer que dichos datos de la prima no se exporten nuevamente
                            'y mucho menos que cualpudieran servir para otros efectos en la presente
                            'generación del archivo que sirven para dar la semantica del archivo obtenido
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$C29:C29] SET F1 = ''"
                            ' C11 is not blanked in this branch. With the complete template and
                            ' hidden non-valuable risks, row 11 carries the cumulus line written
                            ' earlier.
                            IMSXCmd.ExecuteNonQuery()
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D29:D29] SET F1 = ''"
                            IMSXCmd.ExecuteNonQuery()
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F29:F29] SET F1 = ''"
                            IMSXCmd.ExecuteNonQuery()
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$C32:C32] SET F1 = ''"
                            IMSXCmd.ExecuteNonQuery()
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$D32:D32] SET F1 = ''"
                            IMSXCmd.ExecuteNonQuery()
                            IMSXCmd.CommandText = "UPDATE [" & WBBase & "$F32:F32] SET F1 = ''"
                            IMSXCmd.ExecuteNonQuery()

                        End If


                    End If
                End If
            End If

        Catch ex As Exception
            ' Wrapping keeps only the message. Callers see a SystemException without the original
            ' type or stack trace, and the Finally still closes the connection.
            Throw New SystemException(ex.Message)
        Finally
            If Not CnMSXInfoPM Is Nothing Then
                ' The first connection is closed before the complete sheet opens a new one on the
                ' same workbook.
                CnMSXInfoPM.Close()
            End If
        End Try


        ' Runs only after the summary sheet's Try has finished without throwing, and only for the
        ' complete template. The template-missing exit returns before reaching this point.
        If VersionCompleta Then

            WBBase = "Resultados Generales Completo"
            CnMSXInfoPM = New OleDb.OleDbConnection
            CnMSXInfoPM.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & archivoExcel & ";Extended Properties=""Excel 8.0;HDR=YES"""
            CnMSXInfoPM = New OleDb.OleDbConnection(CnMSXInfoPM.ConnectionString.Replace("HDR=YES", "HDR=NO"))
            ' This Open sits outside the Try, so an open failure reaches the caller as the
            ' provider's own exception, not as the SystemException used elsewhere.
            CnMSXInfoPM.Open()

            Dim IMSXCmd1 As New OleDb.OleDbCommand
            IMSXCmd1.Connection = CnMSXInfoPM
            Try

                'DESPUES COMIENZAN A LLENAR INFORMACION DE RESULTADOS GEN

                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$D5:D5] SET F1 = '" & Date.Now.ToString("dd/MM/yyyy") & "'"
                ' On this sheet the header cells sit one row lower than on the summary sheet: the
                ' run date in D5, the cutoff in D6 and the fixed literal in D7. No title cell is
                ' written.
                IMSXCmd1.ExecuteNonQuery()
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$D6:D6] SET F1 = '" & String.Format("{0:dd/MM/yyyy hh:mm:ss tt}", mvarFechaCorte) & "'"
                IMSXCmd1.ExecuteNonQuery()
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$D7:D7] SET F1 = 'Valuadora Ejemplo, Análisis Sísmico'"
                IMSXCmd1.ExecuteNonQuery()
                'Escribe las rutas 
                If Not RutaIndep Is Nothing Then
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$D9:D9] SET F1 = '" & RutaIndep.Replace("'", "''") & "'"
                    ' Path cells follow the summary-sheet rules for rows 9 and 10. This sheet
                    ' receives no record, error or warning counts.
                    IMSXCmd1.ExecuteNonQuery()
                Else
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$D9:D9] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                End If

                If Not RutaColect Is Nothing Then
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$D10:D10] SET F1 = '" & RutaColect.Replace("'", "''") & "'"
                    IMSXCmd1.ExecuteNonQuery()
                Else
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$D10:D10] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                End If

                If MostrarRiesgosNoValuables Then
                    'En versión completa, nada más se pregunta si existen riesgos no valuables completo
                    If Not RutaRiesgoNoVal Is Nothing Then
                        ' The non-valuable path goes to D11 only when those risks are shown. This
                        ' sheet never blanks the C11 label.
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$D11:D11] SET F1 = '" & RutaRiesgoNoVal.Replace("'", "''") & "'"
                        IMSXCmd1.ExecuteNonQuery()
                    Else
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$D11:D11] SET F1 = ''"
                        IMSXCmd1.ExecuteNonQuery()
                    End If
                End If

                If MostrarRiesgosNoValuables Then
                    If Not RutaCumulos Is Nothing Then
                    Else
                        ' The cumulus row is 12 or 11 depending on MostrarRiesgosNoValuables. As
                        ' on the first sheet, only a missing path writes here.
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$D12:D12] SET F1= ''"
                        IMSXCmd1.ExecuteNonQuery()
                    End If
                Else
                    If Not RutaCumulos Is Nothing Then
                    Else
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$D11:D11] SET F1 = ''"
                        IMSXCmd1.ExecuteNonQuery()
                    End If
                End If

                'Suma asegurada (terremoto) total analizada
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E16:E16] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                ' Column E holds the combined total, F the valuable portfolios (indices 1 and 3)
                ' and G the non-valuable risks. E16 therefore always equals F16 plus G16 as
                ' numbers.
                IMSXCmd1.ExecuteNonQuery()
                'Suma asegurada (terremoto) retenida total analizada
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F16:F16] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3), 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                'Suma asegurada (terremoto) Riesgos no valuables
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G16:G16] SET F1='" & VBUtils.FormatCurrency(VARiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                'Suma asegurada (terremoto) total Emitida
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E17:E17] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4) + VRRiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                ' Row 17 repeats the same split with indices 2 and 4 and VRRiesNoVal. E17 equals
                ' F17 plus G17.
                IMSXCmd1.ExecuteNonQuery()

                'Suma asegurada (terremoto) retenida total emitida
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F17:F17] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4), 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                'Suma asegurada (terremoto) Riesgos no valuables Emitida
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G17:G17] SET F1='" & VBUtils.FormatCurrency(VRRiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()

                Dim Monto As Double = 0
                ' Row 18 is row 17 over row 16 in each column. For example, 48,000,000 /
                ' 60,000,000 = 0.8, which is written as 80 followed by %.
                Monto = DivideDouble((ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4) + VRRiesNoVal), (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal))
                'Suma asegurada (terremoto) % total Emitida
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E18:E18] SET F1='" & VBUtils.FormatNumber(Monto * 100, 2, -1, -1, -1) & "%'"
                IMSXCmd1.ExecuteNonQuery()
                Monto = DivideDouble((ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4)), (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3)))
                '% (terremoto) retenida total emitida
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F18:F18] SET F1='" & VBUtils.FormatNumber(Monto * 100, 2, -1, -1, -1) & "%'"
                IMSXCmd1.ExecuteNonQuery()
                ' G18 is VRRiesNoVal over VARiesNoVal, the non-valuable part of the same ratio.
                Monto = DivideDouble(VRRiesNoVal, VARiesNoVal)
                'Suma asegurada (terremoto) % Riesgos no valuables Emitida
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G18:G18] SET F1='" & VBUtils.FormatNumber(Monto * 100, 2, -1, -1, -1) & "%'"
                IMSXCmd1.ExecuteNonQuery()

                Monto = 0
                'Obtiene el PML de terremoto
                Dim TablaResPML As DataTable
                Monto = 0
                ' This table stays alive through the nine-period block further down and is
                ' released only after that block.
                TablaResPML = Me.generaTablaPML_v2()
                Dim TablaResPMLRNV As DataTable
                Dim MontoPMLI_T As Double = 0
                Dim MontoPMLR_T As Double = 0
                Dim MontoPMLI_D As Double = 0
                Dim MontoPMLR_D As Double = 0
                Dim MontoPMLI_RNV As Double = 0
                Dim MontoPMLR_RNV As Double = 0
                Dim I As Integer = 0
                Dim periodoRetorno As Integer = 0
                Dim DVPML() As Double ' Obtiene el PML en el riesgo no valuable = Periodo de retorno * exposición * ND
                ' DVPML follows the table's row count, as in the summary sheet's complete branch.
                ReDim DVPML(TablaResPML.Rows.Count - 1)
                For I2 As Integer = 0 To DVPML.Count - 1
                    DVPML(I2) = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I2).Item("PMLTotal (Moneda)")), myInfo, 1)
                Next
                TablaResPMLRNV = Me.generaTablaPMLRiesgoNoValuables_v2(VARiesNoVal, VRRiesNoVal, DVPML, SumasAseguradasRiesgosValuables)
                ' Rows 19 to 23 are written only inside the 1500-year match. If rows 0 to Count -
                ' 2 contain no such period, those cells keep the template's contents.
                For I = 1 To TablaResPML.Rows.Count - 1
                    periodoRetorno = TablaResPML.Rows(I - 1).Item("TR")
                    If periodoRetorno = 1500 Then
                        ' Row 19 splits the 1500-year PML into the combined total in E, the
                        ' valuable amount in F and the non-valuable amount in G. For example,
                        ' 3,200,000 = 3,000,000 + 200,000.
                        MontoPMLI_T = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLTotal (Moneda)")), myInfo, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaResPMLRNV.Rows(I - 1).Item("PMLTotal (Moneda)")), myInfo, 1)
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E19:E19] SET F1='" & VBUtils.FormatCurrency(MontoPMLI_T, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd1.ExecuteNonQuery()

                        MontoPMLI_D = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLTotal (Moneda)")), myInfo, 1)

                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F19:F19] SET F1='" & VBUtils.FormatCurrency(MontoPMLI_D, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd1.ExecuteNonQuery()
                        MontoPMLI_RNV = ConvertToDoubleRegional(AgregaValorCampo(TablaResPMLRNV.Rows(I - 1).Item("PMLTotal (Moneda)")), myInfo, 1)
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G19:G19] SET F1='" & VBUtils.FormatCurrency(MontoPMLI_RNV, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd1.ExecuteNonQuery()
                        ' Each percentage in row 20 divides by the insured sum of its own column
                        ' in row 16. For example, 3,200,000 / 60,000,000 gives 5.33 in E20.
                        Monto = DivideDouble(MontoPMLI_T, (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal))
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E20:E20] SET F1='" & VBUtils.FormatNumber(Monto * 100, 2, -1, -1, -1).Replace("'", "''") & "%'"
                        IMSXCmd1.ExecuteNonQuery()
                        Monto = DivideDouble(MontoPMLI_D, (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3)))
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F20:F20] SET F1='" & VBUtils.FormatNumber(Monto * 100, 2, -1, -1, -1).Replace("'", "''") & "%'"
                        IMSXCmd1.ExecuteNonQuery()
                        Monto = DivideDouble(MontoPMLI_RNV, VARiesNoVal)
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G20:G20] SET F1='" & VBUtils.FormatNumber(Monto * 100, 2, -1, -1, -1).Replace("'", "''") & "%'"
                        IMSXCmd1.ExecuteNonQuery()
                        'PML retenido
                        MontoPMLR_T = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLRetenido (Moneda)")), myInfo, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaResPMLRNV.Rows(I - 1).Item("PMLRetenido (Moneda)")), myInfo, 1)
                        ' Rows 22 and 23 repeat the split for retained PML, again combined in E,
                        ' valuable in F and non-valuable in G.
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E22:E22] SET F1='" & VBUtils.FormatCurrency(MontoPMLR_T, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd1.ExecuteNonQuery()
                        MontoPMLR_D = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLRetenido (Moneda)")), myInfo, 1)
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F22:F22] SET F1='" & VBUtils.FormatCurrency(MontoPMLR_D, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd1.ExecuteNonQuery()
                        MontoPMLR_RNV = ConvertToDoubleRegional(AgregaValorCampo(TablaResPMLRNV.Rows(I - 1).Item("PMLRetenido (Moneda)")), myInfo, 1)
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G22:G22] SET F1='" & VBUtils.FormatCurrency(MontoPMLR_RNV, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd1.ExecuteNonQuery()
                        ' The retained percentages use different bases per column: E23 divides by
                        ' index 11 plus VRRiesNoVal, F23 by indices 2 and 4 (the F17 value), and
                        ' G23 by VRRiesNoVal (the G17 value).
                        Monto = DivideDouble(MontoPMLR_T, (ValoresInformacionComplementaria(11) + VRRiesNoVal))
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E23:E23] SET F1='" & VBUtils.FormatNumber(Monto * 100, 2, -1, -1, -1).Replace("'", "''") & "%'"
                        IMSXCmd1.ExecuteNonQuery()
                        Monto = DivideDouble(MontoPMLR_D, (ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4)))
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F23:F23] SET F1='" & VBUtils.FormatNumber(Monto * 100, 2, -1, -1, -1).Replace("'", "''") & "%'"
                        IMSXCmd1.ExecuteNonQuery()
                        Monto = DivideDouble(MontoPMLR_RNV, VRRiesNoVal)
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G23:G23] SET F1='" & VBUtils.FormatNumber(Monto * 100, 2, -1, -1, -1).Replace("'", "''") & "%'"
                        IMSXCmd1.ExecuteNonQuery()
                        ' Leaves the search after the first 1500-year row, so the cells of rows 19
                        ' to 23 are written exactly once.
                        Exit For

                    End If
                Next

                'Prima total (terremoto) se divide entre emitida y no emitida
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E25:E25] SET F1='" & VBUtils.FormatCurrency(Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()

                IMSXCmd1.CommandText = "UPDATE  [" & WBBase & "$F25:F25] SET F1='" & VBUtils.FormatCurrency(Prima.Total, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()

                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G25:G25] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                'Prima Total (terremoto) devengada se divide entre emitida y no emitida
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E26:E26] SET F1='" & VBUtils.FormatCurrency(PrimaDevengada.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()

                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F26:F26] SET F1='" & VBUtils.FormatCurrency(PrimaDevengada.Total, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()

                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G26:G26] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()

                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E27:E27] SET F1='" & VBUtils.FormatCurrency(PrimaNoDevengada.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalNoDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()

                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F27:F27] SET F1='" & VBUtils.FormatCurrency(PrimaNoDevengada.Total, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()

                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G27:G27] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalNoDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()

                'Prima Total retenida (terremoto) se divide entre emitida y no emitida
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E28:E28] SET F1='" & VBUtils.FormatCurrency(Prima.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                'Prima total retenida (terremoto)
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F28:F28] SET F1='" & VBUtils.FormatCurrency(Prima.Retenida, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()

                'prima emitida retenida anual
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G28:G28] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                'Prima Total devengada retenida (terremoto) se divide entre emitida y no emitida
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E29:E29] SET F1='" & VBUtils.FormatCurrency(PrimaDevengada.Retenida + PrimaNoDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"
                ' Row 29 adds the retained earned and unearned parts, so in every column row 29
                ' equals row 30 plus row 31.
                IMSXCmd1.ExecuteNonQuery()
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F29:F29] SET F1='" & VBUtils.FormatCurrency(PrimaNoDevengada.Retenida + PrimaDevengada.Retenida, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G29:G29] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"

                IMSXCmd1.ExecuteNonQuery()

                'Prima de riesgo retenida devengada (terremoto)
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E30:E30] SET F1='" & VBUtils.FormatCurrency(PrimaDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"
                ' Row 30 is retained earned premium and row 31 retained unearned premium, each
                ' split across E, F and G like the rows above.
                IMSXCmd1.ExecuteNonQuery()
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F30:F30] SET F1='" & VBUtils.FormatCurrency(PrimaDevengada.Retenida, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                'prima emitida devengada retenida anual
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G30:G30] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                'Prima retenida no devengada
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E31:E31] SET F1='" & VBUtils.FormatCurrency(PrimaNoDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F31:F31] SET F1='" & VBUtils.FormatCurrency(PrimaNoDevengada.Retenida, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G31:G31] SET F1='" & VBUtils.FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()

                'suma asegurada (terremoto) total analizada
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E35:E35] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(0), 2, -1, -1, -1).Replace("'", "''") & "'"
                ' E35 and F35 both show index 0, and E37 and F37 both show index 12. Row 36
                ' repeats the analysed sums of row 16, with E36 = F36 + G36. Nothing is written to
                ' G35 or G37.
                IMSXCmd1.ExecuteNonQuery()
                'suma asegurada (terremoto) total retenida analizada
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F35:F35] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(0), 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                'suma asegurada (terremoto) total emitida análizada obligatoria
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E36:E36] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                'suma asegurada (terremoto) total emitida retenida análizada obligatoria
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F36:F36] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3), 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                'suma asegurada (terremoto) riesgos no valuables emitida análizada
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G36:G36] SET F1='" & VBUtils.FormatCurrency(VARiesNoVal, 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()

                'Suma asegurada (terremoto) total emitida ( indemnización, emitida obligatoria)
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E37:E37] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(12), 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                'Suma asegurada (terremoto) total emitida retenida ( indemnización, emitida obligatoria)
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F37:F37] SET F1='" & VBUtils.FormatCurrency(ValoresInformacionComplementaria(12), 2, -1, -1, -1).Replace("'", "''") & "'"
                IMSXCmd1.ExecuteNonQuery()
                'tasa total (por millar)
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E38:E38] SET F1='" & VBUtils.FormatNumber(DivideDouble(Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, ValoresInformacionComplementaria(0)) * 1000, 3, -1, -1, -1).Replace("'", "''") & " al millar'"
                ' Rates per thousand: row 38 divides by index 0 and row 39 by the row 36 sums. For
                ' example, a combined premium of 150,000 over 60,000,000 gives 2.5 in E39. The F
                ' cells use Prima.Total alone.
                IMSXCmd1.ExecuteNonQuery()
                'tasa total retenida (por millar)
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F38:F38] SET F1='" & VBUtils.FormatNumber(DivideDouble(Prima.Total, ValoresInformacionComplementaria(0)) * 1000, 3, -1, -1, -1).Replace("'", "''") & " al millar'"
                IMSXCmd1.ExecuteNonQuery()
                'tasa total emitida (por millar)anualizada, análizada obligatoria
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E39:E39] SET F1='" & VBUtils.FormatNumber(DivideDouble(Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal) * 1000, 3, -1, -1, -1).Replace("'", "''") & " al millar'"
                IMSXCmd1.ExecuteNonQuery()
                'tasa total emitida retenida (por millar)anualizada, análizada obligatoria
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F39:F39] SET F1='" & VBUtils.FormatNumber(DivideDouble(Prima.Total, ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3)) * 1000, 3, -1, -1, -1).Replace("'", "''") & " al millar'"
                IMSXCmd1.ExecuteNonQuery()
                'tasa total emitida de riesgos no valuables (por millar)anualizada, análizada 
                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G39:G39] SET F1='" & VBUtils.FormatNumber(DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, VARiesNoVal) * 1000, 3, -1, -1, -1).Replace("'", "''") & " al millar'"
                IMSXCmd1.ExecuteNonQuery()

                IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$C41:C41] SET F1='" & String.Format(My.Resources.Idioma.InfoResGra, InfoDispo) & "'"
                ' The same information text as C36 of the summary sheet, here placed in C41.
                IMSXCmd1.ExecuteNonQuery()

                If MostrarRiesgosNoValuables = False Then
                    'En caso de que no se muestren los riesgos no valuables se eliminan los renglones
                    'correspondientes para que no salgan en el excel, la tabla del resumen
                    'va a hacer que dichos datos de la prima no se exporten nuevamente
                    'y mucho menos que cualpudieran servir para otros efectos en la presente
                    'generación del archivo que sirven para dar la semantica del archivo obtenido
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G14:G14] SET F1 = ''"
                    ' Blanks column G after it was filled, so the non-valuable column disappears
                    ' from rows 14 to 32 and from rows 36, 37, 39 and 40. G14, G21, G24, G32, G37
                    ' and G40 are not written by this method, so any template content there is
                    ' cleared as well.
                    IMSXCmd1.ExecuteNonQuery()

                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G16:G16] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G17:G17] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G18:G18] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G19:G19] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G20:G20] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G21:G21] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()

                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G22:G22] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G23:G23] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G24:G24] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()

                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G25:G25] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G26:G26] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G27:G27] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G28:G28] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G29:G29] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G30:G30] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G31:G31] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G32:G32] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()

                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G36:G36] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G37:G37] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G39:G39] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G40:G40] SET F1 = ''"
                    IMSXCmd1.ExecuteNonQuery()

                End If

                'En esta sección, vamos a llenar la información del PML
                Dim conteo As Integer = 0
                ' conteo is the row offset inside a block of cells. contador is only used later,
                ' as the first row of the critical scenarios.
                Dim contador As Integer = 0
                Dim PMLI_TT As Double = 0 'Emitida
                Dim PMLI_TE As Double = 0 ' %
                Dim PMLR_TT As Double = 0 'Retenida
                Dim PMLR_TE As Double = 0 ' %
                Dim RGroundUp As Double = 0
                ' The two bases for the per-period percentages. SA_ANALIZADA equals the E16 value,
                ' and SA_ANALIZADA_RT equals the divisor used for E23.
                Dim SA_ANALIZADA As Double = ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal
                Dim SA_ANALIZADA_RT As Double = ValoresInformacionComplementaria(11) + VRRiesNoVal
                ' Nine return periods fill rows 45 to 53, with table row I - 1 going to sheet row
                ' 45 + conteo. For example, I = 3 reads table row 2 into row 47. The table
                ' therefore needs at least nine rows here.
                For I = 1 To 9
                    periodoRetorno = TablaResPML.Rows(I - 1).Item("TR")
                    'Período de  retorno
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$C" & 45 + conteo & ":C" & 45 + conteo & "] SET F1='" & periodoRetorno & "'"
                    IMSXCmd1.ExecuteNonQuery()
                    'PML emitido
                    PMLI_TT = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLTotal (Moneda)")), myInfo, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaResPMLRNV.Rows(I - 1).Item("PMLTotal (Moneda)")), myInfo, 1)
                    ' Column D receives valuable plus non-valuable PML for the period, read from
                    ' the same row index of both tables.
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$D" & 45 + conteo & ":D" & 45 + conteo & "] SET F1='" & VBUtils.FormatCurrency(PMLI_TT, 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd1.ExecuteNonQuery()
                    ' The multiplication by 100 happens before the division, so no later scaling
                    ' is applied. For example, 3,200,000 × 100 / 60,000,000 gives 5.33 in column
                    ' E.
                    PMLI_TE = DivideDouble(PMLI_TT * 100, SA_ANALIZADA)
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$E" & 45 + conteo & ":E" & 45 + conteo & "] SET F1='" & VBUtils.FormatNumber(PMLI_TE, 2, -1, -1, -1).Replace("'", "''") & "%'"
                    IMSXCmd1.ExecuteNonQuery()

                    'PML retenido
                    PMLR_TT = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("PMLRetenido (Moneda)")), myInfo, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaResPMLRNV.Rows(I - 1).Item("PMLRetenido (Moneda)")), myInfo, 1)
                    ' Columns F and G repeat the pair for retained PML, against the retained base
                    ' SA_ANALIZADA_RT.
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F" & 45 + conteo & ":F" & 45 + conteo & "] SET F1='" & VBUtils.FormatCurrency(PMLR_TT, 2, -1, -1, -1).Replace("'", "''") & "'"
                    IMSXCmd1.ExecuteNonQuery()
                    PMLR_TE = DivideDouble(PMLR_TT * 100, SA_ANALIZADA_RT)
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$G" & 45 + conteo & ":G" & 45 + conteo & "] SET F1='" & VBUtils.FormatNumber(PMLR_TE, 2, -1, -1, -1).Replace("'", "''") & "%'"
                    IMSXCmd1.ExecuteNonQuery()

                    If EscribeGoundUp Then
                        ' The ground-up value goes to column H only when EscribeGoundUp is set. In
                        ' that case the PML table must also carry a GroundUp column.
                        RGroundUp = ConvertToDoubleRegional(AgregaValorCampo(TablaResPML.Rows(I - 1).Item("GroundUp")), myInfo, 1)
                        IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$H" & 45 + conteo & ":H" & 45 + conteo & "] SET F1='" & VBUtils.FormatCurrency(RGroundUp, 2, -1, -1, -1).Replace("'", "''") & "'"
                        IMSXCmd1.ExecuteNonQuery()
                    End If
                    ' conteo moves the next period one row down. It is reset to 0 after the loop
                    ' so the scenario lists can reuse it.
                    conteo = conteo + 1
                Next
                conteo = 0

                'Liberar tablas generales después de grabar en el excel
                TablaResPML.Dispose()
                ' Disposal follows the per-period loop because that loop still reads both tables.
                TablaResPMLRNV.Dispose()
                TablaResPML = Nothing
                TablaResPMLRNV = Nothing

                'Escenarios críticos
                Dim TablaEscenariosCriticos1 As DataTable = Nothing
                Dim TablaEscenariosCriticos2 As DataTable = Nothing
                Dim NombreRegistros As String = Nothing
                ' Both table variables are read right after this call, so it must assign both of
                ' them.
                generaTablasEscenariosCriticos(5, TablaEscenariosCriticos1, TablaEscenariosCriticos2)
                conteo = 0
                ' The first scenario row depends on the flags: 58 by default, 64 with the
                ' ground-up column, and 65 whenever SP is set. For example, EscribeGoundUp True
                ' with SP False starts at 64, and SP True always gives 65.
                contador = 58
                If EscribeGoundUp Then
                    contador = 64
                    If SP Then
                        contador = 65
                    End If
                Else
                    If SP Then
                        contador = 65
                    End If
                End If
                For I = 0 To TablaEscenariosCriticos1.Rows.Count - 1
                    NombreRegistros = TablaEscenariosCriticos1.Rows(I).Item("Nombre")
                    ' Names from the first scenario table go down column D starting at contador,
                    ' one row per scenario, with single quotes doubled for the SQL literal.
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$D" & contador + conteo & ":D" & contador + conteo & "] SET F1='" & NombreRegistros.Replace("'", "''") & "'"
                    IMSXCmd1.ExecuteNonQuery()
                    conteo = conteo + 1
                Next
                ' Resetting conteo makes the second list in column F start on the same row as the
                ' first list.
                conteo = 0
                For I3 As Integer = 0 To TablaEscenariosCriticos2.Rows.Count - 1
                    NombreRegistros = TablaEscenariosCriticos2.Rows(I3).Item("Nombre")
                    IMSXCmd1.CommandText = "UPDATE [" & WBBase & "$F" & contador + conteo & ":F" & contador + conteo & "] SET F1='" & NombreRegistros.Replace("'", "''") & "'"
                    IMSXCmd1.ExecuteNonQuery()
                    conteo = conteo + 1
                Next

                ' Both scenario tables are released once their names have been written.
                TablaEscenariosCriticos1.Dispose()
                TablaEscenariosCriticos2.Dispose()
                TablaEscenariosCriticos1 = Nothing
                TablaEscenariosCriticos2 = Nothing


            Catch ex As Exception
                ' Same wrapping as the summary sheet: only the message survives. The Finally
                ' closes the second connection whether or not a write failed.
                Throw New SystemException(ex.Message)
            Finally
                If Not CnMSXInfoPM Is Nothing Then
                    CnMSXInfoPM.Close()
                End If
            End Try
        End If

    End Sub

#End Region

End Class
