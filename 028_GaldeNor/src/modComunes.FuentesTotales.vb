' Writes report files from the module's portfolio arrays and hazard results. One routine walks
' every policy and its run of buildings in G_CARTERA and G_PERDIDA to build a fixed-width table of
' expected losses. Four routines write one line per scenario of a RES_PEL result, each in a
' different layout: pipe-delimited, comma-separated, fixed-width or tab-separated. For hazards
' other than 1 and 2, the scenario writers also read EscenarioTotal<n>.bin in step with the
' scenarios to pick up each description. Module-level flags decide whether a call creates its file
' with a header or appends to it.
Option Strict Off
Option Explicit On
Imports System.IO
Partial Module modComunes


    ''' <summary>
    ''' Builds a per-building table: a header row, then one row per building of every policy, with
    ''' insured and retained value, expected loss in currency and per thousand of insured value, and
    ''' location data when VersionWELTEZO is set.
    ''' </summary>
    Public Sub EscribeArchivoPEEscenarioUbicacion(Archivo As String)
        Dim SW As StreamWriter
        Dim FS As FileStream
        Dim ED As Integer
        Dim I As Integer
        Dim J As Integer
        ' FileMode.Create replaces any existing file, so each call produces a complete new report
        ' rather than adding to an old one.
        FS = New FileStream(Archivo, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        SW = New StreamWriter(FS)
        SW.Write(MiFormato(My.Resources.Multilenguaje.Grupo, 5))
        SW.Write(MiFormato(" " + My.Resources.Multilenguaje.Numero_de_Poliza, 30))
        SW.Write(MiFormato(" " + My.Resources.Multilenguaje.No_Registro, 11))
        SW.Write(MiFormato(" " + My.Resources.Multilenguaje.ValorAsegurable_Pesos, 19))
        SW.Write(MiFormato(" " + My.Resources.Multilenguaje.ValorRetenido_Pesos, 19))
        SW.Write(MiFormato(" " + My.Resources.Multilenguaje.Perd_Espe_Pesos, 15))
        SW.Write(MiFormato(" " + My.Resources.Multilenguaje.PE_millar, 11))
        SW.Write(MiFormato(" " + My.Resources.Multilenguaje.PE_Retenida_Pesos, 16))
        SW.Write(MiFormato(" " + My.Resources.Multilenguaje.PE_Ret_mill, 12))
        SW.Write(MiFormato(" " + My.Resources.Multilenguaje.Municipio, 8))

        ' These extra header columns must match the extra row fields written under the same flag
        ' further down, or the fixed-width columns stop lining up.
        If VersionWELTEZO Then
            SW.Write(MiFormato(" " + My.Resources.Multilenguaje.Pisos, 8))
            SW.Write(MiFormato(" " + My.Resources.Multilenguaje.Uso, 8))
            SW.Write(MiFormato(" " + My.Resources.Multilenguaje.LONGITUD, 15))
            SW.Write(MiFormato(" " + My.Resources.Multilenguaje.LATITUD, 15))
            SW.Write(MiFormato(" " + My.Resources.Multilenguaje.Altitud, 15))
            SW.Write(MiFormato(" " + My.Resources.Multilenguaje.FactExposición, 15))
            SW.Write(MiFormato(" " + My.Resources.Multilenguaje.FactRugosidad, 15))
            SW.Write(MiFormato(My.Resources.Multilenguaje.Estado, 8))
            SW.Write(MiFormato(My.Resources.Multilenguaje.Deducible, 10))


        End If


        SW.WriteLine()

        ' Policies are numbered from 1 to G_NUM_POLIZAS, and each policy owns a contiguous block
        ' of buildings in the shared arrays.
        For I = 1 To G_NUM_POLIZAS
            For J = 1 To G_CABEZA_POLIZA(I).NumEdificios
                ' Maps the policy-local building J to its global index; for a policy with
                ' EdificioInicial = 7 and NumEdificios = 3, J = 1..3 gives ED = 7, 8, 9.
                ED = G_CABEZA_POLIZA(I).EdificioInicial + J - 1
                SW.Write(MiFormato(CStr(I), 5))
                SW.Write(MiFormato(G_CARTERA(ED).NumPoliza, 30))
                SW.Write(MiFormato(G_CARTERA(ED).NumRegistro.ToString("N0"), 11))
                SW.Write(MiFormato(G_CARTERA(ED).Equivalente.Asegurable.ToString("C2"), 19))
                SW.Write(MiFormato(G_CARTERA(ED).Equivalente.IndemRet.ToString("C2"), 19))
                SW.Write(MiFormato(G_PERDIDA(ED).PrimaIndPeltodos.Total.ToString("C2"), 15))
                ' Expected loss per thousand of insured value: a total of 250 on an insured value
                ' of 100000 gives 250 / 100000 * 1000 = 2.500.
                SW.Write(MiFormato((G_PERDIDA(ED).PrimaIndPeltodos.Total / G_CARTERA(ED).Equivalente.Asegurable * 1000.0R).ToString("N3"), 11))
                SW.Write(MiFormato(G_PERDIDA(ED).PrimaIndPeltodos.Retenida.ToString("C2"), 16))
                ' Same per-thousand ratio, but for the retained loss, still divided by the full
                ' insured value rather than the retained value.
                SW.Write(MiFormato((G_PERDIDA(ED).PrimaIndPeltodos.Retenida / G_CARTERA(ED).Equivalente.Asegurable * 1000.0R).ToString("N3"), 12))
                SW.Write(MiFormato(G_CARTERA(ED).Municipio.ToString("N0"), 8))
                If VersionWELTEZO Then
                    SW.Write(MiFormato(G_CARTERA(ED).NoPisos.ToString("N0"), 8))
                    SW.Write(MiFormato(G_CARTERA(ED).UsoInmueble.ToString("N0"), 8))
                    SW.Write(MiFormato(G_CARTERA(ED).Posicion.X.ToString("N5"), 15))
                    SW.Write(MiFormato(G_CARTERA(ED).Posicion.Y.ToString("N5"), 15))
                    SW.Write(MiFormato(G_CARTERA(ED).Posicion.Z.ToString("N2"), 15))
                    SW.Write(MiFormato(G_CARTERA(ED).Posicion.FE.ToString("N2"), 15))
                    SW.Write(MiFormato(G_CARTERA(ED).Posicion.FR.ToString("N"), 15))
                    SW.Write(MiFormato(G_CARTERA(ED).Estado.ToString("N0"), 8))
                    SW.Write(MiFormato(G_CARTERA(ED).Equivalente.Deducible.ToString("N2"), 10))
                End If



                SW.WriteLine()
            Next J
        Next I

        ' Closing the writer flushes buffered text and closes the FileStream under it; rows
        ' written before this line may not reach the file until then.
        SW.Close()


    End Sub

    ''' <summary>
    ''' Closes a sources writer's output file and, for hazards other than 1 and 2, the scenario
    ''' description file opened after it; Canal 0 means nothing was opened yet.
    ''' </summary>
    Private Sub CierraArchivosFuentes(ByVal Canal As Integer, ByVal PeligroNum As Integer)
        If Canal = 0 Then Exit Sub
        FileClose(Canal)
        ' This hazard test matches the one the writers use when opening channel NA + 1, so that
        ' channel is closed only in the cases where it was opened.
        If PeligroNum <> 1 And PeligroNum <> 2 Then FileClose(Canal + 1)
    End Sub

    ''' <summary>
    ''' Appends one pipe-delimited line per scenario of R to Archivo. The header is written only on
    ''' the first call, while EscribeFuentesTotalesPrimeraVezPerDetalladas is True. Errors are not
    ''' passed on to the caller.
    ''' </summary>
    Public Sub EscribeArchivoFuentesTotalesSinTruncar(Archivo As String, ByVal R As RES_PEL, ByVal PeligroNum As Integer)
        Dim NA As Integer
        Try
            Dim I As Integer
            Dim D As DescripcionEscenario
            D = New DescripcionEscenario
            Dim DescPeligro As String
            ' Hazard numbers 1 to 6 select a localized label for the first column; any other
            ' number leaves that column empty.
            Select Case PeligroNum
                Case 1
                    DescPeligro = My.Resources.Multilenguaje.Marea
                Case 2
                    DescPeligro = My.Resources.Multilenguaje.Viento
                Case 3
                    DescPeligro = My.Resources.Multilenguaje.Tsunami
                Case 4
                    DescPeligro = My.Resources.Multilenguaje.Granizo
                Case 5
                    DescPeligro = My.Resources.Multilenguaje.Inundacion
                Case 6
                    DescPeligro = My.Resources.Multilenguaje.Huracan
                Case Else
                    DescPeligro = ""
            End Select

                ' NA keeps its default of 0 until this point, so if an error happens earlier the
                ' handler sees 0 and closes nothing.
                NA = FreeFile()

                ' The flag is cleared only after the header is written, so a failed first open
                ' leaves it set and the next call tries to create the file again.
                If EscribeFuentesTotalesPrimeraVezPerDetalladas Then
                    FileOpen(NA, Archivo, OpenMode.Output)
                    PrintLine(NA, My.Resources.Multilenguaje.Peligro + "|" + My.Resources.Multilenguaje.Numero + "|" + My.Resources.Multilenguaje.Escenario + "|" + My.Resources.Multilenguaje.EP + "|" + My.Resources.Multilenguaje.Var + "|" + My.Resources.Multilenguaje.Exp + "|" + My.Resources.Multilenguaje.PP0 + "|" + My.Resources.Multilenguaje.PP1 + "|" + My.Resources.Multilenguaje.Frec + "|" + My.Resources.Multilenguaje.Descripcion)
                    EscribeFuentesTotalesPrimeraVezPerDetalladas = False
                Else
                    FileOpen(NA, Archivo, OpenMode.Append)
                End If

                If Not (PeligroNum = 1 Or PeligroNum = 2) Then
                    ' The description file uses channel NA + 1. It is opened in binary mode for
                    ' every hazard except 1 and 2.
                    FileOpen(NA + 1, Path.Combine(systemPath, "System", "EscenarioTotal" + CStr(PeligroNum) + ".bin"), OpenMode.Binary)
                End If
                For I = 1 To R.NESC
                    If Not (PeligroNum = 1 Or PeligroNum = 2) Then
                        FileGet(NA + 1, D)
                    End If
                    ' For hazards 1 and 2, D is never read from a file, so every line carries the
                    ' Descripcion of the freshly created instance.
                    PrintLine(NA, DescPeligro + "|" + CStr(PeligroNum) + "|" + CStr(I) + "|" + CStr(R.EsceTotal(I).EP) + "|" + CStr(R.EsceTotal(I).Var) + "|" + CStr(R.EsceTotal(I).Exp) + "|" + CStr(R.EsceTotal(I).PP0) + "|" + CStr(R.EsceTotal(I).PP1) + "|" + CStr(R.Frec(I)) + "|" + D.Descripcion)
                Next I

                FileClose(NA)
                If Not (PeligroNum = 1 Or PeligroNum = 2) Then
                    FileClose(NA + 1)
                End If

        Catch ex As Exception
            ' Closes whatever was opened and then returns normally; unlike the comma-separated and
            ' fixed-width writers, this one does not rethrow.
            CierraArchivosFuentes(NA, PeligroNum)
        End Try

    End Sub


    ''' <summary>
    ''' Comma-separated form of the same per-scenario data, with numbers in E format. It shares
    ''' EscribeFuentesTotalesPrimeraVez with EscribeArchivoFuentesTotalesOrg, so whichever of the
    ''' two runs first creates the file and writes its header.
    ''' </summary>
    Public Sub EscribeArchivoFuentesTotales(Archivo As String, ByVal R As RES_PEL, ByVal PeligroNum As Integer)
        Dim NA As Integer
        Try
            Dim I As Integer
            Dim D As DescripcionEscenario
            D = New DescripcionEscenario
            Dim DescPeligro As String
            Select Case PeligroNum
                Case 1
                    DescPeligro = My.Resources.Multilenguaje.Marea
                Case 2
                    DescPeligro = My.Resources.Multilenguaje.Viento
                Case 3
                    DescPeligro = My.Resources.Multilenguaje.Tsunami
                Case 4
                    DescPeligro = My.Resources.Multilenguaje.Granizo
                Case 5
                    DescPeligro = My.Resources.Multilenguaje.Inundacion
                Case 6
                    DescPeligro = My.Resources.Multilenguaje.Huracan
                Case Else
                    DescPeligro = ""
            End Select

            NA = FreeFile()

            If EscribeFuentesTotalesPrimeraVez Then
                FileOpen(NA, Archivo, OpenMode.Output)
                ' Each header label carries its trailing comma, and the last column has none, so
                ' the header has ten fields, the same as each data line.
                Print(NA, My.Resources.Multilenguaje.Peligro + ",")
                Print(NA, My.Resources.Multilenguaje.Numero + ",")
                Print(NA, My.Resources.Multilenguaje.Escenario + ",")
                Print(NA, My.Resources.Multilenguaje.EP + ",")
                Print(NA, My.Resources.Multilenguaje.Var + ",")
                Print(NA, My.Resources.Multilenguaje.Exp + ",")
                Print(NA, My.Resources.Multilenguaje.PP0 + ",")
                Print(NA, My.Resources.Multilenguaje.PP1 + ",")
                Print(NA, My.Resources.Multilenguaje.Frec + ",")
                Print(NA, My.Resources.Multilenguaje.Descripcion)
                PrintLine(NA)
                EscribeFuentesTotalesPrimeraVez = False
            Else
                FileOpen(NA, Archivo, OpenMode.Append)
            End If

            If Not (PeligroNum = 1 Or PeligroNum = 2) Then
                FileOpen(NA + 1, Path.Combine(systemPath, "System", "EscenarioTotal" + CStr(PeligroNum) + ".bin"), OpenMode.Binary)
            End If
            For I = 1 To R.NESC
                If Not (PeligroNum = 1 Or PeligroNum = 2) Then
                    FileGet(NA + 1, D)
                End If
                Print(NA, DescPeligro + ",")
                Print(NA, CStr(PeligroNum) + ",")
                Print(NA, CStr(I) + ",")
                ' The "E" format writes the value in exponent notation, which keeps very small
                ' frequencies and large losses readable at a fixed precision.
                Print(NA, Format(R.EsceTotal(I).EP, "E") + ",")
                Print(NA, Format(R.EsceTotal(I).Var, "E") + ",")
                Print(NA, Format(R.EsceTotal(I).Exp, "E") + ",")
                Print(NA, Format(R.EsceTotal(I).PP0, "E") + ",")
                Print(NA, Format(R.EsceTotal(I).PP1, "E") + ",")
                Print(NA, Format(R.Frec(I), "E") + ",")
                ' The description is wrapped in double quotes so that commas inside it do not
                ' split the field.
                Print(NA, String.Format("""{0}""", D.Descripcion))
                PrintLine(NA)
            Next I

            FileClose(NA)
            If Not (PeligroNum = 1 Or PeligroNum = 2) Then
                FileClose(NA + 1)
            End If
        Catch ex As Exception
            CierraArchivosFuentes(NA, PeligroNum)
            ' After both channels are closed, the original exception is passed on to the caller.
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Fixed-width form of the same per-scenario data, sharing the header flag with
    ''' EscribeArchivoFuentesTotales.
    ''' </summary>
    Public Sub EscribeArchivoFuentesTotalesOrg(Archivo As String, ByVal R As RES_PEL, ByVal PeligroNum As Integer)
        Dim NA As Integer
        Try
            Dim I As Integer
            Dim D As DescripcionEscenario
            D = New DescripcionEscenario
            Dim DescPeligro As String
            Select Case PeligroNum
                Case 1
                    DescPeligro = My.Resources.Multilenguaje.Marea
                Case 2
                    DescPeligro = My.Resources.Multilenguaje.Viento
                Case 3
                    DescPeligro = My.Resources.Multilenguaje.Tsunami
                Case 4
                    DescPeligro = My.Resources.Multilenguaje.Granizo
                Case 5
                    DescPeligro = My.Resources.Multilenguaje.Inundacion
                Case 6
                    DescPeligro = My.Resources.Multilenguaje.Huracan
                Case Else
                    DescPeligro = ""
            End Select

            NA = FreeFile()

            If EscribeFuentesTotalesPrimeraVez Then
                FileOpen(NA, Archivo, OpenMode.Output)
                ' Header widths are 7, 7, 10, six columns of 15, then 50. The row fields below use
                ' the same widths, so labels and values stay in the same columns.
                Print(NA, MiFormato(My.Resources.Multilenguaje.Peligro, 7))
                Print(NA, MiFormato(My.Resources.Multilenguaje.Numero, 7))
                Print(NA, MiFormato(" " + My.Resources.Multilenguaje.Escenario, 10))
                Print(NA, MiFormato(" " + My.Resources.Multilenguaje.EP, 15))
                Print(NA, MiFormato(" " + My.Resources.Multilenguaje.Var, 15))
                Print(NA, MiFormato(" " + My.Resources.Multilenguaje.Exp, 15))
                Print(NA, MiFormato(" " + My.Resources.Multilenguaje.PP0, 15))
                Print(NA, MiFormato(" " + My.Resources.Multilenguaje.PP1, 15))
                Print(NA, MiFormato(" " + My.Resources.Multilenguaje.Frec, 15))
                Print(NA, MiFormato(" " + My.Resources.Multilenguaje.Descripcion, 50))
                PrintLine(NA)
                EscribeFuentesTotalesPrimeraVez = False
            Else
                FileOpen(NA, Archivo, OpenMode.Append)
            End If

            If Not (PeligroNum = 1 Or PeligroNum = 2) Then
                FileOpen(NA + 1, Path.Combine(systemPath, "System", "EscenarioTotal" + CStr(PeligroNum) + ".bin"), OpenMode.Binary)
            End If
            For I = 1 To R.NESC
                If Not (PeligroNum = 1 Or PeligroNum = 2) Then
                    FileGet(NA + 1, D)
                End If
                ' The row fields have no leading space, unlike most header labels, but each is
                ' given the same MiFormato width as its header label.
                Print(NA, MiFormato(DescPeligro, 7))
                Print(NA, MiFormato(CStr(PeligroNum), 7))
                Print(NA, MiFormato(CStr(I), 10))
                Print(NA, MiFormato(Format(R.EsceTotal(I).EP, "E"), 15))
                Print(NA, MiFormato(Format(R.EsceTotal(I).Var, "E"), 15))
                Print(NA, MiFormato(Format(R.EsceTotal(I).Exp, "E"), 15))
                Print(NA, MiFormato(Format(R.EsceTotal(I).PP0, "E"), 15))
                Print(NA, MiFormato(Format(R.EsceTotal(I).PP1, "E"), 15))
                Print(NA, MiFormato(Format(R.Frec(I), "E"), 15))
                Print(NA, MiFormato(Format(D.Descripcion, ""), 50))
                PrintLine(NA)
            Next I

            FileClose(NA)
            If Not (PeligroNum = 1 Or PeligroNum = 2) Then
                FileClose(NA + 1)
            End If
        Catch ex As Exception
            CierraArchivosFuentes(NA, PeligroNum)
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Appends a two-column, tab-separated list of scenario frequency and EP value for reinsurance
    ''' use. There is no first-call flag here: every call writes its own header line before its
    ''' block of rows.
    ''' </summary>
    Public Sub EscribeArchivoFuentesTotalesReaseguro(Archivo As String, ByVal R As RES_PEL, ByVal PeligroNum As Integer)
        Dim NA As Integer
        Dim I As Integer
        Dim D As DescripcionEscenario
        D = New DescripcionEscenario


        NA = FreeFile()

        Try
            ' Append mode creates the file if it does not exist, and otherwise adds to it, so
            ' repeated calls stack blocks of rows, each with its own header.
            FileOpen(NA, Archivo, OpenMode.Append)

            Dim firstCol = "frequence"
            Dim secondCol = "fgu"


            Print(NA, firstCol + vbTab)
            Print(NA, secondCol + vbTab)

            PrintLine(NA)

            ' The description file is still opened and read in step with the scenarios, although
            ' only R's values are written.
            If Not (PeligroNum = 1 Or PeligroNum = 2) Then
                FileOpen(NA + 1, Path.Combine(systemPath, "System", "EscenarioTotal" + CStr(PeligroNum) + ".bin"), OpenMode.Binary)
            End If

            Dim freq As String
            Dim fgu As String
            For I = 1 To R.NESC
                If Not (PeligroNum = 1 Or PeligroNum = 2) Then
                    FileGet(NA + 1, D)
                End If
                ' Ten fixed decimals keep small frequencies visible: 0.00123 becomes
                ' "0.0012300000". EP uses "##0.00", so 1234.5 becomes "1234.50" and 0.5 becomes
                ' "0.50".
                freq = Format(R.Frec(I), "0.0000000000")
                fgu = Format(R.EsceTotal(I).EP, "##0.00")
                Print(NA, freq + vbTab)
                Print(NA, fgu + vbTab)

                PrintLine(NA)
            Next I

        Finally
            ' The Finally block closes both channels whether or not an error occurred. Because
            ' there is no Catch, any exception still reaches the caller after the files are
            ' closed.
            FileClose(NA)
            If Not (PeligroNum = 1 Or PeligroNum = 2) Then
                FileClose(NA + 1)
            End If
        End Try
    End Sub


End Module
