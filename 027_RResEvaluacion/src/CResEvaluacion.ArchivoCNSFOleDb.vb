' Writes earthquake risk-premium and PML valuation results into an Excel results workbook. It
' copies a template file to the requested output path and fills the copy's cells through OLE DB. A
' first pass fills the general-results sheet for either edition. When VersionCompleta is True, a
' second connection on the same copy fills a complete-results sheet. That sheet splits totals into
' combined, valuable and non-valuable columns, lists PML by return period and names critical
' scenarios. PML amounts come from generaTablaPML and generaTablaPMLRiesgoNoValuables, whose rows
' are added index by index, and the row with TR 1500 drives the headline PML figures. The class
' members mvarFechaCorte, Prima, PrimaDevengada and PrimaNoDevengada must already hold valuation
' results before the call.
Imports WELTEZO.FileTypes.VBUtils

Partial Public Class CResEvaluacion


    ''' <summary>
    ''' archivoExcel must not be Nothing, because its Length is read before any other check. The
    ''' general sheet reads NumeroRegistrosXCartera at indexes 1 and 2. It reads index 3 when
    ''' MostrarRiesgosNoValuables is True and index 4 when VersionCompleta is True. The error and
    ''' warning arrays are read at an index only when that index's record count is above zero and
    ''' its path is set. ValoresInformacionComplementaria is read up to index 13, so it needs at
    ''' least 14 elements. A missing template ends the Sub without writing anything and without
    ''' raising an error.
    ''' </summary>
    Sub generaArchivoCNSF(ByVal archivoExcel As String, ByVal RutaIndep As String, _
                                 ByVal RutaColect As String, ByVal RutaCumulos As String, _
                                 ByVal RutaRiesgoNoVal As String, _
                                 ByVal VersionCompleta As Boolean, ByVal VARiesNoVal As Double, _
                                 ByVal VRRiesNoVal As Double, ByVal PrimasRiesgosNoValuables As R.ClasesVarias.DatosRiesgosNoValuables.PrimaRiesgoNovaluables, _
                                 ByVal SumaRetenida As Double, _
                                 ByVal SumasAseguradasRiesgosValuables As Double, _
                                 ByVal NumeroErrorexXCartera() As Integer, ByVal NumeroRegistrosXCartera() As Integer, ByVal NumeroAdvertenciasXCartera() As Integer, _
                                 ByVal ValoresInformacionComplementaria() As Double, _
                                 ByVal MostrarRiesgosNoValuables As Boolean, _
                                 Optional ByVal EscribeGoundUp As Boolean = False, Optional ByVal SP As Boolean = False)


        Dim Abrevia As Boolean = True
        Dim Hoja As String
        ' One connection variable serves both phases. The general-sheet connection is closed in
        ' the first Finally block, and only then does the same variable receive a fresh connection
        ' for the complete-results sheet.
        Dim cnex As OleDb.OleDbConnection
        Dim xls As OleDb.OleDbCommand

        ' TablaTR holds the valuable-risk PML table from generaTablaPML, read through its TR,
        ' PMLTotal (Moneda), PMLRetenido (Moneda) and GroundUp columns. TablaTR_Retorno holds the
        ' matching non-valuable table. Every read pairs row i of one table with row i of the
        ' other.
        Dim TablaTR As DataTable
        Dim TablaTR_Retorno As DataTable
        Dim VariableSistemasOrigen As String = Nothing
        Dim NumeroElementos As Integer = 0
        Dim i As Integer = 0
        Dim ValorValuacion As Integer = 0
        Dim NumeroFila As Integer = 0
        Dim Lang As String = Nothing
        Dim TituloVersion As String = Nothing
        ' Lang takes the first two letters of the current culture name in upper case, so "es-MX"
        ' gives "ES" and "en-US" gives "EN". Substring(0, 2) needs a name of at least two
        ' characters. The invariant culture's empty name would throw here, before the Try, so that
        ' exception would leave the Sub unwrapped.
        Lang = System.Globalization.CultureInfo.CurrentCulture.Name
        Lang = Lang.Substring(0, 2)
        Lang = Lang.ToUpper
        ' NFI describes numbers written with a comma as the decimal separator and a dot as the
        ' group separator, the layout under which "1.234,56" means 1234.56. It is handed to every
        ' ConvertToDoubleRegional call that turns PML table cells into Double values. Changing
        ' these two separators therefore changes how every PML figure in both sheets is read.
        Dim NFI As New Globalization.NumberFormatInfo
        NFI.NumberDecimalSeparator = ","
        NFI.NumberGroupSeparator = "."


        '***************************************************************************************
        '
        ' FIJAMOS EL TÍTULO A LA PARTE DE CNSF
        '
        '***************************************************************************************

        TituloVersion = "RESULTADOS DE LA VALUACIÓN DE LA PRIMA DE RIESGO Y PML DE LOS SEGUROS DE TERREMOTO"


        ' Both language branches choose the same file. They pick ERNCVASEG.bin in the System
        ' folder under the application directory for the standard edition and ERNCVASEGCOMP.bin
        ' for the complete edition, so the culture does not change the template. VersionCompleta
        ' is a Boolean, so one of the two assignments runs in every branch and
        ' VariableSistemasOrigen is never left Nothing.
        If Lang <> "ES" Then
            If VersionCompleta = False Then
                '_______________________________________________________________________
                '
                ' Asignar el contenido del archivo origen
                '_______________________________________________________________________

                VariableSistemasOrigen = My.Application.Info.DirectoryPath & "\System\ERNCVASEG.bin"

            Else
                If VersionCompleta = True Then
                    '_______________________________________________________________________
                    '
                    ' Asignar el contenido del archivo origen
                    '_______________________________________________________________________

                    VariableSistemasOrigen = My.Application.Info.DirectoryPath & "\System\ERNCVASEGCOMP.bin"

                End If
            End If
        Else
            If VersionCompleta = False Then

                VariableSistemasOrigen = My.Application.Info.DirectoryPath & "\System\ERNCVASEG.bin"

            Else

                If VersionCompleta = True Then

                    VariableSistemasOrigen = My.Application.Info.DirectoryPath & "\System\ERNCVASEGCOMP.bin"

                End If

            End If

        End If

        ' Clearing cnex before the Try lets the Finally block test it. If the Sub leaves early
        ' because the template is missing or the copy fails, no connection exists yet and Close is
        ' skipped.
        cnex = Nothing

        ' Every step from the template check to the last cell of the general sheet runs inside
        ' this Try. Any exception is rethrown as a SystemException that keeps only the original
        ' message. The Finally block closes the connection whether the block completes, fails or
        ' leaves early through Exit Sub.
        Try

            '_______________________________________________________________________
            '
            ' Verificamos si existe el archivo template de resultados
            '_______________________________________________________________________

            If Not My.Computer.FileSystem.FileExists(VariableSistemasOrigen) Then Exit Sub

            '_______________________________________________________________________
            '
            ' Verificamos si existe archivo de resultados de Excel y lo copiamos
            '_______________________________________________________________________

            If archivoExcel.Length > 0 Then
                ' EndsWith is case sensitive here and checks only for ".xls". So "resultados"
                ' becomes "resultados.xls", "resultados.XLS" becomes "resultados.XLS.xls", and
                ' "resultados.xlsx" becomes "resultados.xlsx.xls". The copy is later opened as an
                ' Excel 8.0 workbook whatever name it ends up with.
                If archivoExcel.EndsWith(".xls") = False Then ' Asegurarse de que el archivo lleve extensión de Excel
                    archivoExcel = archivoExcel & ".xls"
                End If
            Else
                ' An empty name sends the output to ERNCVASEG.xls in the application directory for
                ' either edition. A second run without a name therefore replaces the previous
                ' result.
                archivoExcel = My.Application.Info.DirectoryPath & "\ERNCVASEG.xls" ' Nombre del archivo de salida
            End If

            ' The overwrite flag replaces any file already at archivoExcel, so every run starts
            ' from an unmodified copy of the template. Cells not written below keep the template's
            ' own contents. This Sub does not open the template itself; all UPDATE statements go
            ' to the copy.
            My.Computer.FileSystem.CopyFile(VariableSistemasOrigen, archivoExcel, True)

            '_______________________________________________________________________
            '
            ' Creamos el primer documento de Excel
            '_______________________________________________________________________

            Hoja = My.Resources.Idioma.ResultadosGenerales
            '_______________________________________________________________________
            '
            ' Creamos la conexión OLEDB del documento
            '_______________________________________________________________________

            cnex = New OleDb.OleDbConnection

            ' The ACE OLE DB provider opens the copy as an Excel 8.0 workbook. The string is first
            ' built with HDR=YES, then rewritten to HDR=NO on a new connection object. The first
            ' object only carries the text and is never opened.
            cnex.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;" & _
                "Data Source=" & archivoExcel & ";" & _
              "Extended Properties=""Excel 8.0;HDR=YES"""

            ' With HDR=NO the provider names the columns F1, F2 and so on. That is why a one-cell
            ' range such as [Sheet$C3:C3] exposes a single column F1 that each UPDATE sets. With
            ' HDR=YES, the single cell of each range would be read as a column name rather than as
            ' data.
            cnex = New OleDb.OleDbConnection(cnex.ConnectionString.Replace("HDR=YES", "HDR=NO"))
            ' Open must succeed before any command runs. If the provider is missing or the file is
            ' locked, the surrounding Catch rethrows the failure carrying only its message.
            cnex.Open()

            '_______________________________________________________________________
            '
            ' Creamos el comano del documento de Excel
            '_______________________________________________________________________

            xls = New OleDb.OleDbCommand

            ' One command object is reused for every cell of the general sheet. Each step replaces
            ' CommandText and executes it at once, so statements run strictly in source order.
            ' Order matters where blanking statements follow value writes, as in the hiding blocks
            ' further down that clear cells already filled. In those cases the last write to a
            ' cell wins.
            xls.Connection = cnex

            ' A Boolean is either True or False, so this block runs for both editions. The edition
            ' is decided again inside it, where two near-identical summary blocks fill rows 15 to
            ' 36.
            If VersionCompleta = True Or VersionCompleta = False Then
                '_______________________________________________________________________
                '
                ' TÍTULO DE LA VERSIÓN EN PARTE DE CNSF
                '_______________________________________________________________________

                xls.CommandText = "UPDATE [" & Hoja & "$C3:C3] SET F1 = '" & TituloVersion & "'"
                ' The title is a fixed literal with no apostrophe, so it is placed between single
                ' quotes without the quote doubling that paths and currency values receive below.
                xls.ExecuteNonQuery()

                '_______________________________________________________________________
                '
                ' Hora y fecha de cálculo de resultados
                '_______________________________________________________________________

                xls.CommandText = "UPDATE [" & Hoja & "$D4:D4] SET F1 = '" & Date.Now & "'" ' Actualizamos la fila de la fecha en el documento de Excel
                ' Date.Now is concatenated, so it becomes text in the current culture's date and
                ' time pattern and is stored as a string cell, not as an Excel date. The class
                ' field mvarFechaCorte in D5 is converted the same way.
                xls.ExecuteNonQuery()

                '_______________________________________________________________________
                '
                ' Fecha de corte
                '_______________________________________________________________________

                xls.CommandText = "UPDATE [" & Hoja & "$D5:D5] SET F1 = '" & mvarFechaCorte & "'" ' Actualizamos la fila de la fecha en el documento de Excel
                xls.ExecuteNonQuery()

                '_______________________________________________________________________
                '
                ' Sistema utilizado para el cálculo de resultados
                '_______________________________________________________________________

                xls.CommandText = "UPDATE [" & Hoja & "$D6:D6] SET F1 = 'WELTEZO, Evaluación de Riesgos Naturales'"
                xls.ExecuteNonQuery()

                '_______________________________________________________________________
                '
                ' RUTAS DE ARCHIVOS DE CARGA DE DATOS INDEPENDIENTES
                '_______________________________________________________________________

                If RutaIndep IsNot Nothing Then

                    ' Single quotes inside a path are doubled so the SQL string literal stays
                    ' intact. For example, C:\Datos\O'Neill\indep.txt is sent as
                    ' 'C:\Datos\O''Neill\indep.txt' and stored with one apostrophe. A Nothing path
                    ' writes an empty string instead, clearing whatever the template holds in D9.
                    xls.CommandText = "UPDATE [" & Hoja & "$D9:D9] SET F1 = '" & RutaIndep.Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                Else

                    xls.CommandText = "UPDATE [" & Hoja & "$D9:D9] SET F1 = ''"
                    xls.ExecuteNonQuery()

                End If
                '_______________________________________________________________________
                '
                ' RUTAS DE ARCHIVOS DE CARGA DE DATOS COLECTIVOS
                '_______________________________________________________________________

                If RutaColect IsNot Nothing Then

                    ' The collective-portfolio path goes to D10 under the same quoting and
                    ' clearing rule as D9.
                    xls.CommandText = "UPDATE [" & Hoja & "$D10:D10] SET F1 = '" & RutaColect.Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                Else

                    xls.CommandText = "UPDATE [" & Hoja & "$D10:D10] SET F1 = ''"
                    xls.ExecuteNonQuery()

                End If
                '_______________________________________________________________________
                '
                ' RUTAS DE ARCHIVOS DE CARGA DE DATOS DE RIESGOS NO VALUABLES
                '_______________________________________________________________________
                If MostrarRiesgosNoValuables = True Then

                    ' Row 11 belongs to the non-valuable-risk file only while
                    ' MostrarRiesgosNoValuables is True. When it is False, the standard edition
                    ' blanks the C11 label. The complete edition instead hands row 11 to the
                    ' cumulus file, whose path and counts move up from row 12 to row 11 further
                    ' below.
                    If RutaRiesgoNoVal IsNot Nothing Then

                        xls.CommandText = "UPDATE [" & Hoja & "$D11:D11] SET F1 = '" & RutaRiesgoNoVal.Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                    Else

                        xls.CommandText = "UPDATE [" & Hoja & "$D11:D11] SET F1 = ''"
                        xls.ExecuteNonQuery()

                    End If
                Else
                    ' OCULTAMOS RIESGOS NO VALUABLES DEL CMD DE EXCEL
                    If VersionCompleta = False Then

                        xls.CommandText = "UPDATE [" & Hoja & "$C11:C11] SET F1 = ''"
                        xls.ExecuteNonQuery()

                    End If

                End If

                '_______________________________________________________________________
                '
                ' RUTA DE CÚMULOS
                '_______________________________________________________________________

                If VersionCompleta = True Then

                    ' The cumulus row follows the non-valuable row: row 12 when that row is shown,
                    ' row 11 when it is hidden. A missing RutaCumulos clears the cell in the row
                    ' chosen this way.
                    If MostrarRiesgosNoValuables Then

                        If RutaCumulos IsNot Nothing Then

                        Else

                            xls.CommandText = "UPDATE [" & Hoja & "$D12:D12] SET F1 = ''"
                            xls.ExecuteNonQuery()

                        End If

                    Else
                        ' SI NO SE MUESTRA EL R.N.V RESTAMOS UNA FILA A CÚMULOS
                        If RutaCumulos IsNot Nothing Then

                        Else

                            xls.CommandText = "UPDATE [" & Hoja & "$D11:D11] SET F1 = ''"
                            xls.ExecuteNonQuery()

                        End If

                    End If

                End If
                '_______________________________________________________________________
                '
                ' Verificamos si hay información de Carga de Datos de la Cartera de Asegurados
                ' Registros Total Errores,etc de cartera Independiente
                '_______________________________________________________________________


                ' NÚMERO DE REGISTROS INDEPENDIENTES VÁLIDOS, NÚMERO DE REGISTROS
                ' CON ERRORES Y NÚMERO DE REGISTROS CON ADVERTENCIAS INDEPENDIENTES
                '_______________________________________________________________________
                If NumeroRegistrosXCartera(1) > 0 And (RutaIndep IsNot Nothing) Then

                    ' Portfolio counts use fixed array positions: index 1 for independent, 2 for
                    ' collective, 3 for non-valuable risks and 4 for cumulus. Index 0 is not read.
                    ' The three counts fill columns E, F and G of the portfolio's row only when at
                    ' least one record was loaded and the path is set. Otherwise all three cells
                    ' are blanked, so a zero count shows an empty row rather than zeros.
                    xls.CommandText = "UPDATE [" & Hoja & "$E9:E9] SET F1 =  '" & NumeroRegistrosXCartera(1).ToString & "'"
                    xls.ExecuteNonQuery()

                    xls.CommandText = "UPDATE [" & Hoja & "$F9:F9] SET F1 = '" & NumeroErrorexXCartera(1).ToString & "'"
                    xls.ExecuteNonQuery()

                    xls.CommandText = "UPDATE [" & Hoja & "$G9:G9] SET F1 = '" & NumeroAdvertenciasXCartera(1).ToString & "'"
                    xls.ExecuteNonQuery()

                Else


                    xls.CommandText = "UPDATE [" & Hoja & "$E9:E9] SET F1 = ''"
                    xls.ExecuteNonQuery()

                    xls.CommandText = "UPDATE [" & Hoja & "$F9:F9] SET F1 = ''"
                    xls.ExecuteNonQuery()

                    xls.CommandText = "UPDATE [" & Hoja & "$G9:G9] SET F1 = ''"
                    xls.ExecuteNonQuery()

                End If


                '_______________________________________________________________________
                '
                ' NÚMERO DE REGISTROS COLECTIVOS VÁLIDOS
                ' NÚMERO DE REGISTROS CON ERRORES  Y CON ADVERTENCIAS COLECTIVOS
                '_______________________________________________________________________
                If NumeroRegistrosXCartera(2) > 0 And (RutaColect IsNot Nothing) Then

                    ' The collective portfolio follows the same rule on row 10, reading index 2 of
                    ' the three count arrays.
                    xls.CommandText = "UPDATE [" & Hoja & "$E10:E10] SET F1 = '" & NumeroRegistrosXCartera(2).ToString & "'"
                    xls.ExecuteNonQuery()

                    xls.CommandText = "UPDATE [" & Hoja & "$F10:F10] SET F1 = '" & NumeroErrorexXCartera(2).ToString & "'"
                    xls.ExecuteNonQuery()

                    xls.CommandText = "UPDATE [" & Hoja & "$G10:G10] SET F1 = '" & NumeroAdvertenciasXCartera(2).ToString & "'"
                    xls.ExecuteNonQuery()

                Else

                    xls.CommandText = "UPDATE [" & Hoja & "$E10:E10] SET F1 = ''"
                    xls.ExecuteNonQuery()

                    xls.CommandText = "UPDATE [" & Hoja & "$F10:F10] SET F1 = ''"
                    xls.ExecuteNonQuery()

                    xls.CommandText = "UPDATE [" & Hoja & "$G10:G10] SET F1 = ''"
                    xls.ExecuteNonQuery()

                End If

                '_______________________________________________________________________
                '
                ' NÚMERO DE REGISTROS UTILIZADOS EN EL ARCHIVO DE RIESGOS NO VALUABLES
                ' NÚMERO DE REGISTROS CON ERRORES Y CON ADVERTENCIA EN EL ARCHIVO DE RIESGOS NO VALUABLES
                ' NÚMERO DE REGISTROS CON ADVERTENCIAS EN ARCHIVO DE R.N.V
                '_______________________________________________________________________
                If MostrarRiesgosNoValuables = True Then

                    ' Non-valuable counts come from index 3, on row 11. They are written or
                    ' blanked only when that row is shown. When it is hidden, row 11's E to G
                    ' cells go to the cumulus block below in the complete edition and stay
                    ' untouched in the standard edition.
                    If NumeroRegistrosXCartera(3) > 0 And (RutaRiesgoNoVal IsNot Nothing) Then

                        xls.CommandText = "UPDATE [" & Hoja & "$E11:E11] SET F1 = '" & NumeroRegistrosXCartera(3).ToString & "'"
                        xls.ExecuteNonQuery()

                        xls.CommandText = "UPDATE [" & Hoja & "$F11:F11] SET F1 = '" & NumeroErrorexXCartera(3).ToString & "'"
                        xls.ExecuteNonQuery()

                        xls.CommandText = "UPDATE [" & Hoja & "$G11:G11] SET F1= '" & NumeroAdvertenciasXCartera(3).ToString & "'"
                        xls.ExecuteNonQuery()

                    Else

                        xls.CommandText = "UPDATE [" & Hoja & "$E11:E11] SET F1=''"
                        xls.ExecuteNonQuery()

                        xls.CommandText = "UPDATE [" & Hoja & "$F11:F11] SET F1 = ''"
                        xls.ExecuteNonQuery()

                        xls.CommandText = "UPDATE [" & Hoja & "$G11:G11] SET F1= ''"
                        xls.ExecuteNonQuery()

                    End If

                End If

                If VersionCompleta = True Then
                    ' VERSIÓN COMPLETA
                    ' NÚMERO DE REGISTROS DE CÚMULOS VÁLIDOS, CON ERRORES
                    ' Y CON ADVERTENCIAS
                    If MostrarRiesgosNoValuables = True Then

                        ' Complete edition only. Cumulus counts come from index 4 and land on row
                        ' 12 beside the non-valuable row, or on row 11 when that row is hidden.
                        ' This matches the row used for the cumulus path above.
                        If NumeroRegistrosXCartera(4) > 0 And (RutaCumulos IsNot Nothing) Then

                            xls.CommandText = "UPDATE [" & Hoja & "$E12:E12] SET F1= '" & NumeroRegistrosXCartera(4).ToString & "'"
                            xls.ExecuteNonQuery()

                            xls.CommandText = "UPDATE [" & Hoja & "$F12:F12] SET F1= '" & NumeroErrorexXCartera(4).ToString & "'"
                            xls.ExecuteNonQuery()

                            xls.CommandText = "UPDATE [" & Hoja & "$G12:G12] SET F1= '" & NumeroAdvertenciasXCartera(4).ToString & "'"
                            xls.ExecuteNonQuery()

                        Else

                            xls.CommandText = "UPDATE [" & Hoja & "$E12:E12] SET F1= ''"
                            xls.ExecuteNonQuery()

                            xls.CommandText = "UPDATE [" & Hoja & "$F12:F12] SET F1= ''"
                            xls.ExecuteNonQuery()

                            xls.CommandText = "UPDATE [" & Hoja & "$G12:G12] SET F1= ''"
                            xls.ExecuteNonQuery()

                        End If

                    Else

                        ' Row 11 can be written here without clashing, because the non-valuable
                        ' block above writes it only when MostrarRiesgosNoValuables is True, which
                        ' this branch excludes.
                        If NumeroRegistrosXCartera(4) > 0 And (RutaCumulos IsNot Nothing) Then

                            xls.CommandText = "UPDATE [" & Hoja & "$E11:E11] SET F1= '" & NumeroRegistrosXCartera(4).ToString & "'"
                            xls.ExecuteNonQuery()

                            xls.CommandText = "UPDATE [" & Hoja & "$F11:F11] SET F1= '" & NumeroErrorexXCartera(4).ToString & "'"
                            xls.ExecuteNonQuery()

                            xls.CommandText = "UPDATE [" & Hoja & "$G11:G11] SET F1= '" & NumeroAdvertenciasXCartera(4).ToString & "'"
                            xls.ExecuteNonQuery()

                        Else

                            xls.CommandText = "UPDATE [" & Hoja & "$E11:E11] SET F1= ''"
                            xls.ExecuteNonQuery()

                            xls.CommandText = "UPDATE [" & Hoja & "$F11:F11] SET F1= ''"
                            xls.ExecuteNonQuery()

                            xls.CommandText = "UPDATE [" & Hoja & "$G11:G11] SET F1= ''"
                            xls.ExecuteNonQuery()

                        End If


                    End If

                End If
                ' SUMA ASEGURADA DE LOS RIESGOS VALUABLES
                If VersionCompleta = False Then

                    ' This is the standard-edition summary. By the labels beside them,
                    ' ValoresInformacionComplementaria positions 0 and 12 are valuable-only
                    ' insured and retained sums. Positions 1 and 2 are independent insured and
                    ' retained sums, 3 and 4 collective, 5 and 6 facultative. Positions 7 to 10
                    ' are issued and earned premiums, 11 is the retained sum and 13 the collective
                    ' insured sum. D15 adds independent, collective and non-valuable insured sums:
                    ' 1,000,000 + 500,000 + 250,000 gives 1,750,000, shown as culture currency
                    ' with two decimals.
                    xls.CommandText = "UPDATE [" & Hoja & "$D15:D15] SET F1 = '" & (FormatCurrency((ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()


                    ' SUMA RETENIDA RIESGOS VALUABLES
                    xls.CommandText = "UPDATE [" & Hoja & "$F15:F15] SET F1 = '" & (FormatCurrency((ValoresInformacionComplementaria(11) + VRRiesNoVal), 2)).Replace("'", "''") & "'"
                    ' F15 adds the retained sum at index 11 to VRRiesNoVal; for example, 900,000 +
                    ' 100,000 gives 1,000,000. Currency text goes through the same quote doubling
                    ' as the paths, because the culture's currency symbol or separators could
                    ' contain an apostrophe.
                    xls.ExecuteNonQuery()

                    ' PRIMA TOTAL
                    xls.CommandText = "UPDATE [" & Hoja & "$D16:D16] SET F1 = '" & (FormatCurrency((Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal), 2)).Replace("'", "''") & "'"
                    ' Premium cells add the class-level Prima results for valuable risks to the
                    ' non-valuable premiums carried in PrimasRiesgosNoValuables. D16 takes the
                    ' totals and F16 the retained parts, so Prima must be computed before this Sub
                    ' runs.
                    xls.ExecuteNonQuery()


                    ' PRIMA RETENIDA
                    xls.CommandText = "UPDATE [" & Hoja & "$F16:F16] SET F1 = '" & (FormatCurrency((Prima.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()


                    'SELECT * / EN TÉRMINOS DE :: PML (MONEDA) + PML ::

                    TablaTR = Me.generaTablaPML()

                    '_______________________________________________________________________
                    '
                    ' Inicializamos las variables para saber el % 
                    ' de PML RETENIDO Y PML TOTAL a 1500 años de TR
                    '_______________________________________________________________________

                    Dim PML_Total As Double = 0
                    Dim PML_Retenido As Double = 0
                    Dim PML_Total_ValorProporcionalSumaAsegurada As Double = 0
                    Dim PML_Retenido_ValorProporcionalAPrimaEmitida As Double = 0

                    '_______________________________________________________________________
                    '
                    ' ASIGNAMOS LOS DATOS DE SUMAS ASEGURADAS PARA CALCULAR EN TÉRMINOS DE SUMAS ASEGURADAS
                    '_______________________________________________________________________
                    Dim ArchivoDatos(8) As Double
                    Dim contador As Integer = 0
                    For Veces As Integer = 0 To 8
                        ' Nine PML Total amounts, from rows 0 to 8 of TablaTR, are copied into
                        ' ArchivoDatos. The table needs at least nine rows; otherwise the row
                        ' access throws and the whole sheet write fails through the Catch. These
                        ' amounts, the non-valuable sums and SumasAseguradasRiesgosValuables are
                        ' what generaTablaPMLRiesgoNoValuables receives to build the non-valuable
                        ' PML table read below.
                        ArchivoDatos(Veces) = ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces)("PMLTotal (Moneda)")), NFI, 1)
                    Next

                    '_______________________________________________________________________
                    '
                    ' Verificamos el conjunto de valores para diferentes valores en 
                    ' PML Total y PML retenido de riesgos no valuables
                    '_______________________________________________________________________
                    TablaTR_Retorno = Me.generaTablaPMLRiesgoNoValuables(VARiesNoVal, VRRiesNoVal, ArchivoDatos, SumasAseguradasRiesgosValuables)

                    Dim TablaPrimasEmitidasRNV As DataTable

                    '_______________________________________________________________________
                    '
                    ' Verificamos el conjunto de valores para diferentes valores en 
                    ' Prima Emitida de los riesgos no valuables
                    '_______________________________________________________________________
                    TablaPrimasEmitidasRNV = Me.generaTablaDePrimasRiesgosNoValuables(VARiesNoVal, VRRiesNoVal, PrimasRiesgosNoValuables)


                    '_______________________________________________________________________
                    '
                    ' Buscamos recorriendo "TablaTR" la fila que cumple que el 
                    ' TR de PML sea de 1500. Para tomar el valor proporcional del PML Total
                    '_______________________________________________________________________


                    For Veces1 As Integer = 1 To 7

                        ' The search for TR 1500 looks at rows 0 to 6 only, since Veces1 runs from
                        ' 1 to 7 and reads row Veces1 − 1. If no such row is found there, the four
                        ' PML values stay at zero and rows 17 and 18 show zero amounts and 0.00%.
                        ' The assignment converts TR to Integer, so a non-numeric TR cell throws.
                        contador = TablaTR.Rows(Veces1 - 1)("TR")

                        If contador = 1500 Then

                            ' PML_Total adds the valuable and non-valuable PML at the same row
                            ' index; for example, 2,000,000 + 300,000 = 2,300,000. Both amounts
                            ' pass through AgregaValorCampo and ConvertToDoubleRegional with NFI,
                            ' the same conversion used for ArchivoDatos.
                            PML_Total = (ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces1 - 1)("PMLTotal (Moneda)")), NFI, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaTR_Retorno.Rows(Veces1 - 1)("PMLTotal (Moneda)")), NFI, 1))

                            ' The proportion divides only the valuable PML, not PML_Total, by
                            ' SumasAseguradasRiesgosValuables. For example, 2,000,000 / 40,000,000
                            ' gives 0.05, written later as 5.00% in D18. Every ratio in this Sub
                            ' goes through DivideDouble rather than the / operator, so
                            ' DivideDouble's handling of a zero denominator decides what these
                            ' cells show.
                            PML_Total_ValorProporcionalSumaAsegurada = DivideDouble(ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces1 - 1)("PMLTotal (Moneda)")), NFI, 1), SumasAseguradasRiesgosValuables)

                            ' Retained PML is summed the same way; for example, 1,500,000 +
                            ' 200,000 = 1,700,000 goes to F17.
                            PML_Retenido = (ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces1 - 1)("PMLRetenido (Moneda)")), NFI, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaTR_Retorno.Rows(Veces1 - 1)("PMLRetenido (Moneda)")), NFI, 1))

                            ' The F18 ratio divides only the valuable retained PML by index 11;
                            ' for example, 1,500,000 / 900,000 gives 1.6667, shown as 166.67%.
                            ' Exit For then stops at the first row whose TR is 1500.
                            PML_Retenido_ValorProporcionalAPrimaEmitida = DivideDouble(ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces1 - 1)("PMLRetenido (Moneda)")), NFI, 1), ValoresInformacionComplementaria(11))

                            Exit For

                        End If

                    Next

                    ' The table references are dropped once the four figures are captured. The
                    ' rest of the standard summary reads only scalar values.
                    TablaTR = Nothing

                    TablaTR_Retorno = Nothing

                    ' PML TOTAL A 1500 AÑOS DE TR
                    xls.CommandText = "UPDATE [" & Hoja & "$D17:D17] SET F1 = '" & (FormatCurrency(PML_Total, 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' PML RETENIDO A 1500 AÑOS DE TR

                    xls.CommandText = "UPDATE [" & Hoja & "$F17:F17] SET F1 = '" & (FormatCurrency(PML_Retenido, 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' % QUE REPRESENTA EL PML TOTAL DE LA SUMA ASEGURADA
                    xls.CommandText = "UPDATE [" & Hoja & "$D18:D18] SET F1 = '" & (FormatNumber((PML_Total_ValorProporcionalSumaAsegurada * 100), 2)).Replace("'", "''") & "%'"
                    ' The ratio is multiplied by 100 and formatted with two decimals, and the
                    ' percent sign is appended inside the literal, so 0.05 becomes the text
                    ' "5.00%". FormatNumber also applies the culture's group separator; in en-US,
                    ' for example, 1234.5 becomes 1,234.50.
                    xls.ExecuteNonQuery()


                    ' % QUE REPRESENTA EL PML RETENIDO DE LA PRIMA EMITIDA
                    xls.CommandText = "UPDATE [" & Hoja & "$F18:F18] SET F1 = '" & (FormatNumber((PML_Retenido_ValorProporcionalAPrimaEmitida * 100), 2)).Replace("'", "''") & "%'"
                    xls.ExecuteNonQuery()

                    ' PRIMA TOTAL EN BASE DEVENGADA
                    xls.CommandText = "UPDATE [" & Hoja & "$D19:D19] SET F1 = '" & (FormatCurrency(PrimaDevengada.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, 2)).Replace("'", "''") & "'"
                    ' Earned-premium cells add PrimaDevengada for valuable risks to the earned
                    ' amounts carried by PrimasRiesgosNoValuables. D19 takes totals and F19
                    ' retained parts.
                    xls.ExecuteNonQuery()


                    ' PRIMA RETENIDA EN BASE DEVENGADA
                    xls.CommandText = "UPDATE [" & Hoja & "$F19:F19] SET F1= '" & (FormatCurrency((PrimaDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()


                    ' SUMA ASEGURADA SOLO DE RIESGOS VALUABLES

                    xls.CommandText = "UPDATE [" & Hoja & "$D25:D25] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(0), 2)).Replace("'", "''") & "'"
                    ' Rows 25 to 34 list the separate ingredients of the totals above. Each cell
                    ' takes one argument or member as it is, without combining values.
                    xls.ExecuteNonQuery()


                    ' SUMA RETENIDA SOLO DE RIESGOS VALUABLES
                    xls.CommandText = "UPDATE [" & Hoja & "$D26:D26] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(12), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()


                    ' SUMA ASEGURADA PARA COLECTIVOS
                    xls.CommandText = "UPDATE [" & Hoja & "$F26:F26] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(13), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()


                    ' PRIMA EMITIDA TOTAL
                    xls.CommandText = "UPDATE [" & Hoja & "$D27:D27] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(7), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' PRIMA EMITIDA RETENIDA
                    xls.CommandText = "UPDATE [" & Hoja & "$F27:F27] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(8), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' PRIMA DEVENGADA TOTAL
                    xls.CommandText = "UPDATE [" & Hoja & "$D28:D28] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(9), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()
                    ' PRIMA DEVENGADA RETENIDA
                    xls.CommandText = "UPDATE [" & Hoja & "$F28:F28] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(10), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' VALOR DE LAS PRIMAS EMITIDAS DE LOS RIESGOS NO VALUABLES
                    xls.CommandText = "UPDATE [" & Hoja & "$D29:D29] SET F1 = '" & (FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' VALOR DE LAS PRIMAS EMITIDAS RETENIDAS DE LOS RIESGOS NO VALUABLES
                    xls.CommandText = "UPDATE [" & Hoja & "$F29:F29] SET F1 = '" & (FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' SUMA ASEGURADA DE RIESGOS INDEPENDIENTES
                    xls.CommandText = "UPDATE [" & Hoja & "$D30:D30] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(1), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' SUMA RETENIDA DE RIESGOS INDEPENDIENTES
                    xls.CommandText = "UPDATE [" & Hoja & "$F30:F30] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(2), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' SUMA ASEGURADA DE RIESGOS COLECTIVOS
                    xls.CommandText = "UPDATE [" & Hoja & "$D31:D31] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(3), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' SUMA RETENIDA DE RIESGOS COLECTIVOS
                    xls.CommandText = "UPDATE [" & Hoja & "$F31:F31] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(4), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' SUMA ASEGURADA DE RIESGOS NO VALUABLES
                    xls.CommandText = "UPDATE [" & Hoja & "$D32:D32] SET F1 = '" & (FormatCurrency(VARiesNoVal, 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' SUMA RETENIDA DE RIESGOS NO VALUABLES
                    xls.CommandText = "UPDATE [" & Hoja & "$F32:F32] SET F1 = '" & (FormatCurrency(VRRiesNoVal, 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' SUMA ASEGURADA DE RIESGOS FACULTATIVOS
                    xls.CommandText = "UPDATE [" & Hoja & "$D33:D33] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(5), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' SUMA RETENIDA DE RIESGOS FACULTATIVOS
                    xls.CommandText = "UPDATE [" & Hoja & "$D34:D34] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(6), 2)).Replace("'", "''") & "'"
                    xls.ExecuteNonQuery()

                    ' PRIMA TOTAL POR CADA MILLAR ASEGURADO
                    xls.CommandText = "UPDATE [" & Hoja & "$D35:D35] SET F1 = '" & (FormatNumber(((DivideDouble((Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal), (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal)) * 1000)), 3)).Replace("'", "''") & " al millar'"
                    ' D35 is the premium per thousand insured. It divides total premium, including
                    ' non-valuable risks, by the combined insured sum used in D15, multiplies by
                    ' 1000 and shows three decimals followed by " al millar". For example, 3,500 /
                    ' 1,750,000 × 1000 = 2.000 al millar.
                    xls.ExecuteNonQuery()

                    ' PIE DE PÁJINA, VERSIÓN Y DIRECCIÓN WEB
                    xls.CommandText = "UPDATE [" & Hoja & "$C36:C36] SET F1 = '" & String.Format(My.Resources.Idioma.InfoResGra, My.Application.Info.Version.ToString.Substring(0, My.Application.Info.Version.ToString.Length - 2)) & "'"
                    xls.ExecuteNonQuery()

                    ' NO MOSTRAMOS RIESGOS NO VALUABLES
                    If MostrarRiesgosNoValuables = False Then

                        ' RUTA R.N.V
                        xls.CommandText = "UPDATE [" & Hoja & "$C11:C11] SET F1 = ''"
                        ' Hiding non-valuable risks in the standard edition runs after those cells
                        ' were filled. The blanks overwrite labels C11, C29 and C32 and the values
                        ' in D29, F29, D32 and F32. Moving this block above the writes would leave
                        ' the values visible.
                        xls.ExecuteNonQuery()

                        xls.CommandText = "UPDATE [" & Hoja & "$C29:C29] SET F1 = ''"
                        xls.ExecuteNonQuery()

                        ' Valor de primas emitidas de R.N.V
                        xls.CommandText = "UPDATE [" & Hoja & "$D29:D29] SET F1 = ''"
                        xls.ExecuteNonQuery()

                        xls.CommandText = "UPDATE [" & Hoja & "$F29:F29] SET F1 = ''"
                        xls.ExecuteNonQuery()

                        '_______________________________________________________________________________________________________
                        '
                        ' SUMA ASEGURADA DE RIESGOS NO VALUABLES
                        '_______________________________________________________________________________________________________

                        xls.CommandText = "UPDATE [" & Hoja & "$C32:C32] SET F1 = ''"
                        xls.ExecuteNonQuery()

                        ' SUMA ASEGURADA DE RIESGOS NO VALUABLES
                        xls.CommandText = "UPDATE [" & Hoja & "$D32:D32] SET F1 = ''"
                        xls.ExecuteNonQuery()

                        ' SUMA RETENIDA DE RIESGOS NO VALUABLES
                        xls.CommandText = "UPDATE [" & Hoja & "$F32:F32] SET F1 = ''"
                        xls.ExecuteNonQuery()

                    End If
                Else
                    If VersionCompleta = True Then

                        ' SUMA ASEGURADA DE LOS RIESGOS VALUABLES
                        xls.CommandText = "UPDATE [" & Hoja & "$D15:D15] SET F1 = '" & (FormatCurrency((ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()


                        ' SUMA RETENIDA RIESGOS VALUABLES
                        xls.CommandText = "UPDATE [" & Hoja & "$F15:F15] SET F1 = '" & (FormatCurrency((ValoresInformacionComplementaria(11) + VRRiesNoVal), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' PRIMA TOTAL
                        xls.CommandText = "UPDATE [" & Hoja & "$D16:D16] SET F1 = '" & (FormatCurrency((Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()


                        ' PRIMA RETENIDA
                        xls.CommandText = "UPDATE [" & Hoja & "$F16:F16] SET F1 = '" & (FormatCurrency((Prima.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()


                        'SELECT * / EN TÉRMINOS DE :: PML (MONEDA) + PML ::

                        TablaTR = Me.generaTablaPML()

                        '_______________________________________________________________________
                        '
                        ' Inicializamos las variables para saber el % 
                        ' de PML RETENIDO Y PML TOTAL a 1500 años de TR
                        '_______________________________________________________________________

                        Dim PML_Total As Double = 0
                        Dim PML_Retenido As Double = 0
                        Dim PML_Total_ValorProporcionalSumaAsegurada As Double = 0
                        Dim PML_Retenido_ValorProporcionalAPrimaEmitida As Double = 0

                        '_______________________________________________________________________
                        '
                        ' ASIGNAMOS LOS DATOS DE SUMAS ASEGURADAS PARA CALCULAR EN TÉRMINOS DE SUMAS ASEGURADAS
                        '_______________________________________________________________________
                        Dim ArchivoDatos(TablaTR.Rows.Count - 1) As Double
                        Dim contador As Integer = 0
                        ' In this branch ArchivoDatos is sized from the table itself, so TablaTR
                        ' may have any number of rows and generaTablaPMLRiesgoNoValuables receives
                        ' one amount per row.
                        For Veces As Integer = 0 To (ArchivoDatos.Count - 1)
                            ArchivoDatos(Veces) = ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces)("PMLTotal (Moneda)")), NFI, 1)
                        Next

                        '_______________________________________________________________________
                        '
                        ' Verificamos el conjunto de valores para diferentes valores en 
                        ' PML Total y PML retenido de riesgos no valuables
                        '_______________________________________________________________________
                        TablaTR_Retorno = Me.generaTablaPMLRiesgoNoValuables(VARiesNoVal, VRRiesNoVal, ArchivoDatos, SumasAseguradasRiesgosValuables)

                        Dim TablaPrimasEmitidasRNV As DataTable

                        '_______________________________________________________________________
                        '
                        ' Verificamos el conjunto de valores para diferentes valores en 
                        ' Prima Emitida de los riesgos no valuables
                        '_______________________________________________________________________
                        TablaPrimasEmitidasRNV = Me.generaTablaDePrimasRiesgosNoValuables(VARiesNoVal, VRRiesNoVal, PrimasRiesgosNoValuables)


                        '_______________________________________________________________________
                        '
                        ' Buscamos recorriendo "TablaTR" la fila que cumple que el 
                        ' TR de PML sea de 1500. Para tomar el valor proporcional del PML Total
                        '_______________________________________________________________________


                        For Veces1 As Integer = 1 To TablaTR.Rows.Count - 1

                            ' Veces1 runs from 1 to Rows.Count − 1 and reads row Veces1 − 1, so
                            ' rows 0 through Count − 2 are searched; with nine rows, that is rows
                            ' 0 to 7. The sums and ratios follow the standard branch's formulas.
                            ' An unmatched search again leaves zeros in rows 17 and 18.
                            contador = TablaTR.Rows(Veces1 - 1)("TR")

                            If contador = 1500 Then

                                PML_Total = (ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces1 - 1)("PMLTotal (Moneda)")), NFI, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaTR_Retorno.Rows(Veces1 - 1)("PMLTotal (Moneda)")), NFI, 1))

                                PML_Total_ValorProporcionalSumaAsegurada = DivideDouble(ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces1 - 1)("PMLTotal (Moneda)")), NFI, 1), SumasAseguradasRiesgosValuables)

                                PML_Retenido = (ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces1 - 1)("PMLRetenido (Moneda)")), NFI, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaTR_Retorno.Rows(Veces1 - 1)("PMLRetenido (Moneda)")), NFI, 1))

                                PML_Retenido_ValorProporcionalAPrimaEmitida = DivideDouble(ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces1 - 1)("PMLRetenido (Moneda)")), NFI, 1), ValoresInformacionComplementaria(11))

                                Exit For

                            End If

                        Next

                        TablaTR = Nothing

                        TablaTR_Retorno = Nothing

                        ' PML TOTAL A 1500 AÑOS DE TR
                        xls.CommandText = "UPDATE [" & Hoja & "$D17:D17] SET F1 = '" & (FormatCurrency(PML_Total, 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' PML RETENIDO A 1500 AÑOS DE TR

                        xls.CommandText = "UPDATE [" & Hoja & "$F17:F17] SET F1 = '" & (FormatCurrency(PML_Retenido, 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' % QUE REPRESENTA EL PML TOTAL DE LA SUMA ASEGURADA
                        xls.CommandText = "UPDATE [" & Hoja & "$D18:D18] SET F1 = '" & (FormatNumber((PML_Total_ValorProporcionalSumaAsegurada * 100), 2)).Replace("'", "''") & "%'"
                        xls.ExecuteNonQuery()


                        ' % QUE REPRESENTA EL PML RETENIDO DE LA PRIMA EMITIDA
                        xls.CommandText = "UPDATE [" & Hoja & "$F18:F18] SET F1 = '" & (FormatNumber((PML_Retenido_ValorProporcionalAPrimaEmitida * 100), 2)).Replace("'", "''") & "%'"
                        xls.ExecuteNonQuery()

                        ' PRIMA TOTAL EN BASE DEVENGADA
                        xls.CommandText = "UPDATE [" & Hoja & "$D19:D19] SET F1 = '" & (FormatCurrency(PrimaDevengada.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()


                        ' PRIMA RETENIDA EN BASE DEVENGADA
                        xls.CommandText = "UPDATE [" & Hoja & "$F19:F19] SET F1= '" & (FormatCurrency((PrimaDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()


                        ' SUMA ASEGURADA SOLO DE RIESGOS VALUABLES

                        xls.CommandText = "UPDATE [" & Hoja & "$D25:D25] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(0), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()


                        ' SUMA RETENIDA SOLO DE RIESGOS VALUABLES
                        xls.CommandText = "UPDATE [" & Hoja & "$D26:D26] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(12), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()


                        ' SUMA ASEGURADA PARA COLECTIVOS
                        xls.CommandText = "UPDATE [" & Hoja & "$F26:F26] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(13), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()


                        ' PRIMA EMITIDA TOTAL
                        xls.CommandText = "UPDATE [" & Hoja & "$D27:D27] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(7), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' PRIMA EMITIDA RETENIDA
                        xls.CommandText = "UPDATE [" & Hoja & "$F27:F27] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(8), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' PRIMA DEVENGADA TOTAL
                        xls.CommandText = "UPDATE [" & Hoja & "$D28:D28] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(9), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()
                        ' PRIMA DEVENGADA RETENIDA
                        xls.CommandText = "UPDATE [" & Hoja & "$F28:F28] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(10), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' VALOR DE LAS PRIMAS EMITIDAS DE LOS RIESGOS NO VALUABLES
                        xls.CommandText = "UPDATE [" & Hoja & "$D29:D29] SET F1 = '" & (FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' VALOR DE LAS PRIMAS EMITIDAS RETENIDAS DE LOS RIESGOS NO VALUABLES
                        xls.CommandText = "UPDATE [" & Hoja & "$F29:F29] SET F1 = '" & (FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' SUMA ASEGURADA DE RIESGOS INDEPENDIENTES
                        xls.CommandText = "UPDATE [" & Hoja & "$D30:D30] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(1), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' SUMA RETENIDA DE RIESGOS INDEPENDIENTES
                        xls.CommandText = "UPDATE [" & Hoja & "$F30:F30] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(2), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' SUMA ASEGURADA DE RIESGOS COLECTIVOS
                        xls.CommandText = "UPDATE [" & Hoja & "$D31:D31] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(3), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' SUMA RETENIDA DE RIESGOS COLECTIVOS
                        xls.CommandText = "UPDATE [" & Hoja & "$F31:F31] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(4), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' SUMA ASEGURADA DE RIESGOS NO VALUABLES
                        xls.CommandText = "UPDATE [" & Hoja & "$D32:D32] SET F1 = '" & (FormatCurrency(VARiesNoVal, 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' SUMA RETENIDA DE RIESGOS NO VALUABLES
                        xls.CommandText = "UPDATE [" & Hoja & "$F32:F32] SET F1 = '" & (FormatCurrency(VRRiesNoVal, 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' SUMA ASEGURADA DE RIESGOS FACULTATIVOS
                        xls.CommandText = "UPDATE [" & Hoja & "$D33:D33] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(5), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' SUMA RETENIDA DE RIESGOS FACULTATIVOS
                        xls.CommandText = "UPDATE [" & Hoja & "$D34:D34] SET F1 = '" & (FormatCurrency(ValoresInformacionComplementaria(6), 2)).Replace("'", "''") & "'"
                        xls.ExecuteNonQuery()

                        ' PRIMA TOTAL POR CADA MILLAR ASEGURADO
                        xls.CommandText = "UPDATE [" & Hoja & "$D35:D35] SET F1 = '" & (FormatNumber(((DivideDouble((Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal), (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal)) * 1000)), 3)).Replace("'", "''") & " al millar'"
                        xls.ExecuteNonQuery()

                        ' PIE DE PÁJINA, VERSIÓN Y DIRECCIÓN WEB
                        xls.CommandText = "UPDATE [" & Hoja & "$C36:C36] SET F1 = '" & String.Format(My.Resources.Idioma.InfoResGra, My.Application.Info.Version.ToString.Substring(0, My.Application.Info.Version.ToString.Length - 2)) & "'"
                        xls.ExecuteNonQuery()

                        ' NO MOSTRAMOS RIESGOS NO VALUABLES
                        If MostrarRiesgosNoValuables = False Then

                            ' Valor de primas emitidas de R.N.V
                            xls.CommandText = "UPDATE [" & Hoja & "$C29:C29] SET F1 = ''"
                            ' The complete-edition hiding block leaves C11 as it is. With
                            ' non-valuable risks hidden, row 11 holds the cumulus path and counts
                            ' written above.
                            xls.ExecuteNonQuery()

                            ' Valor de primas emitidas de R.N.V
                            xls.CommandText = "UPDATE [" & Hoja & "$D29:D29] SET F1 = ''"
                            xls.ExecuteNonQuery()

                            xls.CommandText = "UPDATE [" & Hoja & "$F29:F29] SET F1 = ''"
                            xls.ExecuteNonQuery()

                            '_______________________________________________________________________________________________________
                            '
                            ' SUMA ASEGURADA DE RIESGOS NO VALUABLES
                            '_______________________________________________________________________________________________________

                            xls.CommandText = "UPDATE [" & Hoja & "$C32:C32] SET F1 = ''"
                            xls.ExecuteNonQuery()

                            ' SUMA ASEGURADA DE RIESGOS NO VALUABLES
                            xls.CommandText = "UPDATE [" & Hoja & "$D32:D32] SET F1 = ''"
                            xls.ExecuteNonQuery()

                            ' SUMA RETENIDA DE RIESGOS NO VALUABLES
                            xls.CommandText = "UPDATE [" & Hoja & "$F32:F32] SET F1 = ''"
                            xls.ExecuteNonQuery()

                        End If

                    End If

                End If

            End If

        Catch ex As Exception
            ' Callers see a SystemException carrying only the message, not the original exception
            ' type or stack trace. The Finally block still runs after the rethrow.
            Throw New SystemException(ex.Message)

        Finally

            ' Closing here matters because the complete-edition phase opens a new connection to
            ' the same file right after. The Nothing check covers early exits where no connection
            ' was created.
            If Not cnex Is Nothing Then
                cnex.Close()
            End If

        End Try

        '_____________________________________________________________________________________________________
        '_____________________________________________________________________________________________________
        '
        ' CIERRE DE  VALUACIÓN ESTÁNDARD, VERSIÓN POR PARÁMETROS
        '_____________________________________________________________________________________________________
        '_____________________________________________________________________________________________________

        If VersionCompleta = True Then

            '_______________________________________________________________________
            '
            ' Configuración para documento de resultados de valuación para 
            ' la versión de valuación de riesgos naturales completa
            '_______________________________________________________________________

            Hoja = My.Resources.Idioma.ResultadosGeneralesCompleto

            ' The complete-results sheet is filled only for the complete edition, through a fresh
            ' connection built with the same HDR=NO rewrite. Open is called before the inner Try,
            ' so a failure to open escapes unwrapped and skips that Finally. Failures inside the
            ' Try are wrapped and still close the connection.
            cnex = New OleDb.OleDbConnection

            cnex.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;" & _
                "Data Source=" & archivoExcel & ";" & _
              "Extended Properties=""Excel 8.0;HDR=YES"""

            cnex = New OleDb.OleDbConnection(cnex.ConnectionString.Replace("HDR=YES", "HDR=NO"))
            cnex.Open()

            Dim xls1 As OleDb.OleDbCommand

            xls1 = New OleDb.OleDbCommand

            xls1.Connection = cnex

            '_______________________________________________________________________
            '_______________________________________________________________________
            '
            ' LLENAR "CONCENTRADO DE VALORES DE TEMBLOR POR CONCEPTO"
            '_______________________________________________________________________
            '_______________________________________________________________________

            Try

                '_______________________________________________________________________
                '
                ' Hora y fecha de cálculo de resultados
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$D5:D5] SET F1 = '" & Date.Now & "'" ' Actualizamos la fila de la fecha en el documento de Excel
                ' This sheet places its header values one row lower than the general sheet:
                ' computation time in D5, cut-off date in D6 and system name in D7. The file paths
                ' stay in rows 9 to 12.
                xls1.ExecuteNonQuery()

                '_______________________________________________________________________
                '
                ' Fecha de corte
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$D6:D6] SET F1 = '" & mvarFechaCorte & "'" ' Actualizamos la fila de la fecha en el documento de Excel
                xls1.ExecuteNonQuery()

                '_______________________________________________________________________
                '
                ' Sistema utilizado para el cálculo de resultados
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$D7:D7] SET F1 = 'WELTEZO, Evaluación de Riesgos Naturales'"
                xls1.ExecuteNonQuery()

                '_______________________________________________________________________
                '
                ' RUTAS DE ARCHIVOS DE CARGA DE DATOS INDEPENDIENTES
                '_______________________________________________________________________

                If RutaIndep IsNot Nothing Then

                    xls1.CommandText = "UPDATE [" & Hoja & "$D9:D9] SET F1 = '" & RutaIndep.Replace("'", "''") & "'"
                    xls1.ExecuteNonQuery()

                Else

                    xls1.CommandText = "UPDATE [" & Hoja & "$D9:D9] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                End If
                '_______________________________________________________________________
                '
                ' RUTAS DE ARCHIVOS DE CARGA DE DATOS COLECTIVOS
                '_______________________________________________________________________

                If RutaColect IsNot Nothing Then

                    xls1.CommandText = "UPDATE [" & Hoja & "$D10:D10] SET F1 = '" & RutaColect.Replace("'", "''") & "'"
                    xls1.ExecuteNonQuery()

                Else

                    xls1.CommandText = "UPDATE [" & Hoja & "$D10:D10] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                End If
                '_______________________________________________________________________
                '
                ' RUTAS DE ARCHIVOS DE CARGA DE DATOS DE RIESGOS NO VALUABLES
                '_______________________________________________________________________
                If MostrarRiesgosNoValuables = True Then

                    If RutaRiesgoNoVal IsNot Nothing Then

                        xls1.CommandText = "UPDATE [" & Hoja & "$D11:D11] SET F1 = '" & RutaRiesgoNoVal.Replace("'", "''") & "'"
                        xls1.ExecuteNonQuery()

                    Else

                        xls1.CommandText = "UPDATE [" & Hoja & "$D11:D11] SET F1 = ''"
                        xls1.ExecuteNonQuery()

                    End If

                End If

                ' RUTAS DE CÚMULOS
                If MostrarRiesgosNoValuables = True Then

                    ' Path rows follow the general sheet's placement. The non-valuable path sits
                    ' on row 11 when shown, and the cumulus path on row 12 when that row is shown
                    ' or on row 11 when it is not. Unlike the general sheet, this sheet receives
                    ' no record counts and no C11 blanking.
                    If RutaCumulos IsNot Nothing Then

                    Else

                        xls1.CommandText = "UPDATE [" & Hoja & "$D12:D12] SET F1= ''"
                        xls1.ExecuteNonQuery()

                    End If

                Else
                    ' SI NO SE MUESTRA EL R.N.V RESTAMOS UNA FILA A CÚMULOS
                    If RutaCumulos IsNot Nothing Then

                    Else

                        xls1.CommandText = "UPDATE [" & Hoja & "$D11:D11] SET F1 = ''"
                        xls1.ExecuteNonQuery()

                    End If

                End If


                ' SUMA ASEGURADA
                xls1.CommandText = "UPDATE [" & Hoja & "$E16:E16] SET F1='" & (FormatCurrency((ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal), 2)).Replace("'", "''") & "'"
                ' From row 16 down, column E carries the combined figure, F the valuable-risk part
                ' and G the non-valuable part. Insured sums use indexes 1 and 3 plus VARiesNoVal,
                ' so E16 = F16 + G16; for example, 1,500,000 + 250,000 = 1,750,000.
                xls1.ExecuteNonQuery()

                ' SUMA ASEGURADA RIESGOS VALUABLES
                xls1.CommandText = "UPDATE [" & Hoja & "$F16:F16] SET F1='" & (FormatCurrency((ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3)), 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()

                'SUMA ASEGURADA TOTAL RIESGOS NO VALUABLES
                xls1.CommandText = "UPDATE [" & Hoja & "$G16:G16] SET F1='" & (FormatCurrency(VARiesNoVal, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()

                ' SUMA RETENIDA (TOTAL Y RIESGOS VALUABLES)
                xls1.CommandText = "UPDATE [" & Hoja & "$E17:E17] SET F1='" & (FormatCurrency((ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4) + VRRiesNoVal), 2)).Replace("'", "''") & "'"
                ' Retained sums on row 17 are built from indexes 2 and 4, the independent and
                ' collective retained sums, not from index 11 as in the general sheet. This makes
                ' E17 = F17 + G17 by construction.
                xls1.ExecuteNonQuery()

                xls1.CommandText = "UPDATE [" & Hoja & "$F17:F17] SET F1='" & (FormatCurrency((ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4)), 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()

                ' SUMA RETENIDA TOTAL RIESGOS NO VALUABLES
                xls1.CommandText = "UPDATE [" & Hoja & "$G17:G17] SET F1='" & (FormatCurrency(VRRiesNoVal, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()

                ' PROPORCIÓN DE LA SUMA RETENIDA RESPECTO A LA SUMA ASEGURADA
                Dim SumaAseguradaProporcional As Double = 0
                ' Row 18 gives retained over insured for each column. With retained 1,100,000 and
                ' insured 1,750,000, E18 shows 62.86%. F18 uses only the valuable parts. G18
                ' divides VRRiesNoVal by VARiesNoVal; for example, 100,000 / 250,000 = 40.00%.
                SumaAseguradaProporcional = (DivideDouble((ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4) + VRRiesNoVal), (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal)))
                xls1.CommandText = "UPDATE [" & Hoja & "$E18:E18] SET F1='" & (FormatNumber((SumaAseguradaProporcional * 100), 2)).Replace("'", "''") & "%'"
                xls1.ExecuteNonQuery()

                ' PROPORCIÓN DE LA SUMA RETENIDA RESPECTO A LA SUMA ASEGURADA DE RIESGOS VALUABLES
                SumaAseguradaProporcional = (DivideDouble((ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4)), (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3))))
                xls1.CommandText = "UPDATE [" & Hoja & "$F18:F18] SET F1='" & (FormatNumber((SumaAseguradaProporcional * 100), 2)).Replace("'", "''") & "%'"
                xls1.ExecuteNonQuery()

                ' PROPORCIÓN DE LA SUMA RETENIDA RESPECTO A LA SUMA ASEGURADA DE RIESGOS NO VALUABLES
                SumaAseguradaProporcional = (DivideDouble((VRRiesNoVal), (VARiesNoVal)))
                xls1.CommandText = "UPDATE [" & Hoja & "$G18:G18] SET F1='" & (FormatNumber((SumaAseguradaProporcional * 100), 2)).Replace("'", "''") & "%'"
                xls1.ExecuteNonQuery()
                SumaAseguradaProporcional = 0

                '_______________________________________________________________________
                '
                ' VERIFICAR LOS CONJUNTOS DE VALORES DONDE EL TR = 1500
                '_______________________________________________________________________

                SumaAseguradaProporcional = 0
                'SELECT * / EN TÉRMINOS DE :: PML (MONEDA) + PML ::

                TablaTR = Me.generaTablaPML()

                '_______________________________________________________________________
                '
                ' Inicializamos las variables para saber el % de PML RETENIDO Y PML TOTAL 
                ' a 1500 años de TR
                '_______________________________________________________________________

                Dim PML_Total As Double = 0
                Dim PML_Total_Prop As Double = 0
                Dim PML_Total_Retorno As Double = 0
                Dim PML_Retenido As Double = 0
                Dim PML_Retenido_Prop As Double = 0
                Dim PML_Retenido_Retorno As Double = 0
                Dim PML_Total_ValorProporcionalSumaAsegurada As Double = 0
                Dim PML_Retenido_ValorProporcionalAPrimaEmitida_Retenido As Double = 0

                '_______________________________________________________________________
                '
                ' ASIGNAMOS LOS DATOS DE SUMAS ASEGURADAS PARA CALCULAR EN TÉRMINOS
                ' DE SUMAS ASEGURADAS
                '_______________________________________________________________________
                Dim ArchivoDatos(TablaTR.Rows.Count - 1) As Double
                Dim contador As Integer = 0

                For Veces As Integer = 0 To TablaTR.Rows.Count - 1
                    ' Here ArchivoDatos covers every row of TablaTR before the non-valuable PML
                    ' table is generated from it.
                    ArchivoDatos(Veces) = ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces)("PMLTotal (Moneda)")), NFI, 1)
                Next

                '_______________________________________________________________________
                '
                ' Verificamos el conjunto de valores para diferentes valores en 
                ' PML Total y PML retenido de riesgos no valuables
                '_______________________________________________________________________
                TablaTR_Retorno = Me.generaTablaPMLRiesgoNoValuables(VARiesNoVal, VRRiesNoVal, ArchivoDatos, SumasAseguradasRiesgosValuables)

                ' The row with TR 1500 is searched among rows 0 to Count − 2. All twelve cells of
                ' rows 19, 20, 22 and 23 are written inside the match. If no such row exists,
                ' those cells keep the template's contents instead of showing zeros.
                For Veces1 As Integer = 1 To TablaTR.Rows.Count - 1
                    contador = TablaTR.Rows(Veces1 - 1)("TR")

                    If contador = 1500 Then
                        ' E19 is the combined PML, F19 the valuable PML and G19 the non-valuable
                        ' PML at the same row index, so E19 = F19 + G19; for example, 2,000,000 +
                        ' 300,000 = 2,300,000.
                        PML_Total = (ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces1 - 1)("PMLTotal (Moneda)")), NFI, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaTR_Retorno.Rows(Veces1 - 1)("PMLTotal (Moneda)")), NFI, 1))

                        xls1.CommandText = "UPDATE [" & Hoja & "$E19:E19] SET F1='" & (FormatCurrency((PML_Total), 2)).Replace("'", "''") & "'"
                        xls1.ExecuteNonQuery()

                        PML_Total_Prop = ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces1 - 1)("PMLTotal (Moneda)")), NFI, 1)
                        xls1.CommandText = "UPDATE [" & Hoja & "$F19:F19] SET F1='" & (FormatCurrency((PML_Total_Prop), 2)).Replace("'", "''") & "'"
                        xls1.ExecuteNonQuery()

                        ' PML_Total_Retorno keeps the non-valuable part separately so the G20
                        ' ratio below can reuse it.
                        PML_Total_Retorno = ConvertToDoubleRegional(AgregaValorCampo(TablaTR_Retorno.Rows(Veces1 - 1)("PMLTotal (Moneda)")), NFI, 1)
                        xls1.CommandText = "UPDATE [" & Hoja & "$G19:G19] SET F1='" & (FormatCurrency(PML_Total_Retorno, 2)).Replace("'", "''") & "'"
                        xls1.ExecuteNonQuery()

                        ' =======================================================
                        ' EL PML TOTAL SE DIVIDE ENTRE LA SUMA ASEGURADA TOTAL,
                        ' INCLUYENDO LA DE LOS RIESGOS NO VALUABLES
                        ' =======================================================

                        PML_Total_ValorProporcionalSumaAsegurada = DivideDouble((PML_Total), (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal))
                        ' D18 on the general sheet divides the valuable PML by
                        ' SumasAseguradasRiesgosValuables. E20 instead divides the combined PML by
                        ' the combined insured sum; for example, 2,300,000 / 41,750,000 gives
                        ' 5.51%.
                        xls1.CommandText = "UPDATE [" & Hoja & "$E20:E20] SET F1='" & (FormatNumber((PML_Total_ValorProporcionalSumaAsegurada * 100), 2)).Replace("'", "''") & "%'"
                        xls1.ExecuteNonQuery()

                        ' F20 divides the valuable PML by the sum of indexes 1 and 3; for example,
                        ' 2,000,000 / 41,500,000 gives 4.82%.
                        PML_Total_ValorProporcionalSumaAsegurada = DivideDouble((PML_Total_Prop), (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3)))
                        xls1.CommandText = "UPDATE [" & Hoja & "$F20:F20] SET F1='" & (FormatNumber((PML_Total_ValorProporcionalSumaAsegurada * 100), 2)).Replace("'", "''") & "%'"
                        xls1.ExecuteNonQuery()

                        ' G20 divides the non-valuable PML by VARiesNoVal; for example, 30,000 /
                        ' 250,000 gives 12.00%.
                        PML_Total_ValorProporcionalSumaAsegurada = DivideDouble((PML_Total_Retorno), VARiesNoVal)
                        xls1.CommandText = "UPDATE [" & Hoja & "$G20:G20] SET F1='" & (FormatNumber((PML_Total_ValorProporcionalSumaAsegurada * 100), 2)).Replace("'", "''") & "%'"
                        xls1.ExecuteNonQuery()

                        ' =============== PML RETENIDO SOBRE SUMAS RETENIDAS
                        PML_Retenido = (ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces1 - 1)("PMLRetenido (Moneda)")), NFI, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaTR_Retorno.Rows(Veces1 - 1)("PMLRetenido (Moneda)")), NFI, 1))
                        ' E22 to G22 repeat the same split for retained PML, with E22 being the
                        ' sum of F22 and G22.
                        xls1.CommandText = "UPDATE [" & Hoja & "$E22:E22] SET F1='" & (FormatCurrency((PML_Retenido), 2)).Replace("'", "''") & "'"
                        xls1.ExecuteNonQuery()

                        PML_Retenido_Prop = (ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces1 - 1)("PMLRetenido (Moneda)")), NFI, 1))
                        xls1.CommandText = "UPDATE [" & Hoja & "$F22:F22] SET F1='" & (FormatCurrency((PML_Retenido_Prop), 2)).Replace("'", "''") & "'"
                        xls1.ExecuteNonQuery()

                        PML_Retenido_Retorno = ConvertToDoubleRegional(AgregaValorCampo(TablaTR_Retorno.Rows(Veces1 - 1)("PMLRetenido (Moneda)")), NFI, 1)
                        xls1.CommandText = "UPDATE [" & Hoja & "$G22:G22] SET F1='" & (FormatCurrency(PML_Retenido_Retorno, 2)).Replace("'", "''") & "'"
                        xls1.ExecuteNonQuery()

                        ' LA DIVISIÓN DEL PML RETENIDO VALUABLE Y NO VALUABLE LA HACEMOS ENTRE LA SUMA RETENIDA
                        ' DE LOS RIESGOS VALUABLES MÁS LA DE LOS RIESGOS NO VALUABLES

                        PML_Retenido_ValorProporcionalAPrimaEmitida_Retenido = DivideDouble((PML_Retenido), (ValoresInformacionComplementaria(11) + VRRiesNoVal))
                        ' E23 divides combined retained PML by index 11 plus VRRiesNoVal, the same
                        ' denominator as the general sheet's F15. F23 divides the valuable part by
                        ' indexes 2 and 4. The two retained denominators differ whenever index 11
                        ' differs from the sum of indexes 2 and 4.
                        xls1.CommandText = "UPDATE [" & Hoja & "$E23:E23] SET F1='" & (FormatNumber((PML_Retenido_ValorProporcionalAPrimaEmitida_Retenido * 100), 2)).Replace("'", "''") & "%'"
                        xls1.ExecuteNonQuery()

                        PML_Retenido_ValorProporcionalAPrimaEmitida_Retenido = DivideDouble((PML_Retenido_Prop), (ValoresInformacionComplementaria(2) + ValoresInformacionComplementaria(4)))
                        xls1.CommandText = "UPDATE [" & Hoja & "$F23:F23] SET F1='" & (FormatNumber((PML_Retenido_ValorProporcionalAPrimaEmitida_Retenido * 100), 2)).Replace("'", "''") & "%'"
                        xls1.ExecuteNonQuery()

                        PML_Retenido_ValorProporcionalAPrimaEmitida_Retenido = DivideDouble((PML_Retenido_Retorno), VRRiesNoVal)
                        ' G23 divides the non-valuable retained PML by VRRiesNoVal; for example,
                        ' 20,000 / 100,000 gives 20.00%.
                        xls1.CommandText = "UPDATE [" & Hoja & "$G23:G23] SET F1='" & (FormatNumber((PML_Retenido_ValorProporcionalAPrimaEmitida_Retenido * 100), 2)).Replace("'", "''") & "%'"
                        xls1.ExecuteNonQuery()

                        Exit For

                    End If

                Next


                '_______________________________________________________________________
                '
                ' Prima Neta total (Emitida)
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$E25:E25] SET F1='" & (FormatCurrency((Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal), 2)).Replace("'", "''") & "'"
                ' Premium rows 25 to 31 follow the E = F + G layout. Valuable amounts come from
                ' Prima, PrimaDevengada and PrimaNoDevengada, and non-valuable ones from the
                ' matching members of PrimasRiesgosNoValuables. For example, issued premium 3,000
                ' plus 500 gives 3,500 in E25.
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima Neta Total (Emitida) RIESGOS VALUABLES (sólo catastróficos)
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE  [" & Hoja & "$F25:F25] SET F1='" & (FormatCurrency((Prima.Total), 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima Neta Total (Emitida) Riesgos No Valuables
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$G25:G25] SET F1='" & (FormatCurrency((PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal), 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima Total Neta (Devengada)
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$E26:E26] SET F1='" & (FormatCurrency(PrimaDevengada.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima Total Neta (Devengada) RIESGOS VALUABLES SOLO CATASTRÓFICOS
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$F26:F26] SET F1='" & (FormatCurrency(PrimaDevengada.Total, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima Total Neta (Devengada) RIESGOS NO VALUABLES 
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$G26:G26] SET F1='" & (FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima TOTAL NETA NO DEVENGADA
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$E27:E27] SET F1='" & (FormatCurrency(PrimaNoDevengada.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalNoDevengada, 2)).Replace("'", "''") & "'"
                ' The unearned row 27 mirrors row 26, using PrimaNoDevengada and the unearned
                ' non-valuable member, so E27 = F27 + G27.
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima TOTAL NETA NO DEVENGADA Riesgos Valuables
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$F27:F27] SET F1='" & (FormatCurrency(PrimaNoDevengada.Total, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' NO DEVENGADA RIESGOS NO VALUABLES
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$G27:G27] SET F1='" & (FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalNoDevengada, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima TOTAL RETENIDA
                '_______________________________________________________________________
                xls1.CommandText = "UPDATE [" & Hoja & "$E28:E28] SET F1='" & (FormatCurrency(Prima.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima TOTAL RETENIDA Riesgos Valuables
                '_______________________________________________________________________
                xls1.CommandText = "UPDATE [" & Hoja & "$F28:F28] SET F1='" & (FormatCurrency(Prima.Retenida, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima TOTAL RETENIDA Riesgos No Valuables
                '_______________________________________________________________________
                xls1.CommandText = "UPDATE [" & Hoja & "$G28:G28] SET F1='" & (FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima TOTAL RETENIDA (Devengada y no devengada)
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$E29:E29] SET F1='" & (FormatCurrency(PrimaDevengada.Retenida + PrimaNoDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2)).Replace("'", "''") & "'"
                ' E29 adds the earned and unearned retained premiums of both kinds. It holds the
                ' same four terms that E30 and E31 split between them.
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima TOTAL RETENIDA (Devengada y No Devengada) RIESGOS VALUABLES 
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$F29:F29] SET F1='" & (FormatCurrency(PrimaNoDevengada.Retenida + PrimaDevengada.Retenida, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima TOTAL RETENIDA (Devengada y No Devengada) RIESGOS NO VALUABLES
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$G29:G29] SET F1='" & (FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima RETENIDA Devengada
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$E30:E30] SET F1='" & (FormatCurrency(PrimaDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima RETENIDA Devengada Riesgos Valuables
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$F30:F30] SET F1='" & (FormatCurrency(PrimaDevengada.Retenida, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima RETENIDA Devengada Riesgos No Valuables
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$G30:G30] SET F1='" & (FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima RETENIDA NO DEVENGADA
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$E31:E31] SET F1='" & (FormatCurrency(PrimaNoDevengada.Retenida + PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima TOTAL RETENIDA NO DEVENGADA  Riesgos Valuables
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$F31:F31] SET F1='" & (FormatCurrency(PrimaNoDevengada.Retenida, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                '_______________________________________________________________________
                '
                ' Prima TOTAL RETENIDA NO DEVENGADA    Riesgos No Valuables
                '_______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$G31:G31] SET F1='" & (FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()

                ' _______________________________________________________________________
                '
                ' OPCIONAL DE SUMA ASEGURADA (E35 y F35) PARA RIESGOS VALUABLES
                ' _______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$E35:E35] SET F1='" & (FormatCurrency(ValoresInformacionComplementaria(0), 2)).Replace("'", "''") & "'"
                ' E35 and F35 both show index 0, the valuable-only insured sum. Likewise, E37 and
                ' F37 below both show index 12.
                xls1.ExecuteNonQuery()

                xls1.CommandText = "UPDATE [" & Hoja & "$F35:F35] SET F1='" & (FormatCurrency(ValoresInformacionComplementaria(0), 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()


                ' _______________________________________________________________________
                '
                ' SUMA ASEGURADA (E36, F36 y G36), INCLUYENDO LA DE RIESGOS NO VALUABLES
                ' _______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$E36:E36] SET F1='" & FormatCurrency(ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal, 2).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()

                xls1.CommandText = "UPDATE [" & Hoja & "$F36:F36] SET F1='" & FormatCurrency(ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3), 2).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()

                xls1.CommandText = "UPDATE [" & Hoja & "$G36:G36] SET F1='" & FormatCurrency(VARiesNoVal, 2).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                ' _______________________________________________________________________
                '
                ' OPCIONAL DE SUMA RETENIDA (E37 y F37) PARA RIESGOS VALUABLES
                ' _______________________________________________________________________
                xls1.CommandText = "UPDATE [" & Hoja & "$E37:E37] SET F1='" & (FormatCurrency(ValoresInformacionComplementaria(12), 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()

                xls1.CommandText = "UPDATE [" & Hoja & "$F37:F37] SET F1='" & (FormatCurrency(ValoresInformacionComplementaria(12), 2)).Replace("'", "''") & "'"
                xls1.ExecuteNonQuery()
                ' _______________________________________________________________________
                '
                ' OPCIONAL DE PRIMA DIFERENTE POR CADA MILLAR ASEGURADO VALUABLES Y NO VALUABLES
                ' _______________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$E38:E38] SET F1='" & (FormatNumber((DivideDouble((Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal), ValoresInformacionComplementaria(0)) * 1000), 3)).Replace("'", "''") & " al millar'"
                xls1.ExecuteNonQuery()

                xls1.CommandText = "UPDATE [" & Hoja & "$F38:F38] SET F1='" & (FormatNumber((DivideDouble((Prima.Total), ValoresInformacionComplementaria(0)) * 1000), 3)).Replace("'", "''") & " al millar'"
                xls1.ExecuteNonQuery()

                xls1.CommandText = "UPDATE [" & Hoja & "$E39:E39] SET F1='" & (FormatNumber((DivideDouble((Prima.Total + PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal), (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal)) * 1000), 3)).Replace("'", "''") & " al millar'"
                xls1.ExecuteNonQuery()

                '_______________________________________________________________________________
                '
                ' DIVISIÓN ENTRE LA SUMA ASEGURADA TOTAL ASEGURADA (POLIZA POR POLIZA)
                '_______________________________________________________________________________

                xls1.CommandText = "UPDATE [" & Hoja & "$F39:F39] SET F1='" & (FormatNumber((DivideDouble((Prima.Total), (ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3))) * 1000), 3)).Replace("'", "''") & " al millar'"
                xls1.ExecuteNonQuery()

                xls1.CommandText = "UPDATE [" & Hoja & "$G39:G39] SET F1='" & (FormatNumber((DivideDouble((PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal), (VARiesNoVal)) * 1000), 3)).Replace("'", "''") & " al millar'"
                xls1.ExecuteNonQuery()

                ' _______________________________________________________________________
                '
                ' PIE DE PÁJINA, VERSIÓN Y DIRECCIÓN WEB
                ' _______________________________________________________________________


                xls1.CommandText = "UPDATE [" & Hoja & "$C41:C41] SET F1='" & String.Format(My.Resources.Idioma.InfoResGra, My.Application.Info.Version.ToString.Substring(0, My.Application.Info.Version.ToString.Length - 2)) & "'"
                ' The footer goes to row 41 here and is built by the same version-trimming rule as
                ' the general sheet's C36.
                xls1.ExecuteNonQuery()

                ' With non-valuable risks hidden, column G is blanked on rows 14, 16 to 32, 36,
                ' 37, 39 and 40. This runs after all those values were written, so these
                ' statements must stay after the writes. Rows 15, 33 to 35 and 38 of column G are
                ' not touched.
                If MostrarRiesgosNoValuables = False Then

                    ' _______________________________________________________________________
                    '
                    '                    QUITAMOS EL VALOR DE LOS RIESGOS NO VALUABLES 
                    '            CONCENTRADO DE VALORES DE TEMBLOR POR CONCEPTO
                    ' _______________________________________________________________________

                    xls1.CommandText = "UPDATE [" & Hoja & "$G14:G14] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G16:G16] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G17:G17] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G18:G18] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G19:G19] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G20:G20] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G21:G21] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G22:G22] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G23:G23] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G24:G24] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G25:G25] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G26:G26] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G27:G27] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G28:G28] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G29:G29] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G30:G30] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G31:G31] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G32:G32] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G36:G36] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G37:G37] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G39:G39] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                    xls1.CommandText = "UPDATE [" & Hoja & "$G40:G40] SET F1 = ''"
                    xls1.ExecuteNonQuery()

                End If

                '_______________________________________________________________________
                '_______________________________________________________________________
                '
                ' LLENAR LOS "TR POR CADA CONCEPTO"
                '_______________________________________________________________________
                '_______________________________________________________________________

                Dim Contador1 As Integer = 0
                Dim PMLTotalB As Double = 0
                Dim PorcDePMLDeTotal As Double = 0
                Dim PMLRetenidoB As Double = 0
                Dim GroundUp As Double = 0
                Dim PorcDePMLDeRetenido As Double = 0

                '_____________________________________________________________________________
                '
                ' VALOR ASEGURADO TOTAL Y RETENIDO (VALUABLES Y NO VALUABLES)
                ' PARA CALCULAR EL PORCENTAJE DE PARTICIPACIÓN
                '_____________________________________________________________________________

                Dim ValorAseguradoGeneralNVValuable As Double = ValoresInformacionComplementaria(1) + ValoresInformacionComplementaria(3) + VARiesNoVal
                ' These two denominators drive the participation percentages on every
                ' return-period row. The first is insured sums including non-valuable risks. The
                ' second is index 11 plus VRRiesNoVal, the same denominator as E23.
                Dim ValorAseguradoGeneralRetenidoNVValuable As Double = ValoresInformacionComplementaria(11) + VRRiesNoVal

                ' The return-period table covers exactly the first nine rows of both PML tables
                ' and writes sheet rows 45 to 53 as Contador1 runs from 0 to 8. For example,
                ' Veces2 = 3 reads row index 2 and writes row 47. Both tables need at least nine
                ' rows.
                For Veces2 As Integer = 1 To 9

                    ' Número de TR
                    contador = TablaTR.Rows(Veces2 - 1)("TR")
                    ' The TR goes to column C as the plain text of the integer, with no number
                    ' formatting.
                    xls1.CommandText = "UPDATE [" & Hoja & "$C" & (45 + Contador1) & ":C" & (45 + Contador1) & "] SET F1='" & contador & "'"
                    xls1.ExecuteNonQuery()

                    ' PML TOTAL PARA CADA TR
                    PMLTotalB = (ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces2 - 1)("PMLTotal (Moneda)")), NFI, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaTR_Retorno.Rows(Veces2 - 1)("PMLTotal (Moneda)")), NFI, 1))
                    xls1.CommandText = "UPDATE [" & Hoja & "$D" & (45 + Contador1) & ":D" & (45 + Contador1) & "] SET F1='" & (FormatCurrency(PMLTotalB, 2)).Replace("'", "''") & "'"
                    xls1.ExecuteNonQuery()

                    ' PORCENTAJE DE PARTICIPACIÓN: PML TOTAL ENTRE LA SUMA ASEGURADA TOTAL (VALUABLES Y NO VALUABLES)
                    PorcDePMLDeTotal = DivideDouble(PMLTotalB * 100, ValorAseguradoGeneralNVValuable)
                    ' The percentage multiplies the amount by 100 before dividing; for example,
                    ' 2,300,000 × 100 / 41,750,000 = 5.51, shown as 5.51%.
                    xls1.CommandText = "UPDATE [" & Hoja & "$E" & (45 + Contador1) & ":E" & (45 + Contador1) & "] SET F1='" & (FormatNumber(PorcDePMLDeTotal, 2)).Replace("'", "''") & "%'"
                    xls1.ExecuteNonQuery()

                    ' PML RETENIDO PARA CADA TR
                    PMLRetenidoB = (ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces2 - 1)("PMLRetenido (Moneda)")), NFI, 1) + ConvertToDoubleRegional(AgregaValorCampo(TablaTR_Retorno.Rows(Veces2 - 1)("PMLRetenido (Moneda)")), NFI, 1))
                    xls1.CommandText = "UPDATE [" & Hoja & "$F" & (45 + Contador1) & ":F" & (45 + Contador1) & "] SET F1='" & (FormatCurrency(PMLRetenidoB, 2)).Replace("'", "''") & "'"
                    xls1.ExecuteNonQuery()

                    ' PORCENTAJE DE PARTICIPACIÓN RETENIDO: PML RETENIDO ENTRE LA SUMA RETENIDA (VALUABLES Y NO VALUABLES)
                    PorcDePMLDeRetenido = DivideDouble(PMLRetenidoB * 100, ValorAseguradoGeneralRetenidoNVValuable)
                    ' Column G applies the same rule to retained PML; for example, 170,000 × 100 /
                    ' 1,000,000 gives 17.00%.
                    xls1.CommandText = "UPDATE [" & Hoja & "$G" & (45 + Contador1) & ":G" & (45 + Contador1) & "] SET F1='" & (FormatNumber(PorcDePMLDeRetenido, 2)).Replace("'", "''") & "%'"
                    xls1.ExecuteNonQuery()

                    ' The ground-up amount is read only when requested, from the GroundUp column
                    ' of TablaTR alone, and goes to column H. Without the flag, column H is not
                    ' touched.
                    If EscribeGoundUp Then
                        ' GROUND UP PARA CADA TR
                        GroundUp = ConvertToDoubleRegional(AgregaValorCampo(TablaTR.Rows(Veces2 - 1)("GroundUp")), NFI, 1)
                        xls1.CommandText = "UPDATE [" & Hoja & "$H" & (45 + Contador1) & ":H" & (45 + Contador1) & "] SET F1='" & (FormatCurrency(GroundUp, 2)).Replace("'", "''") & "'"
                        xls1.ExecuteNonQuery()
                    End If

                    ' Contador1 advances once per pass, so the sheet row is 44 + Veces2 throughout
                    ' the loop.
                    Contador1 = Contador1 + 1

                Next

                Contador1 = 0

                ' The PML tables are disposed only after the loop, because the return-period rows
                ' are their last reads; disposing them earlier would break those reads.
                TablaTR.Dispose()
                TablaTR_Retorno.Dispose()
                TablaTR = Nothing
                TablaTR_Retorno = Nothing


                '_____________________________________________________________________________
                '
                ' RECORRER DATATABLE DE ESCENARIOS CRÍTICOS PARA TRANSFERIR LOS DATOS AL EXCEL
                '_____________________________________________________________________________
                Dim TablaEscenariosCriticos As DataTable = Nothing
                Dim TablaEscenariosCriticos_Retorno As DataTable = Nothing
                Dim Nombre As String = Nothing

                '_____________________________________________________________________________
                '
                ' LLAMAMOS LA FUNCIÓN QUE NOS DEVUELVE LOS VALORES DE LOS ESCENARIOS CRÍTICOS
                '_____________________________________________________________________________
                generaTablasEscenariosCriticos(5, TablaEscenariosCriticos, TablaEscenariosCriticos_Retorno)

                ' The two scenario tables start as Nothing and are read afterwards, so
                ' generaTablasEscenariosCriticos must fill them through reference parameters. If
                ' either comes back Nothing, the Rows access throws and the Catch wraps the error.
                Contador1 = 0

                ' FILA INICIAL DE LOS ESCENARIOS CRÍTICOS
                Dim nHoy As Integer = 58
                ' The first scenario row depends on the two optional flags. It is 58 when neither
                ' is set, 64 with ground-up only, and 65 whenever SP is True, with or without
                ' ground-up.
                If EscribeGoundUp Then
                    ' GROUND UP PARA TODOS LOS TR
                    nHoy = 64
                    If SP Then
                        nHoy = 65
                    End If
                Else
                    If SP = True Then
                        nHoy = 65
                    End If
                End If

                '_____________________________________________________________________________
                '
                '  Colocamos los nombres del campo del escenario critico 
                '_____________________________________________________________________________

                For Veces As Integer = 0 To TablaEscenariosCriticos.Rows.Count - 1

                    ' Names from the first table go to column D starting at nHoy, one sheet row
                    ' per table row, with single quotes doubled. A DBNull name would fail the
                    ' implicit String conversion.
                    Nombre = TablaEscenariosCriticos.Rows(Veces)("Nombre")

                    xls1.CommandText = "UPDATE [" & Hoja & "$D" & (nHoy + Contador1) & ":D" & (nHoy + Contador1) & "] SET F1='" & Nombre.Replace("'", "''") & "'"
                    xls1.ExecuteNonQuery()

                    Contador1 = Contador1 + 1

                Next
                ' Resetting Contador1 makes the second list start on the same sheet row as the
                ' first, so the two lists sit side by side in columns D and F even when their
                ' lengths differ.
                Contador1 = 0
                For Veces As Integer = 0 To TablaEscenariosCriticos_Retorno.Rows.Count - 1

                    Nombre = TablaEscenariosCriticos_Retorno.Rows(Veces)("Nombre")

                    ' Column F receives the second table's names. Rows past the end of the shorter
                    ' list keep the template's contents.
                    xls1.CommandText = "UPDATE [" & Hoja & "$F" & (nHoy + Contador1) & ":F" & (nHoy + Contador1) & "] SET F1='" & Nombre.Replace("'", "''") & "'"
                    xls1.ExecuteNonQuery()

                    Contador1 = Contador1 + 1

                Next
                ' The scenario tables are released once both lists are written; nothing after this
                ' point reads them.
                TablaEscenariosCriticos.Dispose()
                TablaEscenariosCriticos_Retorno.Dispose()
                TablaEscenariosCriticos = Nothing
                TablaEscenariosCriticos_Retorno = Nothing

            Catch ex As Exception
                ' Errors on the complete-results sheet are wrapped the same way as on the general
                ' sheet. The Finally block then closes the second connection, ending the Sub's use
                ' of the workbook.
                Throw New SystemException(ex.Message)
            Finally
                If Not cnex Is Nothing Then
                    cnex.Close()
                End If
            End Try

        End If

    End Sub

End Class
