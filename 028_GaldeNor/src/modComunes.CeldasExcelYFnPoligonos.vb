' Fills a report workbook template with analysis results and tests whether coordinates fall inside
' polygons read from a binary file. getExcelFields gathers cell addresses and values into the
' shared excelFields list. The values come from premium totals, PML values, a hazard filter file
' and portfolio names. FillDocument then opens the workbook, writes each entry into an existing
' cell of the first sheet and flags formulas for full recalculation, so getExcelFields must run
' first. For the polygons, IniciaVerifica loads MEX, which Verifica and InsidePoligono then read;
' slot 0 of each polygon holds metadata instead of a vertex.
Option Strict Off
Option Explicit On

Imports System.Text.Json
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.VisualBasic.FileIO
Imports GaldeNor.modTiposComunes
Imports GaldeNor.MDeclaracionesGlobales
Imports GaldeNor.My.Resources
Imports GaldeNor.Funciones_Generales
Imports CsvHelper
Imports System.IO
Imports System.Math
Imports Microsoft.Data.Sqlite
Imports Serilog
Imports Serilog.Core

Partial Module modComunes
    Structure DatosEscenarios
        Dim MagnCatInt() As Single '= 0
        Dim Coordenadas() As Punto
        Dim NombreFuente() As String '= Nothing
    End Structure
    Structure DescripcionEscenario
        Dim NumPeligro As Byte '= 0
        Dim NumEscenario As Short '= 0
        Dim Descripcion As String ' = Nothing
        Dim MagnitudCategoriaInt As Single '= 0
        Dim Longitud As Double '= 0
        Dim Latitud As Double ' = 0
    End Structure
    Structure PerdidaEsperadaXEscenario
        Dim PelEsceDesc As DescripcionEscenario
        Dim EP As Double '= 0
        Dim Var As Double '= 0
        Dim Exp As Double '= 0
        Dim PP0 As Double
        Dim PP1 As Double
        Dim Frec As Double ' = 0
    End Structure
#Disable Warning IDE1006 ' Estilos de nombres: Elemento noable
#Enable Warning IDE1006 ' Estilos de nombres: Elemento no able

End Module
''' <summary>
''' One pending cell write: the address (column letters plus row) and the text and data type that
''' FillDocument puts into an existing cell.
''' </summary>
Public Class ExcelField
    Public Property Column As String
    Public Property Row As UInt32
    Public Property Value As String
    Public Property ValueType As CellValues

    Public Sub New(col As String, _row as UInt32, type as CellValues, val As String)
        Me.Column = col
        Me.Row = _row
        Me.Value = val
        Me.ValueType = type
    End Sub
End Class
Partial Module modComunes
    ''' <summary>
    ''' Creates or fetches the cell through InsertCellInWorksheet and stores the value as a number
    ''' with style index 111 of the workbook's stylesheet.
    ''' </summary>
    Private Sub SetValuesInCellNumeric(ByRef worksheetPart As WorksheetPart, ByRef shareStringPart As SharedStringTablePart, columnName As String, rowIndex As UInteger, value As String)
        Try
            Dim c = InsertCellInWorksheet(columnName, rowIndex, worksheetPart)
            c.CellValue = new CellValue(value)
            c.DataType = New EnumValue(Of CellValues)(CellValues.Number)
            c.StyleIndex = 111
        Catch ex As Exception

        End Try

        End Sub
''' <summary>
''' Opens the file for editing and fills its first sheet from excelFields. Returns False when the
''' workbook has no sheets; any error is rethrown carrying only its message.
''' </summary>
Private Function FillDocument(file As String) As Boolean
        Try
            Using document = SpreadsheetDocument.Open(file, True)
                    ' Forcing a full calculation on load makes Excel recompute formulas that
                    ' depend on the written cells when the file is next opened, since the written
                    ' values carry no cached results.
                    document.WorkbookPart.Workbook.CalculationProperties.ForceFullCalculation = new BooleanValue(True)
                    document.WorkbookPart.Workbook.CalculationProperties.FullCalculationOnLoad= new BooleanValue(True)

                Dim worksheetPart As WorksheetPart = getWorksheetPartByIndex(document, 0)

                If worksheetPart Is Nothing = False Then
                        FillDocument(worksheetPart)
                        worksheetPart.Worksheet.Save()
                        Return True
                End If
                    return false
            End Using
        Catch ex As Exception
            Throw new Exception(ex.Message)
        End Try
    End Function
        ''' <summary>
        ''' Sheets are taken in workbook order, so index 0 is the first tab. The sheet's
        ''' relationship id resolves to its worksheet part; an index past the last sheet makes
        ''' ElementAt throw.
        ''' </summary>
        Private Function getWorksheetPartByIndex(spreadSheet As SpreadsheetDocument, v As Integer) As WorksheetPart
            Dim sheets = spreadSheet.WorkbookPart.Workbook.GetFirstChild(Of Sheets)().Elements(Of Sheet)()

            If sheets.Count = 0 Then
                Return Nothing
            End If
            Dim relationShipId = sheets.ElementAt(v).Id.Value
            Dim worksheetPart = DirectCast(spreadSheet.WorkbookPart.GetPartById(relationShipId), WorksheetPart)

        Return worksheetPart
        End Function

    ''' <summary>
    ''' Each entry overwrites the value and type of a cell that must already exist in the template.
    ''' GetCell and GetRow use First, so a missing row or cell throws instead of being created.
    ''' Entries are applied in list order, so a later entry for the same address wins.
    ''' </summary>
    Private Sub FillDocument(ByRef worksheetPart As WorksheetPart)
        For Each f In excelFields
            Dim theNewCell = GetCell(worksheetPart.Worksheet, f.Column, f.Row)
            theNewCell.CellValue = new CellValue(f.Value)
            theNewCell.DataType = new EnumValue(Of CellValues)(f.ValueType)
        Next
    End Sub
    Private Function GetCell(worksheet As Worksheet, columName As String, rowIndex As UInteger) As Cell
        Dim row = GetRow(worksheet, rowIndex)

        If row Is Nothing Then
            Return Nothing
        End If

        ' Matches on the literal reference string, for example column "D" and row 22 give "D22",
        ' so column letters must be in the same case the template stores.
        Return row.Elements(Of Cell)().Where(Function(c) c.CellReference.Value = columName & rowIndex.ToString()).First()
        End Function

        Private Function GetRow(worksheet As Worksheet, rowIndex As UInt32Value) As Row
            Return worksheet.GetFirstChild(Of SheetData)().Elements(Of Row)().Where(Function(r) r.RowIndex = rowIndex).First()
        End Function
        ''' <summary>
        ''' Rebuilds excelFields from scratch on each call, mixing fixed template addresses with
        ''' values from the premium totals, PML, TR and the hazard filter file. Numeric arguments
        ''' become the String value of ExcelField by implicit conversion, which Option Strict Off
        ''' allows.
        ''' </summary>
        Private Sub getExcelFields(Primas As RES_PEL)
        excelFields = New List(Of ExcelField)()

        ' Dates are written as text, for example a cutoff date of 5 March 2024 gives "March 05,
        ' 2024", with month names from the current culture.
        excelFields.Add(New ExcelField("F", 4, CellValues.String, String.Format("{0:MMMM dd}, {0:yyyy}", Date.Now)))
        excelFields.Add(New ExcelField("F", 6, CellValues.String, String.Format("{0:MMMM dd}, {0:yyyy}", CutoffDate)))
        excelFields.Add(New ExcelField("F", 8, CellValues.String, "Compañía Ejemplo"))

        ' An individual portfolio goes to D12 and a collective one to D13; with several of one
        ' type, the last one written wins.
        For Each p In Program._analysis.Portfolios
            Select Case p.Type
                Case portfolioType.ind
                    excelFields.Add(New ExcelField("D", 12, CellValues.String, p.FileName))
                Case portfolioType.col
                    excelFields.Add(New ExcelField("D", 13, CellValues.String, p.FileName))
            End Select

        Next
        Dim version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & " " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        version = "RH-Mex® Versión 2.0"
        excelFields.Add(New ExcelField("C", 56, CellValues.String, Multilenguaje.AnalisisRealizadoConElSistema & " " & version & " " & Multilenguaje.DesarrolladoX & " Compañía Ejemplo"))
        Using ArchicoFiltroYear As New StreamReader(obtenerRutaArchivo(2, False))

            Dim Header1 As String
            Dim NombrePeligroMD As String = Nothing
            ' The seven TR values go to C40 through C46, formatted with thousand separators and no
            ' decimals, beside the PML rows 40 to 46 filled below.
            For I = 1 To 7
                excelFields.Add(New ExcelField("C", 39 + I, CellValues.String, TR(I).ToString("N0")))
            Next

                ' The first line is a header and is skipped. The next five lines fill column D and
                ' the five after them fill column F, so the file needs at least eleven lines, or
                ' ReadLine returns Nothing and Split fails.
                Header1 = ArchicoFiltroYear.ReadLine()
                For I = 0 To 4
                Header1 = ArchicoFiltroYear.ReadLine()

                ' Field 0 must parse as a byte. A code outside 1 to 6 leaves NombrePeligroMD with
                ' the previous line's hazard name, or Nothing on the first line.
                Select Case CByte(Header1.Split(",")(0))
                    Case 1
                        NombrePeligroMD = Multilenguaje.Marea
                    Case 2
                        NombrePeligroMD = Multilenguaje.Viento
                    Case 3
                        NombrePeligroMD = Multilenguaje.Tsunami
                    Case 4
                        NombrePeligroMD = Multilenguaje.Granizo
                    Case 5
                        NombrePeligroMD = Multilenguaje.Inundacion
                    Case 6
                        NombrePeligroMD = multilenguaje.Huracan
                End Select
                Dim cadena44 = Header1.Split(",")(3)
                cadena44 = NombrePeligroMD & " " & Multilenguaje.Por & " " & Trim(cadena44)
                excelFields.Add(New ExcelField("D", 51 + I, CellValues.String, cadena44))
            Next

                For I = 0 To 4
                Header1 = ArchicoFiltroYear.ReadLine()
                Dim NoPeligro1 = CByte(Header1.Split(",")(0))
                NombrePeligroMD = ObtieneNombrePeligro(NoPeligro1)
                Dim cadena44 = Header1.Split(",")(3)
                cadena44 = NombrePeligroMD & " " & Multilenguaje.Por & " " & Trim(cadena44)
                excelFields.Add(New ExcelField("F", 51 + I, CellValues.String, cadena44))
            Next
        End Using

            excelFields.Add(New ExcelField("D", 22, CellValues.Number, Val_Aseg_Total))
            excelFields.Add(New ExcelField("D", 23, CellValues.Number, Primas.PPAnual.Total))
            ' Premium per thousand of insured value: an annual premium of 2,500 on 1,000,000
            ' insured gives 2.5.
            excelFields.Add(New ExcelField("F", 23, CellValues.Number, Primas.PPAnual.Total/Val_Aseg_Total * 1000))
            excelFields.Add(New ExcelField("D", 24, CellValues.Number, Primas.PPDevengada.Total))
            excelFields.Add(New ExcelField("F", 24, CellValues.Number, Primas.PPDevengada.Total/Val_Aseg_Total*1000))
            excelFields.Add(New ExcelField("D", 25, CellValues.Number, Primas.PPNodevengada.Total))
            excelFields.Add(New ExcelField("F", 25, CellValues.Number, Primas.PPNodevengada.Total/Val_Aseg_Total*1000))
            excelFields.Add(New ExcelField("D", 26, CellValues.Number, PML(6).Total))
            ' PML(6) is shown as a percentage of the insured value rather than per thousand.
            excelFields.Add(New ExcelField("F", 26, CellValues.Number, PML(6).Total/Val_Aseg_Total*100))

        ' Dividing by a zero retained value gives NaN when the numerator is also zero, and that
        ' case is shown as 0. IIf evaluates both divisions either way.
        Dim PPAnualRetentionRate = CDbl(iif(Double.IsNaN(Primas.PPAnual.Retenida / Val_Indem_Ret),0, Primas.PPAnual.Retenida / Val_Indem_Ret))
        Dim PPDevengadaRetentionRate = CDbl(iif(Double.IsNaN(Primas.PPDevengada.Retenida / Val_Indem_Ret),0, Primas.PPDevengada.Retenida / Val_Indem_Ret))
        Dim PPNoDevengadaRetentionRate = CDbl(iif(Double.IsNaN(Primas.PPNodevengada.Retenida / Val_Indem_Ret),0, Primas.PPNodevengada.Retenida / Val_Indem_Ret))
        excelFields.Add(New ExcelField("D", 31, CellValues.Number, Val_Indem_Ret))
        excelFields.Add(New ExcelField("F", 31, CellValues.Number, Val_Indem_Ret/Val_Aseg_Total*100))
        excelFields.Add(New ExcelField("D", 32, CellValues.Number,  Primas.PPAnual.Retenida))
        excelFields.Add(New ExcelField("F", 32, CellValues.Number, PPAnualRetentionRate*1000))
        excelFields.Add(New ExcelField("D", 33, CellValues.Number, Primas.PPDevengada.Retenida))
        excelFields.Add(New ExcelField("F", 33, CellValues.Number, PPDevengadaRetentionRate*1000))
        excelFields.Add(New ExcelField("D", 34, CellValues.Number, Primas.PPNodevengada.Retenida))
        excelFields.Add(New ExcelField("F", 34, CellValues.Number, PPNoDevengadaRetentionRate*1000))
        excelFields.Add(New ExcelField("D", 35, CellValues.Number, PML(6).Retenida))
        ' The retained PML ratio maps both NaN and infinity to 0, so a nonzero retained PML over a
        ' zero retained value also shows 0.
        Dim retainedTotal = CDbl(iif(Double.IsNaN(PML(6).Retenida / Val_Indem_Ret),0, PML(6).Retenida / Val_Indem_Ret))

        If double.IsInfinity(retainedTotal) then retainedTotal=0
        excelFields.Add(New ExcelField("F", 35, CellValues.Number, retainedTotal*100))
        ' PML indexes 1 to 7 land on rows 40 to 46: column D holds the total and column E the
        ' total as a fraction of insured value.
        For I = 0 To 6
            excelFields.Add(New ExcelField("D", 40+I, CellValues.Number, PML(I + 1).Total))
            excelFields.Add(New ExcelField("E", 40+I, CellValues.Number, PML(I + 1).Total /Val_Aseg_Total))
        Next
        For I = 0 To 6
            ' With no retained value, column G repeats the retained PML instead of a ratio, which
            ' avoids dividing by zero.
            If Val_Indem_Ret = 0 Then
                excelFields.Add(New ExcelField("F", 40 + I, CellValues.Number, PML(I + 1).Retenida))
                excelFields.Add(New ExcelField("G", 40 + I, CellValues.Number, PML(I + 1).Retenida))
            Else
                excelFields.Add(New ExcelField("F", 40 + I, CellValues.Number, PML(I + 1).Retenida))
                excelFields.Add(New ExcelField("G", 40 + I, CellValues.Number, PML(I + 1).Retenida / Val_Indem_Ret))
            End If

        Next

    End Sub
End Module
Module FnPoligonos
    ''' <summary>
    ''' Polygons loaded by IniciaVerifica. Verifica treats slots 0 to 6 as the outer regions and
    ''' slot Estado + 6 as the polygon for a given Estado.
    ''' </summary>
    Public MEX() As Poligonos
    Public Structure Poligonos
        Dim NP() As PointLoc
    End Structure
    Public Structure PointLoc
        Dim X As Single, Y As Single
                                        End Structure
    Structure ResVerCoord
        Dim Mexico, Estado As Boolean
    End Structure
    Structure NombrePeligros
        Const Tsunami = 1
        Const Huracan = 2
        Dim existe As Boolean
    End Structure
    ''' <summary>
    ''' Module-level index that InsidePoligono overwrites on every call, so it holds no value
    ''' between calls.
    ''' </summary>
    Public j As Integer

    ''' <summary>
    ''' Expects one byte N, then records of Int32 NV, Int32 Ndx and NV + 1 pairs of singles. MEX
    ''' gets N + 1 slots, so more than N + 1 records overflow the array.
    ''' </summary>
    Sub IniciaVerifica(ByVal Archivo As String)
        Using Ar As New IO.FileStream(Archivo, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Using BR As New IO.BinaryReader(Ar)
                Dim N As Byte = BR.ReadByte()
                ReDim MEX(N)
                Do While Ar.Position < Ar.Length
                    Dim k As Integer
                    ' k has no initializer, so it is not reset on each pass of the loop and keeps
                    ' counting. Successive records therefore fill MEX(0), MEX(1) and onward.
                    k += 1
                    Dim NV As Integer = BR.ReadInt32
                    Dim Ndx As Integer = BR.ReadInt32
                    ReDim MEX(k - 1).NP(NV)
                    Dim X As Single, Y As Single
                    For v = 0 To MEX(k - 1).NP.Length - 1
                        X = BR.ReadSingle
                        Y = BR.ReadSingle
                        Dim RV As New PointLoc
                        RV.X = X
                        RV.Y = Y
                        MEX(k - 1).NP(v) = RV
                    Next
                    ' The first point read is replaced: NP(0).X keeps the vertex count and NP(0).Y
                    ' the region index Ndx, leaving the vertices in NP(1) to NP(NV).
                    MEX(k - 1).NP(0).X = NV
                    MEX(k - 1).NP(0).Y = Ndx

                Loop
            End Using
        End Using

    End Sub
    Public Sub GuardarPoligonoMex(ByVal Archivo As String)
    End Sub
    ''' <summary>
    ''' Tests the outer polygons in order and stops at the first that contains the point; if none
    ''' does, Mexico is False. Otherwise Estado is True when the matched region index equals the
    ''' requested state, or when the state's own polygon contains the point.
    ''' </summary>
    Public Function Verifica(ByVal x As Double, ByVal y As Double, ByVal Estado As Byte) As ResVerCoord
        Dim k As Integer
        Dim G As Boolean
        Dim xp As Integer
        Do
            G = InsidePoligono(MEX(k).NP, MEX(k).NP.GetUpperBound(0), x, y)
            If G Then
                ' NP(0).Y holds the region index that IniciaVerifica stored from Ndx.
                xp = MEX(k).NP(0).Y
                Exit Do
            End If
            k += 1
        Loop While k <= 6
        Dim RV As New ResVerCoord
        If Not G Then
            RV.Mexico = False
            Return RV
        Else
            RV.Mexico = True
            If Estado = xp Then
                RV.Estado = True
            Else
                ' The state polygon sits six slots after the outer ones: Estado 3 is tested
                ' against MEX(9).
                G = InsidePoligono(MEX(Estado + 6).NP, MEX(Estado + 6).NP.GetUpperBound(0), x, y)
                xp = MEX(k).NP(0).Y
                If G Then
                    RV.Estado = True
                Else
                    RV.Estado = False
                End If
            End If
        End If

        Return RV

    End Function
    ''' <summary>
    ''' Crossing-number test on vertices C(1) to C(Nv); C(0) holds metadata and is ignored. A ray is
    ''' cast from the point toward positive x, and an odd number of edge crossings means the point
    ''' is inside.
    ''' </summary>
    Public Function InsidePoligono(ByVal C() As PointLoc, ByVal Nv As Integer, ByVal cx As Single, ByVal cy As Single) As Boolean
        If Nv < 3 Then Return False
        Dim numcruces As Integer, i As Integer
        Dim vx(Nv) As Single
        Dim vy(Nv) As Single

        numcruces = 0
        ' Vertices are shifted so the test point sits at the origin, which makes the ray the
        ' positive x-axis.
        For i = 0 To Nv - 1
            j = i + 1
            vx(i) = C(j).X - cx
            vy(i) = C(j).Y - cy
        Next
        For i = 0 To Nv - 1
            ' q is the previous vertex, wrapping so that vertex 0 pairs with the last one and
            ' closes the polygon.
            Dim q As Integer = (i + Nv - 1) Mod Nv
            ' An edge counts when it straddles the axis, with one end above zero and the other at
            ' or below zero, so a vertex lying on the ray is counted once. Its x-intercept must
            ' also be positive. The straddle test comes first through AndAlso, so the denominator
            ' is never zero. For a square from (0,0) to (2,2) and the point (1,1), only the right
            ' edge crosses, at x = 1, so the count is 1 and the point is inside.
            If ((((vy(i) > 0) And (vy(q) <= 0)) Or ((vy(q) > 0) And (vy(i) <= 0))) _
                    AndAlso ((vx(i) * vy(q) - vx(q) * vy(i)) / (vy(q) - vy(i)) > 0)) Then numcruces += 1
        Next
        If numcruces Mod 2 = 1 Then
            Return True
        Else
            Return False
        End If
    End Function
End Module
