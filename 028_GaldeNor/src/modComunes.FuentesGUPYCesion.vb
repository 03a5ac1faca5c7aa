' Writes per-scenario results of one hazard to a report file, in comma-separated and fixed-width
' forms, for the GUP portfolio and the ceded portfolio, and loads tsunami source data from a
' binary file. Each writer checks a module-level first-call flag: while it is True the call
' truncates the file, writes a header row and clears the flag, so later calls for other hazards
' append their rows beneath. For hazard numbers other than 1 and 2, a writer also reads one
' description record per scenario from a binary file in the System folder under systemPath, in
' step with its scenario loop. CargaDatosEscenarioTsunami reads its own binary file into arrays
' and builds a label for each source.
Option Explicit On
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports NetTopologySuite.IO.ShapeFile
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports NetTopologySuite

Partial Module modComunes

    ''' <summary>
    ''' Writes one comma-separated row per scenario 1 to R.NESC for hazard PeligroNum. The five
    ''' values come from R.EsceGUP and the frequency from R.Frec. Both are indexed from 1, so each
    ''' must reach index R.NESC. When NESC is zero or negative the loop writes nothing, but a first
    ''' call still writes the header and clears the flag.
    ''' </summary>
    Sub EscribeArchivoFuentesGUP(ByVal Archivo As String, ByVal R As modTiposComunes.RES_PEL, ByVal PeligroNum As Integer)
        ' Any exception is passed on to the caller after the open files are closed.
        Dim Canal As Integer
        ' Records whether the second channel was opened, so Finally closes it only for the hazards
        ' that opened it.
        Dim DescAbierto As Boolean
        Try

            Dim i As Integer
            ' A fresh record is made on each call. For hazards 1 and 2 it is never filled, so
            ' every row prints the default value of Descripcion.
            Dim RegDescripcionEscenario As New DescripcionEscenario
            Dim NombrePeligro As String

            ' Hazard numbers 1 to 6 map to localized names in the Multilenguaje resources. Any
            ' other number leaves the first column empty but is still written as a number in the
            ' second column.
            Select Case PeligroNum
                Case 1
                    NombrePeligro = My.Resources.Multilenguaje.Marea
                Case 2
                    NombrePeligro = My.Resources.Multilenguaje.Viento
                Case 3
                    NombrePeligro = My.Resources.Multilenguaje.Tsunami
                Case 4
                    NombrePeligro = My.Resources.Multilenguaje.Granizo
                Case 5
                    NombrePeligro = My.Resources.Multilenguaje.Inundacion
                Case 6
                    NombrePeligro = My.Resources.Multilenguaje.Huracan
                Case Else
                    NombrePeligro = ""
            End Select

            'Se abren los archivos de salida
            Canal = FreeFile()

            ' The flag is shared with EscribeArchivoFuentesGUPOrg and is only cleared here, never
            ' set. After the first write, every call appends until something else sets the flag to
            ' True again, and OpenMode.Output then discards the earlier content.
            If EscribeFuentesGUPPrimeraVez = True Then
                FileOpen(Canal, Archivo, OpenMode.Output)
                ' Ten header cells are written in the same order as the ten cells of each data row
                ' in the loop below. Reordering one side without the other mislabels the columns.
                Print(Canal, My.Resources.Multilenguaje.Peligro + ",")
                Print(Canal, My.Resources.Multilenguaje.Numero + ",")
                Print(Canal, My.Resources.Multilenguaje.Escenario + ",")
                Print(Canal, My.Resources.Multilenguaje.EP + ",")
                Print(Canal, My.Resources.Multilenguaje.Var + ",")
                Print(Canal, My.Resources.Multilenguaje.Exp + ",")
                Print(Canal, My.Resources.Multilenguaje.PP0 + ",")
                Print(Canal, My.Resources.Multilenguaje.PP1 + ",")
                Print(Canal, My.Resources.Multilenguaje.Frec + ",")
                ' The last header cell has no trailing comma, matching the description cell that
                ' ends each data row.
                Print(Canal, My.Resources.Multilenguaje.Descripcion)
                PrintLine(Canal)
                EscribeFuentesGUPPrimeraVez = False
            Else
                ' Append mode also creates the file if it does not exist, so a call made after the
                ' flag is already False can produce a file with no header.
                FileOpen(Canal, Archivo, OpenMode.Append)
            End If

            ' The description file is named by hazard number; for example, PeligroNum 4 opens
            ' EscenarioTotal4.bin. It uses the channel number one above Canal.
            If PeligroNum <> 1 And PeligroNum <> 2 Then
                FileOpen(Canal + 1, Path.Combine(systemPath, "System", "EscenarioTotal" & PeligroNum & ".bin"), OpenMode.Binary)
                DescAbierto = True
            End If

            For i = 1 To R.NESC
                If PeligroNum <> 1 And PeligroNum <> 2 Then
                    ' Reads the next record in file order. Because the file is reopened at its
                    ' start on every call, the k-th record read belongs to scenario k.
                    FileGet(Canal + 1, RegDescripcionEscenario)
                End If
                Print(Canal, NombrePeligro + ",")
                Print(Canal, PeligroNum & ",")
                Print(Canal, i & ",")
                ' With the "E" format, a value of 1234.5 is written as 1.234500E+003, followed by
                ' the comma separator.
                Print(Canal, Format(R.EsceGUP(i).EP, "E") + ",")
                Print(Canal, Format(R.EsceGUP(i).Var, "E") + ",")
                Print(Canal, Format(R.EsceGUP(i).Exp, "E") + ",")
                Print(Canal, Format(R.EsceGUP(i).PP0, "E") + ",")
                Print(Canal, Format(R.EsceGUP(i).PP1, "E") + ",")
                Print(Canal, Format(R.Frec(i), "E") + ",")
                Print(Canal, Format(RegDescripcionEscenario.Descripcion))
                PrintLine(Canal)
            Next i

        Finally
            ' Canal stays 0 only if FreeFile itself failed, so this guard skips closing a channel
            ' that was never assigned. Closing both channels frees their numbers for the next
            ' call.
            If Canal > 0 Then FileClose(Canal)
            If DescAbierto Then FileClose(Canal + 1)
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same layout and flow as EscribeArchivoFuentesGUP, but the five scenario values
    ''' come from R.EsceCesion. The header is governed by EscribeFuentesCesionPrimeraVez, so the
    ''' ceded file gets its own header independently of the GUP file.
    ''' </summary>
    Sub EscribeArchivoFuentesCesion(ByVal Archivo As String, ByVal R As modTiposComunes.RES_PEL, ByVal PeligroNum As Integer)
        Dim Canal As Integer
        Dim DescAbierto As Boolean
        Try

            Dim i As Integer
            Dim RegDescripcionEscenario As New DescripcionEscenario
            Dim NombrePeligro As String

            Select Case PeligroNum
                Case 1
                    NombrePeligro = My.Resources.Multilenguaje.Marea
                Case 2
                    NombrePeligro = My.Resources.Multilenguaje.Viento
                Case 3
                    NombrePeligro = My.Resources.Multilenguaje.Tsunami
                Case 4
                    NombrePeligro = My.Resources.Multilenguaje.Granizo
                Case 5
                    NombrePeligro = My.Resources.Multilenguaje.Inundacion
                Case 6
                    NombrePeligro = My.Resources.Multilenguaje.Huracan
                Case Else
                    NombrePeligro = ""
            End Select

            'Se abren los archivos de salida
            Canal = FreeFile()

            ' Only the call that finds this flag True truncates Archivo and writes the header;
            ' every later call appends.
            If EscribeFuentesCesionPrimeraVez = True Then
                FileOpen(Canal, Archivo, OpenMode.Output)
                Print(Canal, My.Resources.Multilenguaje.Peligro + ",")
                Print(Canal, My.Resources.Multilenguaje.Numero + ",")
                Print(Canal, My.Resources.Multilenguaje.Escenario + ",")
                Print(Canal, My.Resources.Multilenguaje.EP + ",")
                Print(Canal, My.Resources.Multilenguaje.Var + ",")
                Print(Canal, My.Resources.Multilenguaje.Exp + ",")
                Print(Canal, My.Resources.Multilenguaje.PP0 + ",")
                Print(Canal, My.Resources.Multilenguaje.PP1 + ",")
                Print(Canal, My.Resources.Multilenguaje.Frec + ",")
                Print(Canal, My.Resources.Multilenguaje.Descripcion)
                PrintLine(Canal)
                EscribeFuentesCesionPrimeraVez = False
            Else
                FileOpen(Canal, Archivo, OpenMode.Append)
            End If

            ' The same hazard test and file-naming rule as the GUP writer apply, so both writers
            ' read identical descriptions for a given hazard.
            If PeligroNum <> 1 And PeligroNum <> 2 Then
                FileOpen(Canal + 1, Path.Combine(systemPath, "System", "EscenarioTotal" & PeligroNum & ".bin"), OpenMode.Binary)
                DescAbierto = True
            End If

            ' Cell order and separators here must stay aligned with the header written above.
            For i = 1 To R.NESC
                If PeligroNum <> 1 And PeligroNum <> 2 Then
                    FileGet(Canal + 1, RegDescripcionEscenario)
                End If
                Print(Canal, NombrePeligro + ",")
                Print(Canal, PeligroNum & ",")
                Print(Canal, i & ",")
                ' These five value reads are the only difference from the GUP rows. Frequency and
                ' description come from the same sources.
                Print(Canal, Format(R.EsceCesion(i).EP, "E") + ",")
                Print(Canal, Format(R.EsceCesion(i).Var, "E") + ",")
                Print(Canal, Format(R.EsceCesion(i).Exp, "E") + ",")
                Print(Canal, Format(R.EsceCesion(i).PP0, "E") + ",")
                Print(Canal, Format(R.EsceCesion(i).PP1, "E") + ",")
                Print(Canal, Format(R.Frec(i), "E") + ",")
                Print(Canal, Format(RegDescripcionEscenario.Descripcion))
                PrintLine(Canal)
            Next i

        Finally
            If Canal > 0 Then FileClose(Canal)
            If DescAbierto Then FileClose(Canal + 1)
        End Try
    End Sub

    ''' <summary>
    ''' Fixed-width counterpart of EscribeArchivoFuentesGUP: it writes the same columns and rows,
    ''' but each cell goes through MiFormato with a width instead of being followed by a comma. It
    ''' reads and clears EscribeFuentesGUPPrimeraVez, so whichever of the two GUP writers runs first
    ''' writes its header style, and the other only appends.
    ''' </summary>
    Sub EscribeArchivoFuentesGUPOrg(ByVal Archivo As String, ByVal R As modTiposComunes.RES_PEL, ByVal PeligroNum As Integer)
        Dim Canal As Integer
        Dim DescAbierto As Boolean
        Try

            Dim i As Integer
            Dim RegDescripcionEscenario As New DescripcionEscenario
            Dim NombrePeligro As String

            Select Case PeligroNum
                Case 1
                    NombrePeligro = My.Resources.Multilenguaje.Marea
                Case 2
                    NombrePeligro = My.Resources.Multilenguaje.Viento
                Case 3
                    NombrePeligro = My.Resources.Multilenguaje.Tsunami
                Case 4
                    NombrePeligro = My.Resources.Multilenguaje.Granizo
                Case 5
                    NombrePeligro = My.Resources.Multilenguaje.Inundacion
                Case 6
                    NombrePeligro = My.Resources.Multilenguaje.Huracan
                Case Else
                    NombrePeligro = ""
            End Select

            'Se abren los archivos de salida
            Canal = FreeFile()

            If EscribeFuentesGUPPrimeraVez = True Then
                FileOpen(Canal, Archivo, OpenMode.Output)
                ' Header widths are 7, 7 and 10, then 15 for each of the six numeric columns and
                ' 50 for the description. These match the widths given to the data cells below, so
                ' changing one means changing the other. From Escenario onward, each header label
                ' gets a leading space inside its width.
                Print(Canal, MiFormato(My.Resources.Multilenguaje.Peligro, 7))
                Print(Canal, MiFormato(My.Resources.Multilenguaje.Numero, 7))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.Escenario, 10))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.EP, 15))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.Var, 15))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.Exp, 15))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.PP0, 15))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.PP1, 15))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.Frec, 15))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.Descripcion, 50))
                PrintLine(Canal)
                EscribeFuentesGUPPrimeraVez = False
            Else
                FileOpen(Canal, Archivo, OpenMode.Append)
            End If

            If PeligroNum <> 1 And PeligroNum <> 2 Then
                FileOpen(Canal + 1, Path.Combine(systemPath, "System", "EscenarioTotal" & PeligroNum & ".bin"), OpenMode.Binary)
                DescAbierto = True
            End If

            For i = 1 To R.NESC
                If PeligroNum <> 1 And PeligroNum <> 2 Then
                    FileGet(Canal + 1, RegDescripcionEscenario)
                End If
                Print(Canal, MiFormato(NombrePeligro, 7))
                ' PeligroNum and i are passed to MiFormato as integers, while the numeric values
                ' are first turned into "E" strings.
                Print(Canal, MiFormato(PeligroNum, 7))
                Print(Canal, MiFormato(i, 10))
                Print(Canal, MiFormato(Format(R.EsceGUP(i).EP, "E"), 15))
                Print(Canal, MiFormato(Format(R.EsceGUP(i).Var, "E"), 15))
                Print(Canal, MiFormato(Format(R.EsceGUP(i).Exp, "E"), 15))
                Print(Canal, MiFormato(Format(R.EsceGUP(i).PP0, "E"), 15))
                Print(Canal, MiFormato(Format(R.EsceGUP(i).PP1, "E"), 15))
                Print(Canal, MiFormato(Format(R.Frec(i), "E"), 15))
                ' The description cell gets the widest field, 50, as in the header.
                Print(Canal, MiFormato(Format(RegDescripcionEscenario.Descripcion), 50))
                PrintLine(Canal)
            Next i

        Finally
            If Canal > 0 Then FileClose(Canal)
            If DescAbierto Then FileClose(Canal + 1)
        End Try
    End Sub
    ''' <summary>
    ''' Fixed-width ceded-portfolio version. It reads and clears EscribeFuentesCesionPrimeraVez, so it
    ''' shares the ceded first-call flag with EscribeArchivoFuentesCesion.
    ''' </summary>
    Sub EscribeArchivoFuentesCesionOrg(ByVal Archivo As String, ByVal R As modTiposComunes.RES_PEL, ByVal PeligroNum As Integer)
        Dim Canal As Integer
        Dim DescAbierto As Boolean
        Try

            Dim i As Integer
            Dim RegDescripcionEscenario As New DescripcionEscenario
            Dim NombrePeligro As String

            Select Case PeligroNum
                Case 1
                    NombrePeligro = My.Resources.Multilenguaje.Marea
                Case 2
                    NombrePeligro = My.Resources.Multilenguaje.Viento
                Case 3
                    NombrePeligro = My.Resources.Multilenguaje.Tsunami
                Case 4
                    NombrePeligro = My.Resources.Multilenguaje.Granizo
                Case 5
                    NombrePeligro = My.Resources.Multilenguaje.Inundacion
                Case 6
                    NombrePeligro = My.Resources.Multilenguaje.Huracan
                Case Else
                    NombrePeligro = ""
            End Select

            'Se abren los archivos de salida
            Canal = FreeFile()

            ' The header and cell widths match those of EscribeArchivoFuentesGUPOrg, so ceded and
            ' GUP fixed-width reports share one column layout.
            If EscribeFuentesCesionPrimeraVez = True Then
                FileOpen(Canal, Archivo, OpenMode.Output)
                Print(Canal, MiFormato(My.Resources.Multilenguaje.Peligro, 7))
                Print(Canal, MiFormato(My.Resources.Multilenguaje.Numero, 7))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.Escenario, 10))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.EP, 15))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.Var, 15))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.Exp, 15))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.PP0, 15))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.PP1, 15))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.Frec, 15))
                Print(Canal, MiFormato(" " & My.Resources.Multilenguaje.Descripcion, 50))
                PrintLine(Canal)
                EscribeFuentesCesionPrimeraVez = False
            Else
                FileOpen(Canal, Archivo, OpenMode.Append)
            End If

            ' The description file opened here is the same one that EscribeArchivoFuentesCesion
            ' reads for the same hazard number.
            If PeligroNum <> 1 And PeligroNum <> 2 Then
                FileOpen(Canal + 1, Path.Combine(systemPath, "System", "EscenarioTotal" & PeligroNum & ".bin"), OpenMode.Binary)
                DescAbierto = True
            End If

            For i = 1 To R.NESC
                If PeligroNum <> 1 And PeligroNum <> 2 Then
                    FileGet(Canal + 1, RegDescripcionEscenario)
                End If
                Print(Canal, MiFormato(NombrePeligro, 7))
                Print(Canal, MiFormato(PeligroNum, 7))
                Print(Canal, MiFormato(i, 10))
                ' The cells are the same as in the GUP fixed-width rows, except that the five
                ' values are read from R.EsceCesion.
                Print(Canal, MiFormato(Format(R.EsceCesion(i).EP, "E"), 15))
                Print(Canal, MiFormato(Format(R.EsceCesion(i).Var, "E"), 15))
                Print(Canal, MiFormato(Format(R.EsceCesion(i).Exp, "E"), 15))
                Print(Canal, MiFormato(Format(R.EsceCesion(i).PP0, "E"), 15))
                Print(Canal, MiFormato(Format(R.EsceCesion(i).PP1, "E"), 15))
                Print(Canal, MiFormato(Format(R.Frec(i), "E"), 15))
                Print(Canal, MiFormato(Format(RegDescripcionEscenario.Descripcion), 50))
                PrintLine(Canal)
            Next i

        Finally
            If Canal > 0 Then FileClose(Canal)
            If DescAbierto Then FileClose(Canal + 1)
        End Try
    End Sub

    ''' <summary>
    ''' Reads WELTEZO-TS.bin sequentially. It starts with an Integer count NS and a second header
    ''' Integer, followed by NS records, each holding an Integer magnitude, a Single factor, and the
    ''' X and Y coordinates, in that order. The returned arrays are indexed 0 to NS-1; when NS is 0
    ''' they are empty and no record is read.
    ''' </summary>
    Function CargaDatosEscenarioTsunami() As DatosEscenarios
        Dim Canal As Integer
        Dim i As Integer

        Canal = FreeFile()
        FileOpen(Canal, Path.Combine(systemPath, "System", "WELTEZO-TS.bin"), OpenMode.Binary)

        Dim MagnCatInt As Integer
        Dim FactorNormalizacion As Single
        Dim NS As Integer
        FileGet(Canal, NS)
        ' The second header Integer goes into a local and is not copied to the result. Reading it
        ' is still required so that the first record starts after both header values.
        FileGet(Canal, MagnCatInt)
        Dim DatosEscenarios As DatosEscenarios
        ReDim DatosEscenarios.MagnCatInt(0 To NS - 1)
        ReDim DatosEscenarios.Coordenadas(0 To NS - 1)
        ReDim DatosEscenarios.NombreFuente(0 To NS - 1)
        For i = 0 To NS - 1
            FileGet(Canal, DatosEscenarios.MagnCatInt(i))
            ' The factor is read only to move past it. Without this read, every later field would
            ' shift by four bytes.
            FileGet(Canal, FactorNormalizacion)
            FileGet(Canal, DatosEscenarios.Coordenadas(i).X)
            FileGet(Canal, DatosEscenarios.Coordenadas(i).Y)
            ' Builds a label from the magnitude and coordinates; for example, magnitude 8 with X
            ' 1.5 and Y -3 gives "M=8 (1.5  -3)", with two spaces between the coordinates.
            DatosEscenarios.NombreFuente(i) = "M=" & DatosEscenarios.MagnCatInt(i) & " (" & DatosEscenarios.Coordenadas(i).X & "  " & DatosEscenarios.Coordenadas(i).Y & ")"
        Next i
        ' Closing the channel before returning frees its number for the next FreeFile call.
        FileClose(Canal)
        Return DatosEscenarios
    End Function

End Module
