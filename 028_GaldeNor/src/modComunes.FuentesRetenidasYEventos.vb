' Writes per-peril result tables to text files: retained-source tables in fixed-width or
' comma-separated form, a tab-separated frequency and loss list, and a CSV of events for every
' flagged peril. The three retained-source writers share the module flag
' EscribeFuentesRetenidasPrimeraVez, so the first call creates the file with a header and later
' calls for other perils append rows under it. For perils other than 1 and 2, each writer also
' opens EscenarioTotalN.bin on the next file number and reads one description record per source,
' in source order. Every routine rethrows after closing what it opened.
Imports System.IO
Imports System.Reflection
Imports System.Xml.Serialization

Partial Module modComunes
    ''' <summary>
    ''' Writes one fixed-width row per source of R. The columns are the peril name, peril number,
    ''' source number, five retained-scenario statistics, the frequency and the scenario
    ''' description. Each value goes through MiFormato with the same width as its header column (7,
    ''' 7, 10, then 15 each, then 50), so rows line up under the header. Numbers use the "E" format,
    ''' which is scientific notation.
    ''' </summary>
    Sub EscribeArchivoFuentesRetenidasSinTruncar(ByVal Archivo As String, ByVal R As RES_PEL, ByVal PeligroNum As Integer)
        ' Any exception closes the files opened here and is passed on to the caller.
        Dim FNum As Integer
        Try
            Dim Escenario As String
            Dim NumFuente As Integer
            Dim DescEscenavioTotalReset As DescripcionEscenario = Nothing
            ' Maps the peril number to its localized name. A number outside 1 to 6 still writes
            ' rows, but with an empty name column.
            Select Case PeligroNum
                Case 1
                    Escenario = My.Resources.Multilenguaje.Marea
                Case 2
                    Escenario = My.Resources.Multilenguaje.Viento
                Case 3
                    Escenario = My.Resources.Multilenguaje.Tsunami
                Case 4
                    Escenario = My.Resources.Multilenguaje.Granizo
                Case 5
                    Escenario = My.Resources.Multilenguaje.Inundacion
                Case 6
                    Escenario = My.Resources.Multilenguaje.Huracan
                Case Else
                    Escenario = ""
            End Select

            ' FreeFile returns one free file number. The scenario file below uses FNum + 1.
            FNum = FreeFile()
            ' Only the first call after the flag is set creates or truncates the file and writes
            ' the header. The flag is then cleared, so every later call appends. A caller starting
            ' a new output file must set the flag back to True first.
            If EscribeFuentesRetenidasPrimeraVez Then
                FileOpen(FNum, Archivo, OpenMode.Output)
                Print(FNum, MiFormato(My.Resources.Multilenguaje.Peligro, 7))
                Print(FNum, MiFormato(My.Resources.Multilenguaje.Numero, 7))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.Escenario, 10))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.EP, 15))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.Var, 15))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.Exp, 15))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.PP0, 15))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.PP1, 15))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.Frec, 15))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.Descripcion, 50))
                PrintLine(FNum)
                EscribeFuentesRetenidasPrimeraVez = False
            Else
                FileOpen(FNum, Archivo, OpenMode.Append)
            End If

            '--------No se guarda en memoria virtual por que hay muchas fuentes
            If PeligroNum <> 1 And PeligroNum <> 2 Then
                ' For tsunami (3) this opens systemPath\System\EscenarioTotal3.bin. It is read in
                ' binary mode, record by record, instead of being kept in memory.
                FileOpen(FNum + 1, System.IO.Path.Combine(systemPath, "System", "EscenarioTotal" & PeligroNum & ".bin"), OpenMode.Binary)
            End If

            ' EsceRetenido and Frec are indexed from 1 to R.NESC. When NESC is 0, only the header,
            ' if any, reaches the file.
            For NumFuente = 1 To R.NESC
                If PeligroNum <> 1 And PeligroNum <> 2 Then
                    ' FileGet without a position reads the next record, so the k-th record of the
                    ' binary file is paired with source k. Its order must match the source
                    ' numbering.
                    FileGet(FNum + 1, DescEscenavioTotalReset)
                End If
                Print(FNum, MiFormato(Escenario, 7))
                Print(FNum, MiFormato(PeligroNum, 7))
                Print(FNum, MiFormato(NumFuente, 10))
                Print(FNum, MiFormato(Format(R.EsceRetenido(NumFuente).EP, "E"), 15))
                Print(FNum, MiFormato(Format(R.EsceRetenido(NumFuente).Var, "E"), 15))
                Print(FNum, MiFormato(Format(R.EsceRetenido(NumFuente).Exp, "E"), 15))
                Print(FNum, MiFormato(Format(R.EsceRetenido(NumFuente).PP0, "E"), 15))
                Print(FNum, MiFormato(Format(R.EsceRetenido(NumFuente).PP1, "E"), 15))
                Print(FNum, MiFormato(Format(R.Frec(NumFuente), "E"), 15))
                Print(FNum, MiFormato(Format(DescEscenavioTotalReset.Descripcion, ""), 50))
                PrintLine(FNum)
            Next
            ' The output file is closed first, then the scenario file if one was opened for this
            ' peril.
            FileClose(FNum)
            If PeligroNum <> 1 And PeligroNum <> 2 Then
                FileClose(FNum + 1)
            End If
        Catch ex As Exception
            CierraArchivosFuentes(FNum, PeligroNum)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes the same rows and columns as the fixed-width writer, but as comma-separated text with
    ''' no padding. It shares the first-call flag and the header and append rules. The description
    ''' is the last field and the only quoted one.
    ''' </summary>
    Sub EscribeArchivoFuentesRetenidas(ByVal Archivo As String, ByVal R As RES_PEL, ByVal PeligroNum As Integer)
        Dim FNum As Integer
        Try

            Dim Escenario As String
            Dim NumFuente As Integer
            Dim DescEscenavioTotalReset As DescripcionEscenario = Nothing
            Select Case PeligroNum
                Case 1
                    Escenario = My.Resources.Multilenguaje.Marea
                Case 2
                    Escenario = My.Resources.Multilenguaje.Viento
                Case 3
                    Escenario = My.Resources.Multilenguaje.Tsunami
                Case 4
                    Escenario = My.Resources.Multilenguaje.Granizo
                Case 5
                    Escenario = My.Resources.Multilenguaje.Inundacion
                Case 6
                    Escenario = My.Resources.Multilenguaje.Huracan
                Case Else
                    Escenario = ""
            End Select

            FNum = FreeFile()
            ' This uses the same first-call rule as the fixed-width writer. Mixing the two writers
            ' on one flag would put CSV rows under a fixed-width header or the reverse.
            If EscribeFuentesRetenidasPrimeraVez Then
                FileOpen(FNum, Archivo, OpenMode.Output)
                Print(FNum, My.Resources.Multilenguaje.Peligro + ",")
                Print(FNum, My.Resources.Multilenguaje.Numero + ",")
                Print(FNum, My.Resources.Multilenguaje.Escenario + ",")
                Print(FNum, My.Resources.Multilenguaje.EP + ",")
                Print(FNum, My.Resources.Multilenguaje.Var + ",")
                Print(FNum, My.Resources.Multilenguaje.Exp + ",")
                Print(FNum, My.Resources.Multilenguaje.PP0 + ",")
                Print(FNum, My.Resources.Multilenguaje.PP1 + ",")
                Print(FNum, My.Resources.Multilenguaje.Frec + ",")
                Print(FNum, My.Resources.Multilenguaje.Descripcion)
                PrintLine(FNum)
                EscribeFuentesRetenidasPrimeraVez = False
            Else
                FileOpen(FNum, Archivo, OpenMode.Append)
            End If

            '--------No se guarda en memoria virtual por que hay muchas fuentes
            If PeligroNum <> 1 And PeligroNum <> 2 Then
                FileOpen(FNum + 1, System.IO.Path.Combine(systemPath, "System", "EscenarioTotal" & PeligroNum & ".bin"), OpenMode.Binary)
            End If
            ' There is one CSV line per source, with 1-based indices into EsceRetenido and Frec.
            ' The binary record read in the same pass gives the description.
            For NumFuente = 1 To R.NESC
                If PeligroNum <> 1 And PeligroNum <> 2 Then
                    FileGet(FNum + 1, DescEscenavioTotalReset)
                End If
                Print(FNum, Escenario + ",")
                Print(FNum, PeligroNum & ",")
                Print(FNum, NumFuente & ",")
                Print(FNum, Format(R.EsceRetenido(NumFuente).EP, "E") & ",")
                Print(FNum, Format(R.EsceRetenido(NumFuente).Var, "E") & ",")
                Print(FNum, Format(R.EsceRetenido(NumFuente).Exp, "E") & ",")
                Print(FNum, Format(R.EsceRetenido(NumFuente).PP0, "E") & ",")
                Print(FNum, Format(R.EsceRetenido(NumFuente).PP1, "E") & ",")
                Print(FNum, Format(R.Frec(NumFuente), "E") & ",")
                ' String.Format with """{0}""" puts the description inside a single pair of double
                ' quotes. A comma in the text then stays inside one field, for example "North
                ' coast, zone A".
                Print(FNum, String.Format("""{0}""", DescEscenavioTotalReset.Descripcion))
                PrintLine(FNum)
            Next
            FileClose(FNum)
            If PeligroNum <> 1 And PeligroNum <> 2 Then
                FileClose(FNum + 1)
            End If

        Catch ex As Exception
            CierraArchivosFuentes(FNum, PeligroNum)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Produces the same fixed-width layout as EscribeArchivoFuentesRetenidasSinTruncar, step for
    ''' step. It uses the same widths, the same first-call flag and the same binary-file pairing of
    ''' records to sources.
    ''' </summary>
    Sub EscribeArchivoFuentesRetenidasOrg(ByVal Archivo As String, ByVal R As RES_PEL, ByVal PeligroNum As Integer)
        Dim FNum As Integer
        Try
            Dim Escenario As String
            Dim NumFuente As Integer
            Dim DescEscenavioTotalReset As DescripcionEscenario = Nothing
            Select Case PeligroNum
                Case 1
                    Escenario = My.Resources.Multilenguaje.Marea
                Case 2
                    Escenario = My.Resources.Multilenguaje.Viento
                Case 3
                    Escenario = My.Resources.Multilenguaje.Tsunami
                Case 4
                    Escenario = My.Resources.Multilenguaje.Granizo
                Case 5
                    Escenario = My.Resources.Multilenguaje.Inundacion
                Case 6
                    Escenario = My.Resources.Multilenguaje.Huracan
                Case Else
                    Escenario = ""
            End Select

            FNum = FreeFile()
            If EscribeFuentesRetenidasPrimeraVez Then
                FileOpen(FNum, Archivo, OpenMode.Output)
                Print(FNum, MiFormato(My.Resources.Multilenguaje.Peligro, 7))
                Print(FNum, MiFormato(My.Resources.Multilenguaje.Numero, 7))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.Escenario, 10))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.EP, 15))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.Var, 15))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.Exp, 15))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.PP0, 15))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.PP1, 15))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.Frec, 15))
                Print(FNum, MiFormato(" " + My.Resources.Multilenguaje.Descripcion, 50))
                PrintLine(FNum)
                EscribeFuentesRetenidasPrimeraVez = False
            Else
                FileOpen(FNum, Archivo, OpenMode.Append)
            End If

            '--------No se guarda en memoria virtual por que hay muchas fuentes
            If PeligroNum <> 1 And PeligroNum <> 2 Then
                ' Opened only for perils 3 and above. For 1 and 2 the description variable keeps
                ' its initial value through the loop.
                FileOpen(FNum + 1, System.IO.Path.Combine(systemPath, "System", "EscenarioTotal" & PeligroNum & ".bin"), OpenMode.Binary)
            End If

            For NumFuente = 1 To R.NESC
                If PeligroNum <> 1 And PeligroNum <> 2 Then
                    FileGet(FNum + 1, DescEscenavioTotalReset)
                End If
                Print(FNum, MiFormato(Escenario, 7))
                Print(FNum, MiFormato(PeligroNum, 7))
                Print(FNum, MiFormato(NumFuente, 10))
                Print(FNum, MiFormato(Format(R.EsceRetenido(NumFuente).EP, "E"), 15))
                Print(FNum, MiFormato(Format(R.EsceRetenido(NumFuente).Var, "E"), 15))
                Print(FNum, MiFormato(Format(R.EsceRetenido(NumFuente).Exp, "E"), 15))
                Print(FNum, MiFormato(Format(R.EsceRetenido(NumFuente).PP0, "E"), 15))
                Print(FNum, MiFormato(Format(R.EsceRetenido(NumFuente).PP1, "E"), 15))
                Print(FNum, MiFormato(Format(R.Frec(NumFuente), "E"), 15))
                Print(FNum, MiFormato(Format(DescEscenavioTotalReset.Descripcion, ""), 50))
                PrintLine(FNum)
            Next
            FileClose(FNum)
            If PeligroNum <> 1 And PeligroNum <> 2 Then
                FileClose(FNum + 1)
            End If
        Catch ex As Exception
            CierraArchivosFuentes(FNum, PeligroNum)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Appends a tab-separated block to Archivo on every call; the first-call flag is not used.
    ''' Each row holds a source frequency and the total-scenario expected loss from EsceTotal, not
    ''' the retained values the other writers use.
    ''' </summary>
    Sub EscribeArchivoFuentesRetenidasReaseguro(ByVal Archivo As String, ByVal R As RES_PEL, ByVal PeligroNum As Integer)
        Dim FNum As Integer
        Try

            Dim NumFuente As Integer
            Dim Freq As String
            Dim EP As String
            Dim DescEscenavioTotalReset As DescripcionEscenario = Nothing
            Dim freq_log As String
            Dim fgu As String


            FNum = FreeFile()
            FileOpen(FNum, Archivo, OpenMode.Append)
            freq_log = "frequence"
            fgu = "fgu"
            ' The "frequence" and "fgu" header line is written on every call. Several perils
            ' appended to one file give one header line before each block.
            Print(FNum, freq_log & vbTab)
            Print(FNum, fgu & vbTab)
            PrintLine(FNum)
            '--------No se guarda en memoria virtual por que hay muchas fuentes
            If PeligroNum <> 1 And PeligroNum <> 2 Then
                ' The scenario file is opened and read in step with the sources as in the other
                ' writers. Only the frequency and EP columns are written.
                FileOpen(FNum + 1, System.IO.Path.Combine(systemPath, "System", "EscenarioTotal" & PeligroNum & ".bin"), OpenMode.Binary)
            End If
            For NumFuente = 1 To R.NESC
                If PeligroNum <> 1 And PeligroNum <> 2 Then
                    FileGet(FNum + 1, DescEscenavioTotalReset)
                End If
                ' The frequency keeps ten fixed decimals, so 0.00123 becomes "0.0012300000".
                ' "##0.00" gives two decimals with at least one integer digit, so 1234.5 becomes
                ' "1234.50" and 0.5 becomes "0.50".
                Freq = Format(R.Frec(NumFuente), "0.0000000000")
                EP = Format(R.EsceTotal(NumFuente).EP, "##0.00")
                Print(FNum, Freq & vbTab)
                Print(FNum, EP & vbTab)
                PrintLine(FNum)
            Next
            FileClose(FNum)
            If PeligroNum <> 1 And PeligroNum <> 2 Then
                FileClose(FNum + 1)
            End If
        Catch ex As Exception
            CierraArchivosFuentes(FNum, PeligroNum)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites Archivo as an events CSV. It goes through peril indices 1 to
    ''' UBound(BanderaPeligros) and, for each flagged one, loads that peril's scenario data and
    ''' writes one line per source of Per(Peril). Per must have an entry at every flagged index.
    ''' Index 0 of BanderaPeligros is never checked.
    ''' </summary>
    Public Sub EscribeArchivoEventos(ByVal Archivo As String, ByVal Per() As RES_PEL, ByVal BanderaPeligros() As Boolean)
        Dim FNum As Integer
        Try

            FNum = FreeFile()
            FileOpen(FNum, Archivo, OpenMode.Output)
            Print(FNum, My.Resources.Multilenguaje.Peligro)
            Print(FNum, "," & My.Resources.Multilenguaje.Escenario)
            Print(FNum, "," & My.Resources.Multilenguaje.MagnCatInt)
            Print(FNum, "," & My.Resources.Multilenguaje.DescripcionSinAcento)
            Print(FNum, "," & My.Resources.Multilenguaje.LATITUD)
            Print(FNum, "," & My.Resources.Multilenguaje.LONGITUD)
            Print(FNum, "," & My.Resources.Multilenguaje.EP)
            Print(FNum, "," & My.Resources.Multilenguaje.Var)
            Print(FNum, "," & My.Resources.Multilenguaje.Exp)
            Print(FNum, "," & My.Resources.Multilenguaje.PP0)
            Print(FNum, "," & My.Resources.Multilenguaje.PP1)
            Print(FNum, "," & My.Resources.Multilenguaje.Frec)

            PrintLine(FNum)
            Dim NumFuenteReal As Integer
            Dim Peril As Integer
            Dim Escenario As DatosEscenarios
            Dim EscenarioXML As modTiposComunes.RES_PEL
            ' Peril numbers follow the same 1 to 6 numbering as the retained-source writers. The
            ' scenario loader is chosen by that number.
            For Peril = 1 To UBound(BanderaPeligros)
                If BanderaPeligros(Peril) = True Then
                    EscenarioXML = Per(Peril)
                    Select Case Peril
                        Case 3
                            Escenario = CargaDatosEscenarioTsunami()
                        Case 4
                            Escenario = IniciaGranizo(EscenarioXML)
                        Case 5
                            Escenario = CargaDatosEscenarioInundacionHuracan(EscenarioXML, Peril)
                        Case 6
                            Escenario = CargaDatosEscenarioInundacionHuracan(EscenarioXML, Peril)
                        Case Else
                            ' Tide and wind have no scenario table: their rows keep a zero
                            ' magnitude and place and an empty name, as the sources writers do.
                            Escenario = Nothing
                            ' ReDim with an upper bound of NESC - 1 gives exactly NESC zero-based
                            ' slots, matching the NumFuenteReal - 1 indexing below. When NESC is 0
                            ' the bound is -1, which gives empty arrays, and the loop does not
                            ' run.
                            ReDim Escenario.MagnCatInt(EscenarioXML.NESC - 1)
                            ReDim Escenario.Coordenadas(EscenarioXML.NESC - 1)
                            ReDim Escenario.NombreFuente(EscenarioXML.NESC - 1)
                    End Select
                    ' EsceTotal and Frec are 1-based, while the scenario arrays are 0-based.
                    ' Source 1 therefore reads MagnCatInt(0) and EsceTotal(1).
                    For NumFuenteReal = 1 To EscenarioXML.NESC
                        ' The peril number fills the Peligro column and the source number fills
                        ' the Escenario column.
                        Print(FNum, Peril.ToString.Trim)
                        Print(FNum, "," & NumFuenteReal)
                        Print(FNum, "," & Escenario.MagnCatInt(NumFuenteReal - 1))
                        Print(FNum, "," & Escenario.NombreFuente(NumFuenteReal - 1))
                        ' Coordinate X goes under the LATITUD header and Y under LONGITUD,
                        ' following the header order above.
                        Print(FNum, "," & Escenario.Coordenadas(NumFuenteReal - 1).X)
                        Print(FNum, "," & Escenario.Coordenadas(NumFuenteReal - 1).Y)
                        ' The "C" format uses the current culture's currency symbol and group
                        ' separator, for example "$1,234.50" under en-US. The quotes keep the
                        ' separator from splitting the field.
                        Print(FNum, "," & """" & Format(EscenarioXML.EsceTotal(NumFuenteReal).EP, "C") & """")
                        Print(FNum, "," & Format(EscenarioXML.EsceTotal(NumFuenteReal).Var, "E"))
                        Print(FNum, "," & Format(EscenarioXML.EsceTotal(NumFuenteReal).Exp, "E"))
                        Print(FNum, "," & Format(EscenarioXML.EsceTotal(NumFuenteReal).PP0, "E"))
                        Print(FNum, "," & Format(EscenarioXML.EsceTotal(NumFuenteReal).PP1, "E"))
                        Print(FNum, "," & Format(EscenarioXML.Frec(NumFuenteReal), "E"))
                        PrintLine(FNum)
                    Next
                End If
            Next
            FileClose(FNum)
            Exit Sub

        Catch ex As Exception
            ' Only the events file is open at this point, so closing FNum releases everything
            ' before the exception is rethrown with its original stack trace.
            FileClose(FNum)
            Throw
        End Try
    End Sub

End Module
