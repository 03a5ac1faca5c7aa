Imports System.IO
Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports Xunit

Public Class FileTypesTests
    ''' <summary>
    ''' Each call makes a new folder under the temp path, named with a 32-digit GUID with no
    ''' hyphens, so files written by different tests or cases never collide; the folder is not
    ''' removed afterwards.
    ''' </summary>
    Private Shared Function Carpeta() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "filetypes_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' 3 x 2 grid over x 0..20, y 0..10 holding i + 10 j
    Private Shared Function Grilla(tipo As Enumeraciones.TipoVariable) As ModGRN
        ' With 3 nodes over x 0..20 and 2 over y 0..10, the node spacing is 10 in x and 10 in y.
        Dim g As New ModGRN(tipo, 3, 2, 0, 20, 0, 10, 1.0E+20, -1.0E+20)
        For i As Integer = 1 To 3
            For j As Integer = 1 To 2
                ' Node (i, j) holds i + 10j, so the bottom row (j = 1) holds 11, 12, 13 and the
                ' top row (j = 2) holds 21, 22, 23.
                g.SetZValue(i, j, i + 10 * j)
            Next
        Next
        Return g
    End Function

    <Fact>
    Public Sub GridWrittenInEachFormatIsReadBackAsThatFormat()
        Dim d As String = Carpeta()
        Dim casos = {
            (Enumeraciones.TipoVariable.TipoByte, VersionesGRNSoportadas.GRNByte, VersionesGRNSoportadas.GRNByte),
            (Enumeraciones.TipoVariable.TipoShort, VersionesGRNSoportadas.GRNShort, VersionesGRNSoportadas.GRNShort),
            (Enumeraciones.TipoVariable.TipoInteger, VersionesGRNSoportadas.GRNInteger, VersionesGRNSoportadas.GRNInteger),
            (Enumeraciones.TipoVariable.TipoLong, VersionesGRNSoportadas.GRNLong, VersionesGRNSoportadas.GRNLong),
            (Enumeraciones.TipoVariable.TipoDouble, VersionesGRNSoportadas.GRNDouble, VersionesGRNSoportadas.GRNDouble),
            (Enumeraciones.TipoVariable.TipoSingle, VersionesGRNSoportadas.Surfer6Binario, VersionesGRNSoportadas.Surfer6Binario),
            (Enumeraciones.TipoVariable.TipoSingle, VersionesGRNSoportadas.Surfer6ASCII, VersionesGRNSoportadas.Surfer6ASCII)}
        ' Each case pairs the element type of the grid, the format written and the format the
        ' reader is expected to detect from the file alone.
        For Each c In casos
            ' The file is named after the format, so every case gets its own file in the shared
            ' folder.
            Dim arch As String = Path.Combine(d, c.Item2.ToString() & ".grd")
            Grilla(c.Item1).WriteToFile(arch, c.Item2)
            Dim leida As New ModGRN(Enumeraciones.TipoVariable.TipoVacio)
            ' The reader returns an empty string on success, so a non-empty result is the error
            ' text.
            Assert.Equal("", leida.ReadGRNFromFile(arch))
            Assert.Equal(c.Item3, leida.MyGridHeader.Version)
            Assert.Equal(3, leida.Nx)
            Assert.Equal(20.0, leida.Xhi)
            ' Node (3, 2) holds 3 + 20 = 23 and Zlo is node (1, 1) = 11. Below, (15, 5) sits
            ' halfway between x nodes 10 and 20 and y nodes 0 and 10, so the bilinear value is (12
            ' + 13 + 22 + 23) / 4 = 17.5.
            Assert.Equal(23.0, CDbl(leida.GetZ(3, 2)))
            Assert.Equal(11.0, leida.Zlo)
            ' bilinear between the four nodes around (15, 5)
            Assert.Equal(17.5, leida.GetZValue(New PointType(15, 5, 0), TipoInterpolacion.Bilineal), 5)
        Next
        ' every ID reads back as its own format
        For Each v As VersionesGRNSoportadas In {VersionesGRNSoportadas.Colombia, VersionesGRNSoportadas.Surfer7Binario, VersionesGRNSoportadas.Surfer6Binario, VersionesGRNSoportadas.GRNByte}
            ' getID and getVersion must be inverses, or a file's ID would be read back as another
            ' format.
            Assert.Equal(v, ModGRN.getVersion(ModGRN.getID(v)))
        Next
    End Sub

    <Fact>
    Public Sub TextGridsRewrittenInBinaryKeepTheirValues()
        Dim d As String = Carpeta()
        Dim col As String = Path.Combine(d, "col.txt")
        ' 3 columns by 2 rows with cells of 10 and the lower-left corner at the origin, given as
        ' bare numbers after a keyword header.
        File.WriteAllText(col, "NCOLS 3" & vbLf & "NROWS 2" & vbLf & "XLLCORNER 0" & vbLf & "YLLCORNER 0" & vbLf &
                          "CELLSIZE 10" & vbLf & "NODATA_VALUE -9999" & vbLf & "21 22 23" & vbLf & "11 12 13" & vbLf)
        Dim g As New ModGRN(Enumeraciones.TipoVariable.TipoVacio)
        Assert.Equal("", g.ReadGRNFromFile(col))
        Assert.Equal(VersionesGRNSoportadas.Colombia, g.MyGridHeader.Version)
        ' the first text row is the top one
        Assert.Equal(13.0, CDbl(g.GetZ(3, 1)))
        ' "21 22 23" is the top row (j = 2), so node (1, 2) is 21 and node (3, 1) comes from the
        ' second text row, "11 12 13".
        Assert.Equal(21.0, CDbl(g.GetZ(1, 2)))
        ' a row wrapped over two lines, the second holding only its last value
        File.WriteAllText(col, "NCOLS 3" & vbLf & "NROWS 2" & vbLf & "XLLCORNER 0" & vbLf & "YLLCORNER 0" & vbLf &
                          "CELLSIZE 10" & vbLf & "NODATA_VALUE -9999" & vbLf & "21 22" & vbLf & "23" & vbLf & "11 12 13" & vbLf)
        ' The values are taken in sequence regardless of line breaks: the lone 23 completes the
        ' top row, and the next line starts row j = 1.
        Assert.Equal("", g.ReadGRNFromFile(col))
        Assert.Equal(23.0, CDbl(g.GetZ(3, 2)))
        ' Node (1, 1) being 11 shows that the bottom row began after the third value and not at
        ' the start of a line.
        Assert.Equal(11.0, CDbl(g.GetZ(1, 1)))

        Dim asc As String = Path.Combine(d, "a.grd")
        ' The second source is the test grid in text form, so both text readers are exercised
        ' before the binary rewrite.
        Grilla(Enumeraciones.TipoVariable.TipoSingle).WriteToFile(asc, VersionesGRNSoportadas.Surfer6ASCII)
        For Each origen As String In {col, asc}
            Dim t As New ModGRN(Enumeraciones.TipoVariable.TipoVacio)
            t.ReadGRNFromFile(origen)
            Dim bin As String = Path.Combine(d, "b.grd")
            ' With no format given, the grid is written as Surfer 6 binary, as the read-back
            ' checks. b.grd is overwritten on each pass.
            t.WriteToFile(bin)
            Dim b As New ModGRN(Enumeraciones.TipoVariable.TipoVacio)
            Assert.Equal("", b.ReadGRNFromFile(bin))
            Assert.Equal(VersionesGRNSoportadas.Surfer6Binario, b.MyGridHeader.Version)
            ' Node (2, 2) is 22 in both sources, and it must survive the conversion unchanged.
            Assert.Equal(CDbl(t.GetZ(2, 2)), CDbl(b.GetZ(2, 2)))
        Next
    End Sub

    <Fact>
    Public Sub AsciiGridWrittenWithADecimalCommaKeepsItsExtents()
        ' The thread culture is saved and replaced by Spanish, whose decimal separator is a comma.
        ' The Finally block puts the saved culture back, so later tests on this thread are
        ' unaffected.
        Dim Cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Try
            Dim arch As String = Path.Combine(Carpeta(), "coma.grd")
            ' The extents are fractional, so a culture-dependent decimal separator in the written
            ' text would show up as wrong values on read-back.
            Dim g As New ModGRN(Enumeraciones.TipoVariable.TipoSingle, 3, 2, 0.5, 20.5, 0.25, 10.25, 1.0E+20, -1.0E+20)
            For i As Integer = 1 To 3
                For j As Integer = 1 To 2
                    g.SetZValue(i, j, i + 10 * j)
                Next
            Next
            g.WriteToFile(arch, VersionesGRNSoportadas.Surfer6ASCII)
            Dim leida As New ModGRN(Enumeraciones.TipoVariable.TipoVacio)
            Assert.Equal("", leida.ReadGRNFromFile(arch))
            Assert.Equal(0.5, leida.Xlo)
            Assert.Equal(20.5, leida.Xhi)
            Assert.Equal(10.25, leida.Yhi)
            Assert.Equal(23.0, CDbl(leida.GetZ(3, 2)))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Cultura
        End Try
    End Sub

    <Fact>
    Public Sub BilGridWithAStandardWorldFileRunsRowsDownward()
        Dim base As String = Path.Combine(Carpeta(), "dem")
        File.WriteAllLines(base & ".HDR", {"BYTEORDER I", "NROWS 2", "NCOLS 3", "NBITS 16"})
        ' world file: cells of 10, first cell centred at (100, 500), rows running south
        File.WriteAllLines(base & ".BLW", {"10", "0", "0", "-10", "100", "500"})
        ' The six little-endian 16-bit values are 1 to 6, row by row. The first row (1, 2, 3) lies
        ' at y = 500 and the second (4, 5, 6) at y = 490.
        File.WriteAllBytes(base & ".BIL", {1, 0, 2, 0, 3, 0, 4, 0, 5, 0, 6, 0})
        Dim m As New MapaBIL
        Assert.True(m.OpenRead(base))
        m.LeeMalla()
        Assert.Equal(-10.0, m.DY)
        ' x = 110 is the second column and y = 490 the second row, so the nearest cell holds 5.
        Assert.Equal(5.0, m.GetZ(110, 490, TipoInterpolacion.Closest))
        m.Close()
        ' a grid written here keeps the same sign on the fourth line
        Dim nuevo As New MapaBIL
        nuevo.OpenCreate(base & "2")
        ' The numbers repeat those of the world file read above, including the negative row step.
        nuevo.LlenaHeaders("I", 2, 3, 16, 100, 500, 10, -10)
        nuevo.Escribe()
        nuevo.Close()
        ' Index 3 is the fourth line of the new world file, and it must keep the minus sign of the
        ' step passed in.
        Assert.Equal(-10.0, CDbl(File.ReadAllLines(base & "2.BLW")(3)))
    End Sub

    <Fact>
    Public Sub BigEndianBilGridIsRefusedNotMisread()
        Dim base As String = Path.Combine(Carpeta(), "dem")
        ' BYTEORDER M marks big-endian data, which this reader refuses instead of swapping the
        ' bytes.
        File.WriteAllLines(base & ".HDR", {"BYTEORDER M", "NROWS 1", "NCOLS 2", "NBITS 16"})
        File.WriteAllLines(base & ".BLW", {"10", "0", "0", "-10", "100", "500"})
        File.WriteAllBytes(base & ".BIL", {0, 1, 0, 2})
        Dim m As New MapaBIL
        Assert.True(m.OpenRead(base))
        ' xUnit's Assert.Throws requires the exact type, so the reader must raise a plain
        ' Exception and not a subclass.
        Assert.Throws(Of Exception)(Sub() m.LeeMalla())
        m.Close()
    End Sub

    <Fact>
    Public Sub ShapefileWithDbfIsWrittenAndRead()
        Dim base As String = Path.Combine(Carpeta(), "zonas")
        ' Slot 0 is left empty because fields are numbered from 1, as Field(2) being VALOR shows
        ' below. NOMBRE is text of width 10, and VALOR is numeric, width 12 with 2 decimals.
        Dim campos() As DBFFieldDescriptor = {Nothing, New DBFFieldDescriptor("NOMBRE", "C"c, 10, 0), New DBFFieldDescriptor("VALOR", "N"c, 12, 2)}
        Dim shp As New Shape
        shp.OpenCreate(base, TiposShape.Polygon, campos)
        ' two squares: (0,0)-(10,10) and (10,0)-(30,10)
        For Each z In {(0.0, 10.0, "A", 100.5), (10.0, 30.0, "B", 7.25)}
            ' Each ring is closed by repeating its first point, so every record holds 5 points.
            Dim rec As New ShapeRecord(TiposShape.Polygon)
            For Each p In {(z.Item1, 0.0), (z.Item1, 10.0), (z.Item2, 10.0), (z.Item2, 0.0), (z.Item1, 0.0)}
                rec.AddPoint(New PointType(p.Item1, p.Item2, 0))
            Next
            ' The record holds two values, indexed 1 and 2 like the field descriptors.
            Dim dbf As New DBFRecord(True, 2)
            dbf(1) = z.Item3 : dbf(2) = z.Item4
            shp.AddRecord(dbf, rec)
        Next
        shp.Close()

        Dim leido As New Shape
        Assert.True(leido.OpenRead(base))
        Assert.Equal(2, leido.NumRecords)
        Assert.Equal(CInt(TiposShape.Polygon), leido.ShapeType)
        Assert.Equal("VALOR", leido.Field(2).Nombre)
        Assert.Equal(30.0, leido.Bounds().Xmax)
        ' LeeRecord makes record 2 (square B, 20 by 10) the current one, which the next checks
        ' read.
        leido.LeeRecord(2)
        Assert.Equal("B", CStr(leido.GetCurrentValueOfField("NOMBRE")).Trim())
        Assert.Equal(7.25, CDbl(leido.GetCurrentValueOfField("VALOR")))
        Assert.Equal(5, leido.RecordSHP.NumPoints)
        ' Square B spans 20 in x and 10 in y, so its area is 200.
        Assert.Equal(200.0, leido.RecordSHP.Area(), 6)
        Assert.True(leido.InsideShape(New PointType(25, 5, 0)))
        Assert.False(leido.InsideShape(New PointType(35, 5, 0)))
        ' (5, 5) falls only inside square A, so the attribute lookup returns A's NOMBRE.
        Assert.Equal("A", CStr(leido.SacaAtributo(New PointType(5, 5, 0))(1)).Trim())
        Assert.Equal(200.0, leido.Area(2, 0), 6)
        leido.Close()

        ' a record added to a file opened for read-write follows the others and is kept
        Assert.True(leido.OpenReadWrite(base))
        ' A third square, 30..40 by 0..10, placed so that (35, 5) falls inside it.
        Dim extra As New ShapeRecord(TiposShape.Polygon)
        For Each p In {(30.0, 0.0), (30.0, 10.0), (40.0, 10.0), (40.0, 0.0), (30.0, 0.0)}
            extra.AddPoint(New PointType(p.Item1, p.Item2, 0))
        Next
        Dim fila As New DBFRecord(True, 2)
        fila(1) = "C" : fila(2) = 3
        leido.AddRecord(fila, extra)
        leido.Close()
        Assert.True(leido.OpenRead(base))
        ' The appended record must survive closing: the count grows to 3 and the bounds widen to
        ' 40.
        Assert.Equal(3, leido.NumRecords)
        Assert.Equal(40.0, leido.Bounds().Xmax)
        Assert.Equal("B", CStr(leido.SacaAtributo(New PointType(25, 5, 0))(1)).Trim())
        Assert.Equal("C", CStr(leido.SacaAtributo(New PointType(35, 5, 0))(1)).Trim())
        leido.Close()

        ' the same file typed PolygonM (its records leave the measures out) gives the same shapes
        Dim b As Byte() = File.ReadAllBytes(base & ".shp")
        ' Byte 32 is the type field in the 100-byte file header. Each polygon record here is 8
        ' header bytes plus 128 content bytes, so the record types sit at 108, 244 and 380. Only
        ' the low byte of each little-endian integer is rewritten.
        For Each i In {32, 108, 244, 380}
            b(i) = TiposShape.PolygonM
        Next
        File.WriteAllBytes(base & ".shp", b)
        Assert.True(leido.OpenRead(base))
        ' (35, 5) is in the third record, so finding it there shows that records are still located
        ' correctly after the type change.
        Assert.True(leido.InsideShape(New PointType(35, 5, 0)))
        Assert.Equal(200.0, leido.Area(2, 0), 6)
        leido.Close()
    End Sub

    <Fact>
    Public Sub PolygonValuesAreSpreadOverARaster()
        Dim d As String = Carpeta()
        Dim base As String = Path.Combine(d, "expo")
        Dim shp As New Shape
        shp.OpenCreate(base, TiposShape.Polygon, {Nothing, New DBFFieldDescriptor("VALFIS", "N"c, 12, 2)})
        Dim rec As New ShapeRecord(TiposShape.Polygon)
        ' A 4 by 4 square from (2, 2) to (6, 6) carries the value 80.
        For Each p In {(2.0, 2.0), (2.0, 6.0), (6.0, 6.0), (6.0, 2.0), (2.0, 2.0)}
            rec.AddPoint(New PointType(p.Item1, p.Item2, 0))
        Next
        Dim dbf As New DBFRecord(True, 1)
        dbf(1) = 80
        shp.AddRecord(dbf, rec)
        shp.Close()
        Assert.True(shp.OpenRead(base))
        ' The 11 by 11 grid is written as base & "_VALFIS.grd". The returned list holds the errors
        ' and must be empty.
        Dim errores As ArrayList = shp.AcumulaEnRaster(New ArrayList From {"VALFIS"}, base, 11, 11)
        shp.Close()
        Assert.Empty(errores)
        Dim g As New ModGRN(Enumeraciones.TipoVariable.TipoVacio)
        Assert.Equal("", g.ReadGRNFromFile(base & "_VALFIS.grd"))
        ' the whole value is spread over the cells under the square (by their lower-left node)
        Dim suma As Double = 0
        For i As Integer = 1 To g.Nx
            For j As Integer = 1 To g.Ny
                suma += CDbl(g.GetZ(i, j))
            Next
        Next
        Assert.Equal(80.0, suma, 3)
        ' Node (11, 11) lies outside the square, so it receives none of the value.
        Assert.Equal(0.0, CDbl(g.GetZ(11, 11)))

        ' a bare file name is opened in the current folder, and the grid of each field is written beside it
        Dim actual As String = Environment.CurrentDirectory
        ' The working folder is switched so that the bare file name resolves inside the test
        ' folder. The Finally block restores it, since the working folder is shared by the whole
        ' process.
        Environment.CurrentDirectory = d
        Try
            Assert.Empty(Shape.RasterizaShape("expo.shp", New ArrayList From {"VALFIS"}, 1, 1, Enumeraciones.TipoVariable.TipoSingle))
        Finally
            Environment.CurrentDirectory = actual
        End Try
        ' The grid is named after the field alone and written in the working folder.
        Assert.True(File.Exists(Path.Combine(d, "VALFIS.grd")))
    End Sub

    <Fact>
    Public Sub PointValuesAreAveragedIntoABilGrid()
        Dim base As String = Path.Combine(Carpeta(), "puntos")
        Dim shp As New Shape
        shp.OpenCreate(base, TiposShape.Point, {Nothing, New DBFFieldDescriptor("VALOR", "N"c, 12, 2)})
        ' Two points with values 10 and 20 fall in the same cell.
        For Each e In {(5.0, 5.0, 10), (6.0, 6.0, 20)}
            Dim punto As New ShapeRecord(TiposShape.Point)
            punto.AddPoint(New PointType(e.Item1, e.Item2, 0))
            Dim dbf As New DBFRecord(True, 1)
            dbf(1) = e.Item3
            shp.AddRecord(dbf, punto)
        Next
        shp.Close()
        Assert.True(shp.OpenRead(base))
        ' both points fall in the first cell
        Dim m As MapaBIL = shp.RasterizaViejo(base, 10, 10, "VALOR", "PROMEDIO", 1)
        shp.Close()
        ' PROMEDIO averages the values in the cell, so (10 + 20) / 2 = 15.
        Assert.Equal(15, CInt(m.GetPoint(1, 1)))
        m.Close()
    End Sub
End Class
