Imports System.Data.OleDb
Imports System.IO

Public Class CAdoNet

    ''' <summary>
    ''' Reads a whole worksheet into a new DataSet and hands it back through the ByRef DSExcel,
    ''' replacing whatever the caller passed in. HojaExcel is appended to the SELECT as given, so
    ''' the caller must pass the sheet in the form the ACE provider accepts, usually bracketed with
    ''' a trailing $. Fill is called without a table name, so the rows land in the DataSet's default
    ''' table.
    ''' </summary>
    Public Sub LeerHojaExcel(ByVal ArchivoExcel As String, ByVal HojaExcel As String, ByRef DSExcel As DataSet)
        Dim ACE As OleDbConnection = New OleDbConnection()
        Dim OCommand As OleDbCommand = New OleDbCommand()
        Dim OleDBDA As OleDbDataAdapter = New OleDbDataAdapter()
        Dim DSSistema As DataSet = New DataSet()
        ' HDR=YES makes the provider take the sheet's first row as column names, so that row is
        ' not returned as data.
        ACE.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ArchivoExcel & ";Extended Properties=""Excel 8.0;HDR=YES"""
        ACE.Open()
        OCommand.CommandText = "SELECT * FROM " & HojaExcel
        OCommand.Connection = ACE
        OleDBDA.SelectCommand = OCommand
        OleDBDA.Fill(DSSistema)
        DSExcel = DSSistema
        ACE.Close()
    End Sub
    ''' <summary>
    ''' Builds the general-results workbook in two phases. First it overwrites ArchivoExcel with the
    ''' template and writes header cells: dates, portfolio names, footer text and hazard labels.
    ''' Then it closes that connection and lets IngresarDatosExcel write the numeric results from
    ''' Primas and the shared totals. Any failure in either phase is rethrown as a new Exception
    ''' that carries only the original message.
    ''' </summary>
    Public Sub EscribeArchivoResultadosGeneralesXls(ByVal ArchivoExcel As String, ByVal Primas As RES_PEL)
        Dim Peligro As Byte
        Dim SalvoA As Byte

        Dim ACE, ACECabeceras As OleDbConnection
        Dim OCommand As OleDbCommand
        Dim Version As String
        Dim PortafIND As String
        Dim PortafCol As String
        Try
            ' Copying with overwrite set to True replaces any earlier file at ArchivoExcel, so
            ' every run starts from a clean template. Every cell address used below assumes that
            ' template's layout.
            System.IO.File.Copy(Path.Combine(systemPath, "System", My.Resources.Multilenguaje.ERNCVASEG), ArchivoExcel, True)
            '' Create Connection to Excel Workbook
            ACE = New OleDbConnection
            ACE.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ArchivoExcel & ";Extended Properties=""Excel 8.0;HDR=YES"""

            ' This connection uses HDR=NO, so a one-cell range such as F4:F4 has no header row.
            ' The provider then names its only column F1, which is why every UPDATE below sets F1.
            ACECabeceras = New OleDbConnection(ACE.ConnectionString.Replace("HDR=YES", "HDR=NO"))
            ACECabeceras.Open()
            OCommand = New OleDbCommand
            OCommand.Connection = ACECabeceras

            ' The sheet name comes from a localized resource, so it must match the sheet name in
            ' the template. The date is concatenated in the current culture's text format and
            ' quoted, so the cell receives a string rather than an Excel date.
            OCommand.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F4:F4] SET F1 = '" & Now.Date() & "'"
            OCommand.ExecuteNonQuery()
            OCommand.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F6:F6] SET F1 = '" & Program._analysis.CutOffDate.Date() & "'"
            OCommand.ExecuteNonQuery()

            ' F8 always receives the same fixed literal, whatever the analysis is.
            OCommand.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F8:F8] SET F1 = 'Grupo Ficticio'"
            OCommand.ExecuteNonQuery()

            ' The reinsurance mode writes nothing here, so D12 and D13 keep their template
            ' contents. Only the automatic-system mode fills them with portfolio file names.
            If VersionReaseguro Then
            ElseIf VersionSistemaAutomatico Then
                PortafIND = ""
                PortafCol = ""
                ' If the analysis holds several portfolios of the same type, each one overwrites
                ' the previous value, so the last one in the collection wins. A type with no
                ' portfolio leaves an empty string.
                For Each p As Portfolio In Program._analysis.Portfolios
                    Select Case p.Type
                        Case portfolioType.ind
                            PortafIND = p.FileName
                        Case portfolioType.col
                            PortafCol = p.FileName
                    End Select
                Next
                ' OLE DB binds ? placeholders by position, so the name "F1" given to AddWithValue
                ' is only a label. Clearing the collection before each Add keeps exactly one value
                ' bound to the single placeholder.
                OCommand.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D12:D12] SET F1 = ?"
                OCommand.Parameters.Clear()
                OCommand.Parameters.AddWithValue("F1", If(PortafIND, ""))
                OCommand.ExecuteNonQuery()

                OCommand.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D13:D13] SET F1 = ?"
                OCommand.Parameters.Clear()
                OCommand.Parameters.AddWithValue("F1", If(PortafCol, ""))
                OCommand.ExecuteNonQuery()
                ' The later commands reuse OCommand with literal text and no placeholders, so
                ' leftover parameters are cleared here first.
                OCommand.Parameters.Clear()
            End If

            Version = "RH-Mex®   1.0.4.59"

            ' The footer cell C56 is built from two localized phrases, the fixed Version text and
            ' a fixed literal. The whole value is single-quoted, so a quote inside any resource
            ' string would end the literal early.
            OCommand.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$C56:C56] SET F1 = '" & My.Resources.Multilenguaje.AnalisisRealizadoConElSistema & " " & Version & " " & My.Resources.Multilenguaje.DesarrolladoX & " Grupo Ficticio, S.C.'"
            OCommand.ExecuteNonQuery()
            '/////////////////////////////////////////
            'SE HAN CARGADO TODOS LOS DATOS GENERALES POR AHORA
            '/////////////////////////////////////////////////

            If VersionExpress Then
                ' In Express mode only C36 and C37 are blanked. The hazard table and the results
                ' text file are skipped entirely.
                OCommand.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$C36:C36] SET F1 = '" & "" & "'"
                OCommand.ExecuteNonQuery()
                OCommand.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$C37:C37] SET F1 = '" & "" & "'"
                OCommand.ExecuteNonQuery()
            Else
                ' The Using block closes the text file even when a Substring or CByte below
                ' throws. The exception then reaches the outer Catch.
                Using Lector As New StreamReader(obtenerRutaArchivo(2, False))
                    For SalvoA = 1 To 7
                        ' SalvoA runs from 1 to 7, so TR(1)..TR(7) go to C40..C46; for example,
                        ' SalvoA = 3 writes TR(3) to C42. The value is not quoted, so it reaches
                        ' the provider as a literal. These rows match the D through G rows that
                        ' the PML writers fill later.
                        OCommand.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$C" & 39 + SalvoA & ":C" & 39 + SalvoA & "] SET F1 = " & TR(SalvoA)
                        OCommand.ExecuteNonQuery()
                    Next
                    Dim CostoMaxPossiblestr As String
                    Dim pTemp As String = Nothing
                    Dim LineT As String

                    ' The first line of the file is read and discarded before the fixed-width
                    ' records start.
                    LineT = Lector.ReadLine()

                    ' Each of the next five lines is a fixed-width record. Seven characters
                    ' starting at index 1 hold a hazard code, and 50 characters starting at index
                    ' 32 hold a description. A line shorter than 82 characters makes Substring
                    ' throw, which aborts the whole workbook.
                    For SalvoA = 0 To 4

                        LineT = Lector.ReadLine()
                        ' Codes 1 to 6 map to localized hazard names. Any other code leaves pTemp
                        ' unchanged: on the first record it is Nothing and concatenates as empty
                        ' text, and later it repeats the previous record's name.
                        Select Case CByte(LineT.Substring(1, 7))
                            Case 1
                                pTemp = My.Resources.Multilenguaje.Marea
                            Case 2
                                pTemp = My.Resources.Multilenguaje.Viento
                            Case 3
                                pTemp = My.Resources.Multilenguaje.Tsunami
                            Case 4
                                pTemp = My.Resources.Multilenguaje.Granizo
                            Case 5
                                pTemp = My.Resources.Multilenguaje.Inundacion
                            Case 6
                                pTemp = My.Resources.Multilenguaje.Huracan
                        End Select

                        CostoMaxPossiblestr = LineT.Substring(32, 50)
                        ' The cell text becomes "<hazard> <Por> <trimmed description>"; for
                        ' example, code 2 with description "  Zona A  " gives the wind name, the
                        ' localized "Por" word and "Zona A".
                        CostoMaxPossiblestr = pTemp & " " & My.Resources.Multilenguaje.Por & " " & Trim(CostoMaxPossiblestr)

                        ' SalvoA runs from 0 to 4, so records go to D51..D55. The text is passed
                        ' as a parameter, so quotes in the file's text are bound as values rather
                        ' than parsed as SQL.
                        OCommand.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D" & SalvoA + 51 & ":D" & SalvoA + 51 & "] SET F1 = ?"
                        OCommand.Parameters.Clear()
                        OCommand.Parameters.AddWithValue("F1", CostoMaxPossiblestr)
                        OCommand.ExecuteNonQuery()
                    Next
                    ' Records six to ten of the file fill F51..F55, in the same format as the D
                    ' column. Their names come from ObtieneNombrePeligro instead of the local
                    ' Select Case, so the set of accepted codes is whatever that function handles.
                    For SalvoA = 0 To 4
                        LineT = Lector.ReadLine()
                        Peligro = CByte(LineT.Substring(1, 7))
                        pTemp = ObtieneNombrePeligro(Peligro)
                        CostoMaxPossiblestr = LineT.Substring(32, 50)
                        CostoMaxPossiblestr = pTemp & " " & My.Resources.Multilenguaje.Por & " " & Trim(CostoMaxPossiblestr)
                        OCommand.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F" & SalvoA + 51 & ":F" & SalvoA + 51 & "] SET F1 = ?"
                        OCommand.Parameters.Clear()
                        OCommand.Parameters.AddWithValue("F1", CostoMaxPossiblestr)
                        OCommand.ExecuteNonQuery()
                    Next
                    OCommand.Parameters.Clear()
                End Using
            End If
            ' The header connection must be closed before IngresarDatosExcel opens its own
            ' connection to the same file.
            ACECabeceras.Close()

            IngresarDatosExcel(ArchivoExcel, Primas)

            Exit Sub
        Catch e As Exception
            ' ACECabeceras is still Nothing if File.Copy or the connection setup failed, so it is
            ' checked before closing.
            If ACECabeceras IsNot Nothing Then ACECabeceras.Close()
            Throw New Exception(e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the finished template with HDR=NO and loads four sheets into one DataSet. It then
    ''' closes the connection and passes the same closed connection to the four writers in turn.
    ''' Each writer opens and closes the connection itself, so each call needs it closed on entry.
    ''' Any failure while loading propagates, because this method has no handler.
    ''' </summary>
    Public Sub IngresarDatosExcel(ByVal RutaArchivo As String, ByVal ResultadoPrimas As RES_PEL)
        Dim ACE As OleDbConnection = New OleDbConnection()
        Dim OCommand As OleDbCommand = New OleDbCommand()
        Dim CONECTION As String

        Dim ArchivoExcel As String = RutaArchivo
        Dim OleDBDA As OleDbDataAdapter
        Dim DSSistema As DataSet = New DataSet()

        '' Create Connection to Excel Workbook
        CONECTION = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ArchivoExcel & ";Extended Properties=""Excel 8.0;HDR=NO"""
        OleDBDA = New OleDbDataAdapter()

        ACE.ConnectionString = CONECTION
        ACE.Open()

        '' Fire excel command and dataset
        OCommand.Connection = ACE
        OleDBDA.SelectCommand = OCommand

        '' Select Sheets

        OCommand.CommandText = "SELECT * FROM Asegurable"
        ' Each Fill adds a table under the given name. A sheet or range missing from the template
        ' makes Fill throw before any value is written.
        OleDBDA.Fill(DSSistema, "TBAsegurable")

        OCommand.CommandText = "SELECT * FROM Retencion"
        OleDBDA.Fill(DSSistema, "TBRetencion")

        OCommand.CommandText = "SELECT * FROM PMLTotal"
        OleDBDA.Fill(DSSistema, "TBPMLTotal")

        OCommand.CommandText = "SELECT * FROM PMLRetenida"
        OleDBDA.Fill(DSSistema, "TBPMLRetenida")

        ' The connection must be closed here because IngresaDatosTBAsegurable calls Open on it
        ' first.
        ACE.Close()

        IngresaDatosTBAsegurable(ACE, DSSistema, OleDBDA, ResultadoPrimas)
        IngresaDatosTBRetenida(ACE, DSSistema, OleDBDA, ResultadoPrimas)
        IngresaDatosPMLTotal(ACE, DSSistema, OleDBDA)
        IngresaDatosPMLRetenida(ACE, DSSistema, OleDBDA)
    End Sub
    ''' <summary>
    ''' Writes the insured-value block. D22 gets the shared total Val_Aseg_Total, D23..D25 get the
    ''' annual, earned and unearned premium totals, and F23..F25 get each premium per thousand of
    ''' insured value. D26 and F26 get PML(6).Total and its percentage of the insured value. Any
    ''' exception is swallowed after closing the connection, so cells not yet written keep their
    ''' template values.
    ''' </summary>
    Public Sub IngresaDatosTBAsegurable(ByVal Conexion As OleDbConnection, ByVal DSet As DataSet, ByVal DAdapter As OleDbDataAdapter, ByVal Prima As RES_PEL)
        Try
            Dim OCommandTB As New OleDbCommand()

            OCommandTB.Connection = Conexion
            Conexion.Open()

            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D22:D22] SET F1 = " & Val_Aseg_Total
            OCommandTB.ExecuteNonQuery()


            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D23:D23] SET F1 = " & Prima.PPAnual.Total
            OCommandTB.ExecuteNonQuery()
            ' Rate per thousand: a premium of 2,500 on an insured value of 10,000,000 gives 2,500
            ' / 10,000,000 * 1000 = 0.25.
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F23:F23] SET F1 = " & Prima.PPAnual.Total / Val_Aseg_Total * 1000
            OCommandTB.ExecuteNonQuery()
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D24:D24] SET F1 = " & Prima.PPDevengada.Total
            OCommandTB.ExecuteNonQuery()
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F24:F24] SET F1 = " & Prima.PPDevengada.Total / Val_Aseg_Total * 1000
            OCommandTB.ExecuteNonQuery()
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D25:D25] SET F1 = " & Prima.PPNodevengada.Total
            OCommandTB.ExecuteNonQuery()
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F25:F25] SET F1 = " & Prima.PPNodevengada.Total / Val_Aseg_Total * 1000
            OCommandTB.ExecuteNonQuery()

            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D26:D26] SET F1 = " & PML(6).Total
            OCommandTB.ExecuteNonQuery()

            ' PML is expressed per hundred, not per thousand: 500,000 / 10,000,000 * 100 = 5.
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F26:F26] SET F1 = " & PML(6).Total / Val_Aseg_Total * 100
            OCommandTB.ExecuteNonQuery()
            Conexion.Close()
        Catch e As Exception
            Conexion.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the retained block. D31 gets Val_Indem_Ret and F31 gets its percentage of the total
    ''' insured value, and D32..D35 get the retained premiums and the retained PML(6). The rates in
    ''' F32..F34 use a base chosen by PrimaRespectoTotal, and F35 uses a base chosen by
    ''' PMLRespectoTotal. Unlike IngresaDatosTBAsegurable, this method has no handler, so a failed
    ''' UPDATE propagates.
    ''' </summary>
    Public Sub IngresaDatosTBRetenida(ByVal Conexion As OleDbConnection, ByVal DSet As DataSet, ByVal DAdapter As OleDbDataAdapter, ByVal Prima As RES_PEL)
        Dim OCommandTB As New OleDbCommand()

        OCommandTB.Connection = Conexion
        Conexion.Open()

        OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D31:D31] SET F1 = " & Val_Indem_Ret
        OCommandTB.ExecuteNonQuery()
        OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F31:F31] SET F1 = " & Val_Indem_Ret / Val_Aseg_Total * 100
        OCommandTB.ExecuteNonQuery()

        If PrimaRespectoTotal Then
            ' With the total insured value as the base, a 0/0 result (NaN) is replaced by 0. IIf
            ' evaluates both branches, so the division runs twice, but the result is the same
            ' either way.
            Dim PrimaAnualRes As Double = IIf(Double.IsNaN(Prima.PPAnual.Retenida / Val_Aseg_Total), 0, Prima.PPAnual.Retenida / Val_Aseg_Total)
            Dim ppDevengadaTotal As Double = IIf(Double.IsNaN(Prima.PPDevengada.Retenida / Val_Aseg_Total), 0, Prima.PPDevengada.Retenida / Val_Aseg_Total)
            Dim ppNoDevegadaTotal As Double = IIf(Double.IsNaN(Prima.PPNodevengada.Retenida / Val_Aseg_Total), 0, Prima.PPNodevengada.Retenida / Val_Aseg_Total)

            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D32:D32] SET F1 = " & Prima.PPAnual.Retenida
            OCommandTB.ExecuteNonQuery()
            ' Example: a retained annual premium of 1,200 on 4,000,000 gives 0.0003, and F32
            ' receives 0.3 per thousand.
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F32:F32] SET F1 = " & PrimaAnualRes * 1000
            OCommandTB.ExecuteNonQuery()
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D33:D33] SET F1 = " & Prima.PPDevengada.Retenida
            OCommandTB.ExecuteNonQuery()
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F33:F33] SET F1 = " & ppDevengadaTotal * 1000
            OCommandTB.ExecuteNonQuery()
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D34:D34] SET F1 = " & Prima.PPNodevengada.Retenida
            OCommandTB.ExecuteNonQuery()
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F34:F34] SET F1 = " & ppNoDevegadaTotal * 1000
            OCommandTB.ExecuteNonQuery()

            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D35:D35] SET F1 = " & PML(6).Retenida
            OCommandTB.ExecuteNonQuery()
        Else
            ' With the retained indemnity as the base, Val_Indem_Ret may be zero. 0/0 gives NaN,
            ' which IIf turns into 0, and a nonzero premium over 0 gives Infinity, which the next
            ' lines also turn into 0.
            Dim PrimaAnualRes As Double = IIf(Double.IsNaN(Prima.PPAnual.Retenida / Val_Indem_Ret), 0, Prima.PPAnual.Retenida / Val_Indem_Ret)
            Dim ppDevengadaTotal As Double = IIf(Double.IsNaN(Prima.PPDevengada.Retenida / Val_Indem_Ret), 0, Prima.PPDevengada.Retenida / Val_Indem_Ret)
            Dim ppNoDevegadaTotal As Double = IIf(Double.IsNaN(Prima.PPNodevengada.Retenida / Val_Indem_Ret), 0, Prima.PPNodevengada.Retenida / Val_Indem_Ret)
            If Double.IsInfinity(PrimaAnualRes) Then PrimaAnualRes = 0
            If Double.IsInfinity(ppDevengadaTotal) Then ppDevengadaTotal = 0
            If Double.IsInfinity(ppNoDevegadaTotal) Then ppNoDevegadaTotal = 0
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D32:D32] SET F1 = " & Prima.PPAnual.Retenida
            OCommandTB.ExecuteNonQuery()
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F32:F32] SET F1 = " & PrimaAnualRes * 1000
            OCommandTB.ExecuteNonQuery()
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D33:D33] SET F1 = " & Prima.PPDevengada.Retenida
            OCommandTB.ExecuteNonQuery()
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F33:F33] SET F1 = " & ppDevengadaTotal * 1000
            OCommandTB.ExecuteNonQuery()
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D34:D34] SET F1 = " & Prima.PPNodevengada.Retenida
            OCommandTB.ExecuteNonQuery()
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F34:F34] SET F1 = " & ppNoDevegadaTotal * 1000
            OCommandTB.ExecuteNonQuery()

            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D35:D35] SET F1 = " & PML(6).Retenida
            OCommandTB.ExecuteNonQuery()
        End If
        Dim PML6BasePrimaAseg As Double
        If PMLRespectoTotal Then
            ' PML(6).Retenida is written as a percentage of the chosen base. For example, 200,000
            ' / 4,000,000 = 0.05 is written as 5. Only the retained-indemnity branch also clears
            ' Infinity.
            PML6BasePrimaAseg = IIf(Double.IsNaN(PML(6).Retenida / Val_Aseg_Total), 0, PML(6).Retenida / Val_Aseg_Total)
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F35:F35] SET F1 = " & PML6BasePrimaAseg * 100
            OCommandTB.ExecuteNonQuery()
        Else
            PML6BasePrimaAseg = IIf(Double.IsNaN(PML(6).Retenida / Val_Indem_Ret), 0, PML(6).Retenida / Val_Indem_Ret)
            If Double.IsInfinity(PML6BasePrimaAseg) Then PML6BasePrimaAseg = 0
            OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F35:F35] SET F1 = " & PML6BasePrimaAseg * 100
            OCommandTB.ExecuteNonQuery()
        End If
        Conexion.Close()
    End Sub

    ''' <summary>
    ''' Unless running in Express mode, fills D40..D46 with PML(1)..PML(7) totals, so SalvoA = 0
    ''' writes PML(1) to D40. E40..E46 get each total divided by Val_Aseg_Total as a plain fraction,
    ''' not scaled by 100 or 1000. The connection is opened and closed in Express mode too, so it is
    ''' always closed on return.
    ''' </summary>
    Public Sub IngresaDatosPMLTotal(ByVal Conexion As OleDbConnection, ByVal DSet As DataSet, ByVal DAdapter As OleDbDataAdapter)
        Dim OCommandTB As New OleDbCommand()

        OCommandTB.Connection = Conexion
        Conexion.Open()
        If Not VersionExpress Then
            For SalvoA As Byte = 0 To 6
                OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$D" & 40 + SalvoA & ":D" & 40 + SalvoA & "] SET F1 = " & PML(SalvoA + 1).Total
                OCommandTB.ExecuteNonQuery()
                OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$E" & 40 + SalvoA & ":E" & 40 + SalvoA & "] SET F1 = " & PML(SalvoA + 1).Total / Val_Aseg_Total
                OCommandTB.ExecuteNonQuery()
            Next
        End If

        Conexion.Close()
    End Sub
    ''' <summary>
    ''' Fills F40..F46 with retained PML(1)..PML(7). G40..G46 get each value divided by the total
    ''' insured value when PMLRespectoTotal is set, and by Val_Indem_Ret otherwise. When
    ''' Val_Indem_Ret is zero, G receives the raw retained PML instead of a ratio, so no division by
    ''' zero occurs. For example, 300,000 over a base of 3,000,000 writes 0.1.
    ''' </summary>
    Public Sub IngresaDatosPMLRetenida(ByVal Conexion As OleDbConnection, ByVal DSet As DataSet, ByVal DAdapter As OleDbDataAdapter)
        Dim OCommandTB As New OleDbCommand()

        OCommandTB.Connection = Conexion
        Conexion.Open()
        If Not VersionExpress Then
            For SalvoA As Byte = 0 To 6
                If PMLRespectoTotal Then
                    OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F" & 40 + SalvoA & ":F" & 40 + SalvoA & "] SET F1 = " & PML(SalvoA + 1).Retenida
                    OCommandTB.ExecuteNonQuery()
                    OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$G" & 40 + SalvoA & ":G" & 40 + SalvoA & "] SET F1 = " & PML(SalvoA + 1).Retenida / Val_Aseg_Total
                    OCommandTB.ExecuteNonQuery()
                Else
                    If Val_Indem_Ret = 0 Then
                        OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F" & 40 + SalvoA & ":F" & 40 + SalvoA & "] SET F1 = " & PML(SalvoA + 1).Retenida
                        OCommandTB.ExecuteNonQuery()
                        OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$G" & 40 + SalvoA & ":G" & 40 + SalvoA & "] SET F1 = " & PML(SalvoA + 1).Retenida
                        OCommandTB.ExecuteNonQuery()
                    Else
                        OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$F" & 40 + SalvoA & ":F" & 40 + SalvoA & "] SET F1 = " & PML(SalvoA + 1).Retenida
                        OCommandTB.ExecuteNonQuery()
                        OCommandTB.CommandText = "UPDATE [" & My.Resources.Multilenguaje.ResultadosGenerales & "$G" & 40 + SalvoA & ":G" & 40 + SalvoA & "] SET F1 = " & PML(SalvoA + 1).Retenida / Val_Indem_Ret
                        OCommandTB.ExecuteNonQuery()
                    End If
                End If

            Next
        End If

        Conexion.Close()
    End Sub

    ''' <summary>
    ''' Loads a whole Access table into a DataTable named after the table. On failure the command,
    ''' connection and adapter are disposed and the original exception is rethrown unchanged. The
    ''' table is taken from the DataSet before the DataSet is disposed.
    ''' </summary>
    Public Function LeerBDAccess(ByVal RutaNombreArchivoAccess As String, ByVal NombreTablaAcceess As String) As DataTable
        Dim ACE As OleDbConnection = New OleDbConnection()
        Dim OCommand As OleDbCommand = New OleDbCommand()
        Dim OleDBDA As OleDbDataAdapter = New OleDbDataAdapter()
        Dim DSSistema As DataSet = New DataSet()
        ACE.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & RutaNombreArchivoAccess
        Try
            ACE.Open()
            OCommand.CommandText = "SELECT * FROM " & NombreTablaAcceess
            OCommand.Connection = ACE
            OleDBDA.SelectCommand = OCommand
            OleDBDA.Fill(DSSistema, NombreTablaAcceess)
        Catch
            OCommand.Dispose()
            ACE.Dispose()
            OleDBDA.Dispose()
            Throw
        End Try
        Dim DataT As DataTable = DSSistema.Tables(NombreTablaAcceess)
        OCommand.Dispose()
        ACE.Dispose()
        OleDBDA.Dispose()
        DSSistema.Dispose()
        ACE.Close()
        Return DataT
    End Function

    ''' <summary>
    ''' Same as LeerBDAccesDRead, but the rows are sorted by CODIGO_POSTAL, so the table must have
    ''' that column or ExecuteReader throws. The rows are copied out by CrearTablaDReader before the
    ''' connection is closed.
    ''' </summary>
    Public Function LeerBDAccesDReadOrderByCP(ByVal RutaNombreArchivoAccess As String, ByVal NombreTablaAcceess As String) As DataTable
        Dim ACE As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;User ID=Admin;Data Source=" & RutaNombreArchivoAccess)
        ACE.Open()
        Dim cmd As New OleDbCommand("SELECT * FROM " & NombreTablaAcceess & " Order by CODIGO_POSTAL", ACE)
        Dim reader As OleDbDataReader = cmd.ExecuteReader()
        Dim DataT As DataTable = CrearTablaDReader(reader, NombreTablaAcceess)
        ACE.Close()
        reader.Close()
        Return DataT
    End Function

    Public Function LeerBDAccesDRead(ByVal RutaNombreArchivoAccess As String, ByVal NombreTablaAcceess As String) As DataTable
        Dim ACE As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;User ID=Admin;Data Source=" & RutaNombreArchivoAccess)
        ACE.Open()
        Dim cmd As New OleDbCommand("SELECT * FROM " & NombreTablaAcceess, ACE)
        Dim reader As OleDbDataReader = cmd.ExecuteReader()
        Dim DataT As DataTable = CrearTablaDReader(reader, NombreTablaAcceess)
        ACE.Close()
        reader.Close()
        Return DataT
    End Function
    ''' <summary>
    ''' Returns an open reader, so the caller owns it. CommandBehavior.CloseConnection makes closing
    ''' the reader also close the connection; until then the database file stays open.
    ''' </summary>
    Public Function LeerBDAccesDReadReturDReader(ByVal RutaNombreArchivoAccess As String, ByVal NombreTablaAcceess As String) As OleDbDataReader
        Dim ACE As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;User ID=Admin;Data Source=" & RutaNombreArchivoAccess)
        ACE.Open()
        Dim cmd As New OleDbCommand("SELECT * FROM " & NombreTablaAcceess, ACE)
        Dim reader As OleDbDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return reader
    End Function
    ''' <summary>
    ''' SQLCommand is appended after the table name with one space. For example, "WHERE ID &gt; 5"
    ''' gives "SELECT * FROM T WHERE ID &gt; 5", and an empty string selects every row.
    ''' </summary>
    Public Function LeerBDAccesDReadSQLCommand(ByVal RutaNombreArchivoAccess As String, ByVal NombreTablaAcceess As String, ByVal SQLCommand As String) As DataTable
        Dim ACE As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;User ID=Admin;Data Source=" & RutaNombreArchivoAccess)
        ACE.Open()
        Dim cmd As New OleDbCommand("SELECT * FROM " & NombreTablaAcceess & " " & SQLCommand, ACE)
        Dim reader As OleDbDataReader = cmd.ExecuteReader()
        Dim DataT As DataTable = CrearTablaDReader(reader, NombreTablaAcceess)
        ACE.Close()
        reader.Close()
        Return DataT
    End Function

    ''' <summary>
    ''' Reading the schema first fixes the tables and column types, and ReadXml then loads the data
    ''' into them. The result is Nothing when any step throws or when NombreTabla is not a table in
    ''' the schema, so callers must check for Nothing.
    ''' </summary>
    Public Function LeerBDXml(ByVal RutaNombreArchivoXml As String, ByVal RutaNombreArchivoXsd As String, ByVal NombreTabla As String) As DataTable
        Try
            Dim Ds As New DataSet
            Ds.ReadXmlSchema(RutaNombreArchivoXsd)
            Ds.ReadXml(RutaNombreArchivoXml)
            Dim DTXmlSintesis As DataTable = Ds.Tables(NombreTabla)
            Return DTXmlSintesis
        Catch ex As Exception
            If VersionSistemaAutomatico Then
            Else
            End If
            Return Nothing
        End Try

    End Function
    Private Function ManejadorXML(ByVal sender As Object, ByVal e As Xml.Schema.ValidationEventArgs) As Boolean
        Select Case e.Severity
            Case System.Xml.Schema.XmlSeverityType.Error
            Case System.Xml.Schema.XmlSeverityType.Warning
        End Select
    End Function
    ''' <summary>
    ''' Copies a reader into a new DataTable. Columns take the reader's field names and types in
    ''' ordinal order, then every remaining row is read and copied by ordinal, with DBNull kept as
    ''' DBNull. The reader is left at its end but not closed, so the caller still has to close it.
    ''' Two fields with the same name make Columns.Add throw.
    ''' </summary>
    Public Function CrearTablaDReader(ByVal ODReader As OleDbDataReader, ByVal NombreTabla As String) As DataTable
        '//Declare DataTable and DataRow Object.
        Dim DTTablaResult As DataTable
        Dim DCColumna As DataColumn
        Dim DrnewRegistro As DataRow
        Dim OleDbReader As OleDbDataReader
        Dim CountCol As Integer
        Dim CountFila As Integer

        DTTablaResult = New DataTable(NombreTabla)
        OleDbReader = ODReader

        '//Add Parent details into ParentTable
        For CountCol = 0 To OleDbReader.FieldCount - 1
            DCColumna = New DataColumn()
            DCColumna.DataType = OleDbReader.GetFieldType(CountCol)
            DCColumna.ColumnName = OleDbReader.GetName(CountCol)
            DCColumna.AutoIncrement = False
            ' The caption is display text only; column lookups use ColumnName.
            DCColumna.Caption = "Parent" & CountCol
            DCColumna.ReadOnly = False
            DCColumna.Unique = False
            '//Add ParentColumn into ParentTable...
            DTTablaResult.Columns.Add(DCColumna)
        Next

        '//Add Parent details into ParentTable.

        While OleDbReader.Read()

            '//Get ParentRow...
            DrnewRegistro = DTTablaResult.NewRow()
            For CountFila = 0 To OleDbReader.FieldCount - 1
                DrnewRegistro(CountFila) = OleDbReader(CountFila)
            Next

            '//Add ParentRow into ParentTable.
            DTTablaResult.Rows.Add(DrnewRegistro)
        End While
        OleDbReader = Nothing
        Return DTTablaResult
    End Function

    ''' <summary>
    ''' Scans the reader's field names in order and returns True at the first match. A reader with
    ''' no fields returns False.
    ''' </summary>
    Public Function VerificaNombreColumnaExista(ByVal ODreader As OleDbDataReader, ByVal NombreColumnaVerificar As String) As Boolean
        Dim CountCol As Integer

        For CountCol = 0 To ODreader.FieldCount - 1
            If ODreader.GetName(CountCol) = NombreColumnaVerificar Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Same check as the reader overload, but over a DataTable's columns.
    ''' </summary>
    Public Function VerificaNombreColumnaExista(ByVal ODataTB As DataTable, ByVal NombreColumnaVerificar As String) As Boolean
        For Each dc As DataColumn In ODataTB.Columns
            If dc.ColumnName = NombreColumnaVerificar Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' TOP 1 limits the result to at most one row, so the returned table mainly carries the column
    ''' names and types. An empty source table still yields the columns with no rows.
    ''' </summary>
    Public Function LeerEstructuraCarteraAccess(ByVal RutaNombreArchivoAccess As String, ByVal NombreTablaAcceess As String) As DataTable
        Dim ACE As OleDbConnection = New OleDbConnection()
        Dim OCommand As OleDbCommand = New OleDbCommand()
        Dim OleDBDA As OleDbDataAdapter = New OleDbDataAdapter()
        Dim DSSistema As DataSet = New DataSet()
        ACE.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & RutaNombreArchivoAccess
        ACE.Open()
        OCommand.CommandText = "SELECT TOP 1 * FROM " & NombreTablaAcceess
        OCommand.Connection = ACE
        OleDBDA.SelectCommand = OCommand
        OleDBDA.Fill(DSSistema, NombreTablaAcceess)
        Dim DataT As DataTable = DSSistema.Tables(NombreTablaAcceess)
        OCommand.Dispose()
        ACE.Dispose()
        OleDBDA.Dispose()
        DSSistema.Dispose()
        ACE.Close()
        Return DataT
    End Function
    ''' <summary>
    ''' Runs any query text against the Access file. The resulting DataTable is named NombreTabla,
    ''' whatever tables the query reads.
    ''' </summary>
    Public Function LeerBDAccessSQl(ByVal RutaNombreArchivoAccess As String, ByVal ComandoSQL As String, ByVal NombreTabla As String) As DataTable
        Dim ACE As OleDbConnection = New OleDbConnection()
        Dim OCommand As OleDbCommand = New OleDbCommand()
        Dim OleDBDA As OleDbDataAdapter = New OleDbDataAdapter()
        Dim DSSistema As DataSet = New DataSet()
        ACE.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & RutaNombreArchivoAccess
        ACE.Open()
        OCommand.CommandText = ComandoSQL
        OCommand.Connection = ACE
        OleDBDA.SelectCommand = OCommand
        OleDBDA.Fill(DSSistema, NombreTabla)
        Dim DataT As DataTable = DSSistema.Tables(NombreTabla)
        OCommand.Dispose()
        ACE.Dispose()
        OleDBDA.Dispose()
        DSSistema.Dispose()
        ACE.Close()
        Return DataT
    End Function
    ''' <summary>
    ''' Expects a query whose first cell is a count. The text variable ComandoSQL is reused to hold
    ''' that cell and is converted to Long on return; for example, a COUNT(*) of 42 returns 42. No
    ''' rows, a DBNull cell or a failing query all end in the Catch, which returns 0.
    ''' </summary>
    Public Function getCountColectiva(ByVal RutaNombreArchivoAccess As String, ByVal ComandoSQL As String) As Long
        Dim ACE As OleDbConnection = New OleDbConnection()
        Dim OCommand As OleDbCommand = New OleDbCommand()
        Dim OleDBDA As OleDbDataAdapter = New OleDbDataAdapter()
        Dim DSSistema As DataSet = New DataSet()

        Try
            ACE.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & RutaNombreArchivoAccess
            ACE.Open()
            OCommand.CommandText = ComandoSQL
            OCommand.Connection = ACE
            OleDBDA.SelectCommand = OCommand
            OleDBDA.Fill(DSSistema, "Cartera")
            Dim dt As DataTable = DSSistema.Tables("Cartera")
            ComandoSQL = dt.Rows(0).Item(0)
        Catch ex As Exception
            ComandoSQL = 0
        End Try

        OCommand.Dispose()
        ACE.Dispose()
        OleDBDA.Dispose()
        DSSistema.Dispose()
        ACE.Close()
        Return ComandoSQL
    End Function
    ''' <summary>
    ''' Lists the user tables of an Access file. The schema collection also contains system tables
    ''' and views, whose TABLE_TYPE differs, so only rows whose type is exactly "TABLE" are kept.
    ''' They are numbered from 1 in schema order; two user tables A and B give (1, A) and (2, B).
    ''' </summary>
    Public Function ObtenerEsquemaTB(ByVal RutaNombreArchivoAccess As String) As DataTable
        Dim ACE As OleDbConnection = New OleDbConnection()
        Dim DTTB As DataTable
        Dim contTB As Integer = 0
        ACE.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & RutaNombreArchivoAccess
        ACE.Open()
        DTTB = ACE.GetSchema(OleDbMetaDataCollectionNames.Tables)
        Dim DtTablas As DataTable = CrearTBNombresTablas()
        Dim row As DataRow
        For Each table As DataRow In DTTB.Rows
            If table("TABLE_TYPE") = "TABLE" Then
                contTB += 1
                row = DtTablas.NewRow
                row("NoRegistro") = contTB
                row("NombreTabla") = table("TABLE_NAME")
                DtTablas.Rows.Add(row)
            End If
        Next
        ACE.Dispose()
        ACE.Close()
        Return DtTablas
    End Function
    ''' <summary>
    ''' Builds the empty two-column table used by ObtenerEsquemaTB: NoRegistro (Int32) and
    ''' NombreTabla (String). Both columns are ReadOnly, so values can be set on a new row before
    ''' Rows.Add, as ObtenerEsquemaTB does, but cannot be changed once the row is added.
    ''' </summary>
    Public Function CrearTBNombresTablas() As DataTable
        Dim DTTablaResult As DataTable
        Dim DCColumna As DataColumn

        DTTablaResult = New DataTable("TBReporteErrores")

        '//Add Parent details into ParentTable
        DCColumna = New DataColumn()
        DCColumna.DataType = System.Type.GetType("System.Int32")
        DCColumna.ColumnName = "NoRegistro"
        DCColumna.AutoIncrement = False
        DCColumna.Caption = "Parent2"
        DCColumna.ReadOnly = True
        DCColumna.Unique = False
        '//Add ParentColumn into ParentTable...
        DTTablaResult.Columns.Add(DCColumna)

        '//Add Parent details into ParentTable
        DCColumna = New DataColumn()
        DCColumna.DataType = System.Type.GetType("System.String")
        DCColumna.ColumnName = "NombreTabla"
        DCColumna.AutoIncrement = False
        DCColumna.Caption = "Parent1"
        DCColumna.ReadOnly = True
        DCColumna.Unique = False
        '//Add ParentColumn into ParentTable...
        DTTablaResult.Columns.Add(DCColumna)

        Return DTTablaResult
    End Function
    ''' <summary>
    ''' Inserts one row into RRC1 with the policy number and two insured values. The insured values
    ''' are bound as strings produced by CStr in the current culture. Fill is only the way the
    ''' INSERT is executed; it returns no rows. On error the connection is closed and the original
    ''' exception is rethrown.
    ''' </summary>
    Public Sub GuardaPolizasIndep(ByVal RutaNombreArchivoAccess As String, ByVal NumPoliza As String, ByVal InmAseg As Double, ByVal ContAseg As Double, ByVal ConseAseg As Double, ByVal ConvAseg As Double)
        Dim ACE As OleDbConnection = New OleDbConnection()
        Try
            Dim OCommand As OleDbCommand = New OleDbCommand()
            Dim OleDBDA As OleDbDataAdapter = New OleDbDataAdapter()
            Dim DSSistema As DataSet = New DataSet()
            Dim DT As DataTable
            Dim Now1 As Date = Now
            Dim Now2 As Date = Now
            ACE.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & RutaNombreArchivoAccess
            ACE.Open()
            OCommand.CommandText = "INSERT INTO RRC1 (NUM_POLIZA, INM_VALOR_ASEGURABLE, CONT_VALOR_ASEGURABLE) VALUES (?, ?, ?);"
            ' The three ? placeholders are bound by position, so the order of these Add calls must
            ' match the column list in the INSERT. A Nothing policy number is sent as an empty
            ' string.
            OCommand.Parameters.AddWithValue("NUM_POLIZA", If(NumPoliza, ""))
            OCommand.Parameters.AddWithValue("INM_VALOR_ASEGURABLE", CStr(InmAseg))
            OCommand.Parameters.AddWithValue("CONT_VALOR_ASEGURABLE", CStr(ContAseg))
            OCommand.Connection = ACE
            OleDBDA.SelectCommand = OCommand
            OleDBDA.Fill(DSSistema, "RRC1")
            DT = DSSistema.Tables("RRC1")
            OCommand.Dispose()
            ACE.Dispose()
            OleDBDA.Dispose()
            DSSistema.Dispose()
            ACE.Close()
        Catch ex As Exception
            ACE.Close()
            Throw
        End Try
    End Sub

End Class
