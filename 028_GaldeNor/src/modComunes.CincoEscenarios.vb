' Builds the five-scenario loss report. Two readers load per-scenario expected-loss rows, one for
' total loss and one for retained loss, from comma-separated files whose quoted fields are split
' by splitLine. Two ranking functions then pick the five rows with the highest EP from each, and
' two writers print those ten rows as comma-separated or fixed-width text. The Org readers parse
' the same records from fixed column offsets instead of commas. A separate loader reads scenario
' magnitudes and descriptions for one hazard from a binary record file.
Imports System.Data.OleDb
Imports System.Text
Imports GaldeNor.modTiposComunes
Imports NetTopologySuite.Geometries

Partial Module modComunes

    ''' <summary>
    ''' Reads R.NESC records from the hazard's binary file and copies each record's integer
    ''' magnitude or category and its description into parallel arrays indexed by scenario. Any
    ''' exception closes the file and returns Nothing, so callers must check the result before using
    ''' its arrays.
    ''' </summary>
    Public Function CargaDatosEscenarioInundacionHuracan(R As RES_PEL, NumPeligro As Byte) As DatosEscenarios
        Dim i As Integer, ArcSalida As Integer
        Dim EscenDesc As DescripcionEscenario
        Try
            EscenDesc = New DescripcionEscenario

            ' FreeFile gives a file number not in use by other open VB file channels.
            ArcSalida = FreeFile()

            ' The file name carries the hazard number as decimal text; for example, NumPeligro 3
            ' opens System\EscenarioTotal3.bin under systemPath.
            FileOpen(ArcSalida, IO.Path.Combine(systemPath, "System", "EscenarioTotal" & NumPeligro & ".bin"),
                     OpenMode.Binary, , OpenShare.Default)
            ' ReDim to NESC - 1 gives exactly NESC slots; with NESC of zero the arrays are empty
            ' and the loop below does not run.
            ReDim CargaDatosEscenarioInundacionHuracan.MagnCatInt(R.NESC - 1)
            ReDim CargaDatosEscenarioInundacionHuracan.Coordenadas(R.NESC - 1)
            ReDim CargaDatosEscenarioInundacionHuracan.NombreFuente(R.NESC - 1)
            For i = 0 To R.NESC - 1
                ' FileGet without a record number reads from the current position, so records are
                ' taken back to back from the start of the file in scenario order.
                FileGet(ArcSalida, EscenDesc)
                CargaDatosEscenarioInundacionHuracan.MagnCatInt(i) = EscenDesc.MagnitudCategoriaInt
                CargaDatosEscenarioInundacionHuracan.NombreFuente(i) = EscenDesc.Descripcion
            Next i
            FileClose(ArcSalida)
        Catch ex As Exception
            ' Closing here releases the file number when reading stops partway through.
            FileClose(ArcSalida)
            CargaDatosEscenarioInundacionHuracan = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the comma-separated report: a header row, then the five total rows tagged with the
    ''' localized Total label, then the five retained rows tagged Retenida, and a closing blank
    ''' line. Print adds no line end, so each row is built from several Print calls and ended by
    ''' PrintLine.
    ''' </summary>
    Public Sub EscribeArchivoCincoEscenarios(Archivo As String)
        Dim i As Integer, ArcSalida As Integer

        ' Both rankings are computed before the file is opened. Each returns five entries, or none
        ' when its source file could not be read.
        Dim FE() As PerdidaEsperadaXEscenario = OrdenaCincoMayoresTotal() 'Escribe Total
        Dim FE2() As PerdidaEsperadaXEscenario = OrdenaCincoMayoresRetenido()

        ArcSalida = FreeFile()

        ' Output mode replaces any existing file at Archivo.
        FileOpen(ArcSalida, Archivo, OpenMode.Output, OpenAccess.Default, OpenShare.Shared)

        'Escribe el total
        Print(ArcSalida, My.Resources.Multilenguaje.Peligro & ",")
        Print(ArcSalida, My.Resources.Multilenguaje.Escenario & ",")
        Print(ArcSalida, My.Resources.Multilenguaje.EP & ",")
        Print(ArcSalida, My.Resources.Multilenguaje.Descripcion & ",")
        Print(ArcSalida, My.Resources.Multilenguaje.TotalContraRetenida)
        PrintLine(ArcSalida)

        For i = 0 To UBound(FE)
            Print(ArcSalida, CStr(FE(i).PelEsceDesc.NumPeligro) & ",")
            Print(ArcSalida, CStr(FE(i).PelEsceDesc.NumEscenario) & ",")
            Print(ArcSalida, Format(FE(i).EP, "E") & ",")
            ' The description is wrapped in double quotes, so any commas inside it stay in one
            ' field when the line is split by splitLine.
            Print(ArcSalida, String.Format("""{0}""", FE(i).PelEsceDesc.Descripcion) & ",")
            Print(ArcSalida, My.Resources.Multilenguaje.Total)
            PrintLine(ArcSalida)
        Next i

        ' Retained rows follow the total rows in the same file; only the last column tells them
        ' apart.
        For i = 0 To UBound(FE2)
            Print(ArcSalida, CStr(FE2(i).PelEsceDesc.NumPeligro) & ",")
            Print(ArcSalida, CStr(FE2(i).PelEsceDesc.NumEscenario) & ",")
            Print(ArcSalida, Format(FE2(i).EP, "E") & ",")
            Print(ArcSalida, String.Format("""{0}""", FE2(i).PelEsceDesc.Descripcion) & ",")
            Print(ArcSalida, My.Resources.Multilenguaje.Retenida)
            PrintLine(ArcSalida)
        Next i
        PrintLine(ArcSalida)

        FileClose(ArcSalida)
    End Sub

    ''' <summary>
    ''' Same report as EscribeArchivoCincoEscenarios, written as fixed-width text, with column
    ''' widths 7, 10, 15, 50 and 10 passed to MiFormato. Every heading after the first gets a
    ''' leading space.
    ''' </summary>
    Public Sub EscribeArchivoCincoEscenariosOrg(Archivo As String)
        Dim i As Integer, ArcSalida As Integer

        Dim FE() As PerdidaEsperadaXEscenario = OrdenaCincoMayoresTotal() 'Escribe Total
        Dim FE2() As PerdidaEsperadaXEscenario = OrdenaCincoMayoresRetenido()

        ArcSalida = FreeFile()

        FileOpen(ArcSalida, Archivo, OpenMode.Output, OpenAccess.Default, OpenShare.Shared)

        'Escribe el total
        Print(ArcSalida, MiFormato(My.Resources.Multilenguaje.Peligro, 7))
        Print(ArcSalida, MiFormato(" " & My.Resources.Multilenguaje.Escenario, 10))
        Print(ArcSalida, MiFormato(" " & My.Resources.Multilenguaje.EP, 15))
        Print(ArcSalida, MiFormato(" " & My.Resources.Multilenguaje.Descripcion, 50))
        Print(ArcSalida, MiFormato(" " & My.Resources.Multilenguaje.TotalContraRetenida, 10))
        PrintLine(ArcSalida)

        For i = 0 To UBound(FE)
            Print(ArcSalida, MiFormato(CStr(FE(i).PelEsceDesc.NumPeligro), 7))
            Print(ArcSalida, MiFormato(CStr(FE(i).PelEsceDesc.NumEscenario), 10))
            ' E6 gives six digits after the decimal point in scientific notation; for example,
            ' 1234.5 becomes 1.234500E+003.
            Print(ArcSalida, MiFormato(FE(i).EP.ToString("E6"), 15))
            Print(ArcSalida, MiFormato(Format(FE(i).PelEsceDesc.Descripcion), 50))
            Print(ArcSalida, MiFormato(Format(My.Resources.Multilenguaje.Total), 10))
            PrintLine(ArcSalida)
        Next i

        For i = 0 To UBound(FE2)
            Print(ArcSalida, MiFormato(CStr(FE2(i).PelEsceDesc.NumPeligro), 7))
            Print(ArcSalida, MiFormato(CStr(FE2(i).PelEsceDesc.NumEscenario), 10))
            Print(ArcSalida, MiFormato(Format(FE2(i).EP, "E"), 15))
            Print(ArcSalida, MiFormato(Format(FE2(i).PelEsceDesc.Descripcion), 50))
            Print(ArcSalida, MiFormato(Format(My.Resources.Multilenguaje.Retenida), 10))
            PrintLine(ArcSalida)
        Next i
        PrintLine(ArcSalida)

        FileClose(ArcSalida)
    End Sub

    ''' <summary>
    ''' Selects the five rows with the largest EP from LeerArchivoFuentesTotal, in descending order,
    ''' by five passes of a selection scan. The strict comparison keeps the earlier row on ties. The
    ''' result always has five entries: with EPs 3, 9 and 5 the passes pick rows 1, 2 and 0. The
    ''' last two passes find no unpicked row above -1, so they store EP -1 with the other fields of
    ''' the previous pick.
    ''' </summary>
    Public Function OrdenaCincoMayoresTotal() As PerdidaEsperadaXEscenario()
        Dim i As Integer, Padre As Byte, Hijo As Byte
        ' EP starts at -1 so that any row with a larger EP, including zero, can win the first
        ' comparison in a pass; it is reset to -1 after each pass.
        Dim EP As Double = -1, Var As Double, Exp As Double, PP0 As Double, PP1 As Double
        Dim Frec As Double, FuenteDesc As String = Nothing
        Dim PEE() As PerdidaEsperadaXEscenario = LeerArchivoFuentesTotal(), PE2() As PerdidaEsperadaXEscenario
        Dim Mayor As Integer = 0, EscenNuevo As Boolean = True
        Dim Numpeligro As Byte, EscKey As Short
        ' Holds the row indexes picked by earlier passes; -1 marks an empty slot and matches no
        ' row index.
        Dim EscenarioMayor(4) As Short

        ' An unreadable sources file or one without rows gives nothing to rank: the report keeps its headers.
        If PEE Is Nothing Then Return New PerdidaEsperadaXEscenario() {}
        ReDim PE2(0)

        For Hijo = 0 To 4
            EscenarioMayor(Hijo) = -1 'Inicializa Escenario mayor
        Next Hijo

        For Padre = 0 To 4
            For i = 0 To UBound(PEE)
                EscenNuevo = True
                For Hijo = 0 To 4
                    If i = EscenarioMayor(Hijo) Then EscenNuevo = False
                Next Hijo 'Validación de escenario anterior incluido

                'validación del escenario mayor
                If EP < PEE(i).EP And EscenNuevo Then
                    Numpeligro = PEE(i).PelEsceDesc.NumPeligro
                    EscKey = PEE(i).PelEsceDesc.NumEscenario
                    EP = PEE(i).EP
                    Var = PEE(i).Var
                    Exp = PEE(i).Exp
                    PP0 = PEE(i).PP0
                    PP1 = PEE(i).PP1
                    Frec = PEE(i).Frec
                    FuenteDesc = PEE(i).PelEsceDesc.Descripcion
                    Mayor = i
                End If
            Next i
            ' Recording the winner here is what excludes it from later passes; without this step
            ' the same row would win all five passes.
            EscenarioMayor(Padre) = Mayor
            ' ReDim Preserve grows the result by one slot per pass and keeps earlier picks.
            ReDim Preserve PE2(Padre)
            PE2(Padre).PelEsceDesc.NumPeligro = Numpeligro
            PE2(Padre).PelEsceDesc.NumEscenario = EscKey
            PE2(Padre).EP = EP
            PE2(Padre).Var = Var
            PE2(Padre).Exp = Exp
            PE2(Padre).PP0 = PP0
            PE2(Padre).PP1 = PP1
            PE2(Padre).Frec = Frec
            PE2(Padre).PelEsceDesc.Descripcion = FuenteDesc
            EP = -1
        Next Padre
        OrdenaCincoMayoresTotal = PE2

    End Function


    ''' <summary>
    ''' Same five-pass selection as OrdenaCincoMayoresTotal, applied to the rows from
    ''' LeerArchivoFuentesRetenido.
    ''' </summary>
    Public Function OrdenaCincoMayoresRetenido() As PerdidaEsperadaXEscenario()
        Dim i As Integer, Padre As Byte, Hijo As Byte
        Dim EP As Double = -1, Var As Double, Exp As Double, PP0 As Double, PP1 As Double
        Dim Frec As Double, FuenteDesc As String = Nothing
        Dim PEE() As PerdidaEsperadaXEscenario = LeerArchivoFuentesRetenido(), PE2() As PerdidaEsperadaXEscenario
        Dim Mayor As Integer = 0, EscenNuevo As Boolean = True
        Dim Numpeligro As Byte, EscKey As Short
        Dim EscenarioMayor(4) As Short

        ' Nothing from the reader becomes an empty array, so the writers' UBound loops run zero
        ' times.
        If PEE Is Nothing Then Return New PerdidaEsperadaXEscenario() {}
        ReDim PE2(0)

        For Hijo = 0 To 4
            EscenarioMayor(Hijo) = -1 'Inicializa Escenario mayor
        Next Hijo

        For Padre = 0 To 4
            For i = 0 To UBound(PEE)
                EscenNuevo = True
                For Hijo = 0 To 4
                    If i = EscenarioMayor(Hijo) Then EscenNuevo = False
                Next Hijo 'Validación de escenario anterior incluido

                'validación del escenario mayor
                If EP < PEE(i).EP And EscenNuevo Then
                    Numpeligro = PEE(i).PelEsceDesc.NumPeligro
                    EscKey = PEE(i).PelEsceDesc.NumEscenario
                    EP = PEE(i).EP
                    Var = PEE(i).Var
                    Exp = PEE(i).Exp
                    PP0 = PEE(i).PP0
                    PP1 = PEE(i).PP1
                    Frec = PEE(i).Frec
                    FuenteDesc = PEE(i).PelEsceDesc.Descripcion
                    Mayor = i
                End If
            Next i
            EscenarioMayor(Padre) = Mayor
            ReDim Preserve PE2(Padre)
            PE2(Padre).PelEsceDesc.NumPeligro = Numpeligro
            PE2(Padre).PelEsceDesc.NumEscenario = EscKey
            PE2(Padre).EP = EP
            PE2(Padre).Var = Var
            PE2(Padre).Exp = Exp
            PE2(Padre).PP0 = PP0
            PE2(Padre).PP1 = PP1
            PE2(Padre).Frec = Frec
            PE2(Padre).PelEsceDesc.Descripcion = FuenteDesc
            EP = -1
        Next Padre
        OrdenaCincoMayoresRetenido = PE2
    End Function

    ''' <summary>
    ''' Reads the total-loss sources file. The first line is skipped as a header; each later line is
    ''' split with splitLine, fields 1 to 9 go into one record, and field 0 is not used. CByte and
    ''' CDbl convert text using the current culture, so the file's decimal separators must match it.
    ''' </summary>
    Public Function LeerArchivoFuentesTotal() As PerdidaEsperadaXEscenario()
        Dim SR As IO.StreamReader
        Dim S As String, RenglonesSeparados() As String
        Dim PE() As PerdidaEsperadaXEscenario
        Dim Renglon As Integer = 0

        Try
            ' FileShare.Read lets other readers keep the file open while it is read here.
            SR = New IO.StreamReader(New IO.FileStream(obtenerRutaArchivo(3, False), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read))
            S = SR.ReadLine
            S = SR.ReadLine

            ' In VB, a string compared with = Nothing is also true when the string is empty. So an
            ' empty second line returns Nothing, the same as a file with only a header.
            If S = Nothing Then
                SR.Close()
                Return Nothing
            End If

            Do
                ' A row that fails to parse is written to the console and skipped. Renglon does
                ' not advance, so the next line reuses the slot that ReDim already added.
                Try
                    ReDim Preserve PE(Renglon)
                    RenglonesSeparados = splitLine(S)

                    ' CByte throws for values outside 0 to 255, which sends the row to the catch
                    ' below.
                    PE(Renglon).PelEsceDesc.NumPeligro = CByte(RenglonesSeparados(1).Trim)
                    PE(Renglon).PelEsceDesc.NumEscenario = CSng(RenglonesSeparados(2).Trim)
                    PE(Renglon).EP = CDbl(RenglonesSeparados(3).Trim)
                    PE(Renglon).Var = CDbl(RenglonesSeparados(4).Trim)
                    PE(Renglon).Exp = CDbl(RenglonesSeparados(5).Trim)
                    PE(Renglon).PP0 = CDbl(RenglonesSeparados(6).Trim)
                    PE(Renglon).PP1 = CDbl(RenglonesSeparados(7).Trim)
                    PE(Renglon).Frec = CDbl(RenglonesSeparados(8).Trim)
                    PE(Renglon).PelEsceDesc.Descripcion = RenglonesSeparados(9).Trim
                    Renglon += 1
                    S = SR.ReadLine
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                    S = SR.ReadLine
                End Try
            Loop While S IsNot Nothing
            ' Trims the unused slot left when the last line failed. If every row failed, Renglon
            ' is 0 and the result is an empty array rather than Nothing.
            If Renglon <= UBound(PE) Then ReDim Preserve PE(Renglon - 1)
            SR.Close()
            LeerArchivoFuentesTotal = PE
        Catch ex As Exception
            LeerArchivoFuentesTotal = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fixed-width variant. After the header line, the first 7 characters of each line are skipped.
    ''' Then come 7 characters for the hazard number, 10 for the scenario, six 15-character numbers
    ''' at offsets 24 to 113, and 50 characters of description from offset 114. A line shorter than
    ''' 164 characters makes Substring throw, and any failure returns Nothing for the whole file.
    ''' </summary>
    Public Function LeerArchivoFuentesTotalOrg() As PerdidaEsperadaXEscenario()
        Dim SR As IO.StreamReader, S As String
        Dim PE() As PerdidaEsperadaXEscenario
        Dim Renglon As Integer = 0

        Try
            SR = IO.File.OpenText(obtenerRutaArchivo(3, False))
            S = SR.ReadLine
            S = SR.ReadLine

            If S = Nothing Then
                SR.Close()
                Return Nothing
            End If

            Do
                ReDim Preserve PE(Renglon)

                PE(Renglon).PelEsceDesc.NumPeligro = CByte(S.Substring(7, 7))
                PE(Renglon).PelEsceDesc.NumEscenario = CSng(S.Substring(14, 10))
                PE(Renglon).EP = CDbl(S.Substring(24, 15))
                PE(Renglon).Var = CDbl(S.Substring(39, 15))
                PE(Renglon).Exp = CDbl(S.Substring(54, 15))
                PE(Renglon).PP0 = CDbl(S.Substring(69, 15))
                PE(Renglon).PP1 = CDbl(S.Substring(84, 15))
                PE(Renglon).Frec = CDbl(S.Substring(99, 15))
                PE(Renglon).PelEsceDesc.Descripcion = S.Substring(114, 50)

                Renglon += 1
                S = SR.ReadLine
            Loop While S IsNot Nothing
            SR.Close()
            LeerArchivoFuentesTotalOrg = PE
        Catch ex As Exception
            If SR IsNot Nothing Then SR.Close()
            LeerArchivoFuentesTotalOrg = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits a comma-separated line while honoring double quotes. A quote toggles the in-quotes
    ''' state and is dropped, and a comma inside quotes is kept as text. For example, 1,"a,b",3
    ''' gives 1, a,b and 3, and a doubled quote inside a quoted field disappears. Fields are not
    ''' trimmed here.
    ''' </summary>
    Public Function splitLine(line As String) As String()
        Dim result As New List(Of String)
        Dim currentToken As New Text.StringBuilder("")
        Dim inquotes As Boolean = False
        For i = 0 To line.Length - 1
            If line(i) = """" Then
                inquotes = Not inquotes
            ElseIf line(i) = "," Then
                If Not inquotes Then
                    result.Add(currentToken.ToString)
                    currentToken.Clear()
                Else
                    currentToken.Append(line(i))
                End If
            Else
                currentToken.Append(line(i))
            End If
        Next
        ' Adds the last field, which has no comma after it; a trailing comma therefore yields an
        ' empty last field, and an empty line yields one empty field.
        result.Add(currentToken.ToString)
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Same comma-separated layout as LeerArchivoFuentesTotal, read from obtenerRutaArchivo(4,
    ''' False), but with no per-row catch: one unparsable row makes the whole read return Nothing.
    ''' </summary>
    Public Function LeerArchivoFuentesRetenido() As PerdidaEsperadaXEscenario()
        Dim SR As IO.StreamReader
        Dim S As String, RenglonesSeparados() As String
        Dim PE() As PerdidaEsperadaXEscenario
        Dim Renglon As Integer = 0

        Try
            SR = IO.File.OpenText(obtenerRutaArchivo(4, False))
            S = SR.ReadLine
            S = SR.ReadLine

            If S = Nothing Then
                SR.Close()
                Return Nothing
            End If

            Do
                ReDim Preserve PE(Renglon)
                RenglonesSeparados = splitLine(S)

                PE(Renglon).PelEsceDesc.NumPeligro = CByte(RenglonesSeparados(1).Trim)
                PE(Renglon).PelEsceDesc.NumEscenario = CSng(RenglonesSeparados(2).Trim)
                PE(Renglon).EP = CDbl(RenglonesSeparados(3).Trim)
                PE(Renglon).Var = CDbl(RenglonesSeparados(4).Trim)
                PE(Renglon).Exp = CDbl(RenglonesSeparados(5).Trim)
                PE(Renglon).PP0 = CDbl(RenglonesSeparados(6).Trim)
                PE(Renglon).PP1 = CDbl(RenglonesSeparados(7).Trim)
                PE(Renglon).Frec = CDbl(RenglonesSeparados(8).Trim)
                PE(Renglon).PelEsceDesc.Descripcion = RenglonesSeparados(9).Trim

                Renglon += 1
                S = SR.ReadLine
            Loop While S IsNot Nothing
            SR.Close()
            LeerArchivoFuentesRetenido = PE
        Catch ex As Exception
            If SR IsNot Nothing Then SR.Close()
            LeerArchivoFuentesRetenido = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fixed-width reader for the retained file, using the same offsets and failure rule as
    ''' LeerArchivoFuentesTotalOrg.
    ''' </summary>
    Public Function LeerArchivoFuentesRetenidoOrg() As PerdidaEsperadaXEscenario()
        Dim SR As IO.StreamReader, S As String
        Dim PE() As PerdidaEsperadaXEscenario
        Dim Renglon As Integer = 0

        Try
            SR = IO.File.OpenText(obtenerRutaArchivo(4, False))
            S = SR.ReadLine
            S = SR.ReadLine

            If S = Nothing Then
                SR.Close()
                Return Nothing
            End If

            Do
                ReDim Preserve PE(Renglon)

                PE(Renglon).PelEsceDesc.NumPeligro = CByte(S.Substring(7, 7))
                PE(Renglon).PelEsceDesc.NumEscenario = CSng(S.Substring(14, 10))
                PE(Renglon).EP = CDbl(S.Substring(24, 15))
                PE(Renglon).Var = CDbl(S.Substring(39, 15))
                PE(Renglon).Exp = CDbl(S.Substring(54, 15))
                PE(Renglon).PP0 = CDbl(S.Substring(69, 15))
                PE(Renglon).PP1 = CDbl(S.Substring(84, 15))
                PE(Renglon).Frec = CDbl(S.Substring(99, 15))
                PE(Renglon).PelEsceDesc.Descripcion = S.Substring(114, 50)

                Renglon += 1
                S = SR.ReadLine
            Loop While S IsNot Nothing
            SR.Close()
            LeerArchivoFuentesRetenidoOrg = PE
        Catch ex As Exception
            If SR IsNot Nothing Then SR.Close()
            LeerArchivoFuentesRetenidoOrg = Nothing
        End Try
    End Function

End Module
