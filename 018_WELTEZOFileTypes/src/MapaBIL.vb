Imports System.Drawing

''' <summary>
''' Holds one elevation grid, in memory or as an open stream. Cells are addressed as (column, row)
''' from 1. The grid's origin and cell size come from the BLW world file; the HDR supplies the size,
''' the bit depth and the byte order.
''' </summary>
<System.Serializable()>
<CLSCompliant(True)>
Public Class MapaBIL

    '-----------------------------------------------------------------------------------------------
    ' Utilities to manage TNT BIL digital elevation models. As defined in
    ' www-mipl.jpl.nasa.gov/external/isis_rev/62/ISIS/software/config/dtm/BIL.DOC
    '
    ' Works with 32, 16 and 8 bit images.
    ' Reads and writes the HDR header file and the BLW (world) file.
    ' The grid geometry (origin and cell size) is taken from the BLW file.
    '-----------------------------------------------------------------------------------------------

    Private Class BIL_HDR

        ' contains the structure and data of a BIL header file
        '  Published specification at:
        '    www-mipl.jpl.nasa.gov/external/isis_rev/62/ISIS/software/config/dtm/BIL.DOC

        Public BYTEORDER As String = "I" 'values can be M oort "", if "I" or empty, assume Intel style binary structures, otherwise it is big endian, most common windows style
        ''' <summary>
        ''' Written to the header as is. The reading code here only handles the band interleaved
        ''' layout with one band.
        ''' </summary>
        Private LAYOUT As String = "BIL" 'values can be any of BIL, BSQ as well as terrain, RAW, GK 2500 and others not tested for.  It is the layout of the data file, either an image file or a digitized map of geograpical information into a raster form. BIL and BSQ are the most common.  BIL is the most used and implemented in geographic information systems(GIS)
        Public NROWS As Integer = 0
        Public NCOLS As Integer = 0
        Private NBANDS As Integer = 1
        Public NBITS As Byte = 16 ' can be 8, 16 or 32 for different size cells, reading and writing integers of those lenghts
        ''' <summary>
        ''' Field initializers run in declaration order while NCOLS is still 0, so this starts at 0.
        ''' The constructor recomputes it, e.g. 1201 columns of 16 bits give 2402 bytes per row.
        ''' </summary>
        Private BANDROWBYTES As Integer = NCOLS * NBITS \ 8
        Private TOTALROWBYTES As Integer = BANDROWBYTES
        '  for STRM data the upper left corner is stored in the file, it should be a multiple
        '  of 5.0 (e.g., 5, 10, 15, etc. for degree). If REAL is the value for a single
        '  point, the lower left point would be
        '       ULXMAP = INT (REAL/5.0) * 5.0
        ' 
        '  Similarly, XDIM (and YDIM) must be identical (e.g., 5/6000 degree)
        '  (e.g., XDIM=.00583333...)
        '  where X represents the FASTEST changing variable (column) in a
        '  band interleaved representation, and the Y represents the
        '  SLOWEST changing variable (row).
        Private ULXMAP As Double = 0
        Private ULYMAP As Double = 0
        Private XDIM As Double = 0
        Private YDIM As Double = 0
        Private BANDGAPBYTES As Integer = 0
        Private SKIPBYTES As Integer = 0
        Private NODATA As Double = 0

        Public Sub New()
            ' nothing to do here
        End Sub

        ''' <summary>
        ''' BLW DY is newYDIM; for the HDR the constructor negates it (YDIM = -newYDIM).
        ''' </summary>
        Public Sub New(ByVal newBYTEORDER As String, ByVal newNROWS As Integer, ByVal newNCOLS As Integer, ByVal newNBITS As Byte, ByVal newULXMAP As Double, ByVal newULYMAP As Double, ByVal newXDIM As Double, ByVal newYDIM As Double)

            ' initializes header

            BYTEORDER = newBYTEORDER
            NROWS = newNROWS
            NCOLS = newNCOLS
            NBITS = newNBITS
            BANDROWBYTES = NCOLS * NBITS \ 8
            TOTALROWBYTES = BANDROWBYTES

            ULXMAP = newULXMAP
            ULYMAP = newULYMAP
            XDIM = newXDIM
            YDIM = -newYDIM
            '  for STRM data the upper left corner is stored in the file, it should be a multiple
            '  of 5.0 (e.g., 5, 10, 15, etc. for degree). If REAL is the value for a single
            '  point, the lower left point would be
            '       ULXMAP = INT (REAL/5.0) * 5.0
            ' 
            '  Similarly, XDIM (and YDIM) must be identical (e.g., 5/6000 degree)
            '  (e.g., XDIM=.00583333...)
            '  where X represents the FASTEST changing variable (column) in a
            '  band interleaved representation, and the Y represents the
            '  SLOWEST changing variable (row).
            '  
        End Sub

        ''' <summary>
        ''' Values are joined with &amp; and so use the current culture's number format. Lee
        ''' converts them back the same way, so both sides must share the culture.
        ''' </summary>
        Public Sub Escribe(ByVal ArchivoBase As String)

            ' Writes header to file

            Dim NomArch As String = ArchivoBase & ".HDR"
            Dim Txt As New List(Of String)

            Txt.Add("BYTEORDER     " & BYTEORDER)
            Txt.Add("LAYOUT        " & LAYOUT)
            Txt.Add("NROWS         " & NROWS)
            Txt.Add("NCOLS         " & NCOLS)
            Txt.Add("NBANDS        " & NBANDS)
            Txt.Add("NBITS         " & NBITS)
            Txt.Add("BANDROWBYTES  " & BANDROWBYTES)
            Txt.Add("TOTALROWBYTES " & TOTALROWBYTES)
            Txt.Add("ULXMAP        " & ULXMAP)
            Txt.Add("ULYMAP        " & ULYMAP)
            Txt.Add("XDIM          " & XDIM)
            Txt.Add("YDIM          " & YDIM)
            Txt.Add("BANDGAPBYTES  " & BANDGAPBYTES)
            Txt.Add("SKIPBYTES     " & SKIPBYTES)
            Txt.Add("NODATA        " & NODATA)

            System.IO.File.WriteAllLines(NomArch, Txt)

        End Sub

        ''' <summary>
        ''' Returns False only when the file is missing. Keys not listed below are ignored. A value
        ''' that will not convert to the field's type throws.
        ''' </summary>
        Public Function Lee(ByVal ArchivoBase As String) As Boolean

            ' reads header from file

            Dim NomArch As String = ArchivoBase & ".HDR"
            If System.IO.File.Exists(NomArch) = False Then Return False
            Dim Txt() As String = System.IO.File.ReadAllLines(NomArch)
            Dim Linea As String
            Dim Datos() As String
            Dim UBD As Integer

            For Each Linea In Txt

                If String.IsNullOrEmpty(Linea.Trim) = False Then
                    ' Splitting on single spaces leaves empty entries inside the padding, so the
                    ' value is taken as the last token and the key as the first.
                    Datos = Linea.Split(" ")
                    UBD = Datos.GetUpperBound(0)
                    Select Case Datos(0)
                        Case "BYTEORDER" : BYTEORDER = Datos(UBD)
                        Case "NROWS" : NROWS = Datos(UBD)
                        Case "NCOLS" : NCOLS = Datos(UBD)
                        Case "NBANDS" : NBANDS = Datos(UBD)
                        Case "NBITS" : NBITS = Datos(UBD)
                        Case "ULXMAP" : ULXMAP = Datos(UBD)
                        Case "ULYMAP" : ULYMAP = Datos(UBD)
                        Case "XDIM" : XDIM = Datos(UBD)
                        Case "YDIM" : YDIM = Datos(UBD)
                        Case "LAYOUT" : LAYOUT = Datos(UBD)
                        Case "SKIPBYTES" : SKIPBYTES = Datos(UBD)
                        Case "NODATA" : NODATA = Datos(UBD)
                        Case "BANDROWBYTES" : BANDROWBYTES = Datos(UBD)
                        Case "TOTALROWBYTES" : TOTALROWBYTES = Datos(UBD)
                        Case "BANDGAPBYTES" : BANDGAPBYTES = Datos(UBD)
                    End Select
                End If

            Next

            Return True

        End Function

    End Class

    ''' <summary>
    ''' The six values are stored in world file line order: DX, two rotations, Y step, then the
    ''' first cell's X and Y.
    ''' </summary>
    Private Class BIL_BLW

        ' class that contains the .blw world file with SHRINK wraped X0, Y0, DX and DY
        ' since we are not dealing with rotation, we will always set Rot1 and Rot2 
        ' at defaults of 0.0d

        Public DX As Double  ' cell size in X
        Private Rot1 As Double  ' should always be set at 0.0d since we are not handling rotation
        Private Rot2 As Double  ' should always be set at 0.0d since we are not handling rotation
        Public DY As Double  ' cell size in Y
        Public X0 As Double  ' x coordinate of the center of the first cell
        Public Y0 As Double  ' y coordinate of the center of the first cell

        Public Sub New(ByVal newDX As Double, ByVal newDY As Double, ByVal newX0 As Double, ByVal newY0 As Double)

            ' initializers

            DX = newDX
            Rot1 = 0.0
            Rot2 = 0.0
            DY = newDY
            X0 = newX0
            Y0 = newY0

        End Sub

        Public Sub New()

            ' initializers

            DX = 0.0
            Rot1 = 0.0
            Rot2 = 0.0
            DY = 0.0
            X0 = 0.0
            Y0 = 0.0

        End Sub

        Public Sub Escribe(ByVal ArchivoBase As String)

            ' Writes BLW file from object values
            Dim NomArch As String = ArchivoBase & ".BLW"
            Dim myStream As System.IO.Stream = New System.IO.FileStream(NomArch, IO.FileMode.Create)
            Dim myWriter As New System.IO.StreamWriter(myStream)

            myWriter.WriteLine(DX)
            myWriter.WriteLine(Rot1)
            myWriter.WriteLine(Rot2)
            ' The fourth line holds the signed row step DY, negative when rows run downward.
            myWriter.WriteLine(DY)
            myWriter.WriteLine(X0)
            myWriter.WriteLine(Y0)

            myWriter.Close()
            myStream.Close()

        End Sub

        ''' <summary>
        ''' Needs at least six lines. Fewer lines throw, and so does a line that does not convert to
        ''' Double.
        ''' </summary>
        Public Function Lee(ByVal ArchivoBase As String) As Boolean

            ' Reads BLW file into object values, returns True if file found, False if not

            Dim NomArch As String = ArchivoBase & ".BLW"
            If System.IO.File.Exists(NomArch) = False Then Return False
            Dim Lineas() As String = System.IO.File.ReadAllLines(NomArch)

            DX = CDbl(Lineas(0))
            Rot1 = CDbl(Lineas(1))
            Rot2 = CDbl(Lineas(2))
            DY = CDbl(Lineas(3))
            X0 = CDbl(Lineas(4))
            Y0 = CDbl(Lineas(5))

            Return True

        End Function

    End Class

#Region "Variables"
    ' Contains a bil file in memory, can be created by reading a file or generating a data matrix
    Dim ArchivoBase As String
    ''' <summary>
    ''' Only the array that matches NBITS is in use. The other two are left as they are.
    ''' </summary>
    Dim CabezaBIL As New BIL_HDR
    Dim CabezaBLW As New BIL_BLW 'manages world BLW file
    Dim OpenMode As OpenMode
    Dim fsBIL As System.IO.FileStream
    ''' <summary>
    ''' Sized (NCOLS, NROWS) with upper bounds inclusive, so index 0 in each dimension is never read
    ''' or written.
    ''' </summary>
    Dim ZByte(,) As Byte
    Dim ZShort(,) As Short
    Dim ZInt(,) As Integer

#End Region

#Region "Funciones Gasolina"

    Public ReadOnly Property DX As Double
        Get
            Return CabezaBLW.DX
        End Get
    End Property

    Public ReadOnly Property DY As Double
        Get
            Return CabezaBLW.DY
        End Get
    End Property

    Public ReadOnly Property X0 As Double
        Get
            Return CabezaBLW.X0
        End Get
    End Property

    Public ReadOnly Property Y0 As Double
        Get
            Return CabezaBLW.Y0
        End Get
    End Property

    Public ReadOnly Property Nbits As Byte
        Get
            Return CabezaBIL.NBITS
        End Get
    End Property

    Public ReadOnly Property NRows As Integer
        Get
            Return CabezaBIL.NROWS
        End Get
    End Property

    Public ReadOnly Property NCols As Integer
        Get
            Return CabezaBIL.NCOLS
        End Get
    End Property


#End Region

#Region "New Design functions"

    ''' <summary>
    ''' Call this before PutPoint, AddToPoint or Escribe when building a grid, since it allocates
    ''' the cell array. X0/Y0 become both ULXMAP/ULYMAP and the BLW origin.
    ''' </summary>
    Public Sub LlenaHeaders(ByVal newBYTEORDER As String, ByVal newNROWS As Integer, ByVal newNCOLS As Integer, ByVal newNBITS As Byte, ByVal newX0 As Double, newY0 As Double, ByVal newXDIM As Double, ByVal newYDIM As Double)

        CabezaBIL = New BIL_HDR(newBYTEORDER, newNROWS, newNCOLS, newNBITS, newX0, newY0, newXDIM, newYDIM)
        CabezaBLW = New BIL_BLW(newXDIM, newYDIM, newX0, newY0)

        ' Any NBITS other than 8, 16 or 32 allocates no array.
        Select Case CabezaBIL.NBITS
            Case 8 : ReDim ZByte(newNCOLS, newNROWS)
            Case 16 : ReDim ZShort(newNCOLS, newNROWS)
            Case 32 : ReDim ZInt(newNCOLS, newNROWS)
        End Select

    End Sub

    Private Sub EscribeHeaders()

        CabezaBIL.Escribe(ArchivoBase)
        CabezaBLW.Escribe(ArchivoBase)

    End Sub

    ''' <summary>
    ''' NCOLS and NROWS must fit in a Short, or the conversion throws.
    ''' </summary>
    Public Function GenerateSurferHead() As GridHeader

        ' convert Bil Object header values into a Surfer Grid Text Header Object

        Dim ColsSur As Short = CabezaBIL.NCOLS
        Dim RowsSur As Short = CabezaBIL.NROWS
        Dim XIn As Double = CabezaBLW.X0
        Dim YIn As Double = CabezaBLW.Y0
        ' Coordinate of the last cell, not the outer edge. For example, X0 = 10, DX = 0.5 and 5
        ' columns give XFin = 12.
        Dim XFin As Double = XIn + (CabezaBIL.NCOLS - 1) * CabezaBLW.DX
        Dim YFin As Double = YIn + (CabezaBIL.NROWS - 1) * CabezaBLW.DY

        Return New GridHeader(ColsSur, RowsSur, XIn, XFin, YFin, YIn, 0, 0)

    End Function

    ''' <summary>
    ''' Disposes memory
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close()

        ' Throws if no file was opened, because fsBIL is then Nothing.
        fsBIL.Close()
        ArchivoBase = ""
        OpenMode = 0
        ReDim ZByte(-1, 1)
        ReDim ZShort(-1, -1)
        ReDim ZInt(-1, -1)

    End Sub

    ''' <summary>
    ''' Opens BIL file for reading
    ''' </summary>
    ''' <param name="ArchBase">Base name of the file, without extension</param>
    ''' <remarks>Requires existing of the BIL, HDR and BLW files</remarks>
    Public Function OpenRead(ByVal ArchBase As String) As Boolean

        ' Both headers are read before the BIL file is checked. On a False return the header
        ' fields may already be partly overwritten, and no stream is opened.
        Dim NombreCompleto As String = ArchBase & ".BIL"

        ' first read headers
        If CabezaBIL.Lee(ArchBase) = False Then Return False
        If CabezaBLW.Lee(ArchBase) = False Then Return False

        ' check existing
        If System.IO.File.Exists(NombreCompleto) = False Then Return False
        Me.OpenMode = OpenMode.Input

        fsBIL = New System.IO.FileStream(NombreCompleto, IO.FileMode.Open, System.IO.FileAccess.Read)
        ArchivoBase = ArchBase

        Return True

    End Function

    ''' <summary>
    ''' Opens BIL file for writing
    ''' </summary>
    ''' <param name="ArchBase">Base name of the file, without extension</param>
    ''' <remarks>Overwrites existing</remarks>
    Public Sub OpenCreate(ByVal ArchBase As String)

        Dim NombreCompleto As String = ArchBase & ".BIL"

        Me.OpenMode = OpenMode.Output
        ' Deleting first means a shorter new grid leaves no old bytes at the end of the file.
        If System.IO.File.Exists(NombreCompleto) Then System.IO.File.Delete(NombreCompleto)

        fsBIL = New System.IO.FileStream(NombreCompleto, IO.FileMode.Create, System.IO.FileAccess.Write)
        ArchivoBase = ArchBase

    End Sub

    ''' <summary>
    ''' Writes BIL file and its headers after data is loaded in the arrays. The file should be closed with Close afterwards
    ''' </summary>
    ''' <remarks>Requires the file to be opened with OpenCreate</remarks>
    Public Sub Escribe()

        ' Headers are written before the cells, and the cells start at position 0, so repeated
        ' calls overwrite rather than append.
        If OpenMode <> OpenMode.Output Then Throw New Exception("Trying to write in a BIL Map opened in read mode")
        EscribeHeaders()
        Select Case CabezaBIL.NBITS
            Case 8 : EscribeMallaByte()
            Case 16 : EscribeMallaShort()
            Case 32 : EscribeMallaInt()
        End Select

    End Sub

    Private Sub EscribeMallaInt()

        Dim myWriter As New System.IO.BinaryWriter(fsBIL)
        fsBIL.Position = 0
        Dim IRow As Integer
        Dim jcol As Integer
        Dim Valor As Integer

        ' Rows are outer and columns inner, so the column varies fastest, as band interleaved
        ' order requires. LeeMalla reads in this same order.
        For IRow = 1 To CabezaBIL.NROWS
            For jcol = 1 To CabezaBIL.NCOLS
                Valor = ZInt(jcol, IRow)
                myWriter.Write(Valor)
            Next
        Next

    End Sub

    Private Sub EscribeMallaByte()

        Dim myWriter As New System.IO.BinaryWriter(fsBIL)
        fsBIL.Position = 0
        Dim IRow As Integer
        Dim jcol As Integer
        Dim Valor As Byte

        For IRow = 1 To CabezaBIL.NROWS
            For jcol = 1 To CabezaBIL.NCOLS
                Valor = ZByte(jcol, IRow)
                myWriter.Write(Valor)
            Next
        Next

    End Sub

    Private Sub EscribeMallaShort()

        Dim myWriter As New System.IO.BinaryWriter(fsBIL)
        fsBIL.Position = 0
        Dim IRow As Integer
        Dim jcol As Integer
        Dim Valor As Short

        For IRow = 1 To CabezaBIL.NROWS
            For jcol = 1 To CabezaBIL.NCOLS
                Valor = ZShort(jcol, IRow)
                myWriter.Write(Valor)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Reads Whole Map to memory
    ''' </summary>
    ''' <remarks>This method should be called after a file opening read.  It loads data for the following methods 
    ''' GetPoint or GetZ.</remarks>
    Public Sub LeeMalla()

        Select Case CabezaBIL.NBITS
            Case 8 : LeeMallaByte()
            Case 16 : LeeMallaShort()
            Case 32 : LeeMallaInt()
        End Select

    End Sub

    Private Sub LeeMallaInt()

        Dim jcol As Integer
        Dim IRow As Integer
        Dim myReader As New System.IO.BinaryReader(fsBIL)

        If CabezaBIL.BYTEORDER = "M" Then Throw New Exception("Not prepared to read BigEndian order")
        ' Reallocating discards any cells held before. Reading always restarts at byte 0, since no
        ' SKIPBYTES offset is applied.
        ReDim ZInt(CabezaBIL.NCOLS, CabezaBIL.NROWS)
        fsBIL.Position = 0

        For IRow = 1 To CabezaBIL.NROWS
            For jcol = 1 To CabezaBIL.NCOLS
                ZInt(jcol, IRow) = myReader.ReadInt32
            Next
        Next

    End Sub

    Private Sub LeeMallaShort()

        Dim jcol As Integer
        Dim IRow As Integer
        Dim myReader As New System.IO.BinaryReader(fsBIL)

        If CabezaBIL.BYTEORDER = "M" Then Throw New Exception("Not prepared to read BigEndian order")
        ReDim ZShort(CabezaBIL.NCOLS, CabezaBIL.NROWS)
        fsBIL.Position = 0

        For IRow = 1 To CabezaBIL.NROWS
            For jcol = 1 To CabezaBIL.NCOLS
                ZShort(jcol, IRow) = myReader.ReadInt16
            Next
        Next

    End Sub

    Private Sub LeeMallaByte()

        Dim jcol As Integer
        Dim IRow As Integer
        Dim myReader As New System.IO.BinaryReader(fsBIL)

        ReDim ZByte(CabezaBIL.NCOLS, CabezaBIL.NROWS)
        fsBIL.Position = 0

        For IRow = 1 To CabezaBIL.NROWS
            For jcol = 1 To CabezaBIL.NCOLS
                ZByte(jcol, IRow) = myReader.ReadByte
            Next
        Next

    End Sub

    Public Sub AddToPoint(ByVal Icol As Integer, ByVal JRow As Integer, ByVal Valor As Object)

        ' it will add the object value of the point Icol, JRow in memory.
        ' Caller is responsible for figuring out the point icol, jrow related to
        ' lower left corner of matrix

        Select Case CabezaBIL.NBITS
            ' Byte, Short and Integer additions are overflow checked, so a sum past the type's
            ' range throws rather than wrapping.
            Case 8 : ZByte(Icol, JRow) += CByte(Valor)
            Case 16 : ZShort(Icol, JRow) += CShort(Valor)
            Case 32 : ZInt(Icol, JRow) += CInt(Valor)
        End Select

    End Sub

    ''' <summary>
    ''' Returns the boxed cell value. The caller must have loaded it first, through LeeMalla or
    ''' PutPoint.
    ''' </summary>
    Public Function GetPoint(ByVal ICol As Integer, ByVal JRow As Integer) As Object

        ' Reads the icol, jrow point from memory, returning the integer value
        ' Caller is responsible for figuring out the point icol, jrow related to
        ' lower left corner of matrix

        Select Case CabezaBIL.NBITS
            Case 8 : Return ZByte(ICol, JRow)
            Case 16 : Return ZShort(ICol, JRow)
            Case 32 : Return ZInt(ICol, JRow)
        End Select
        ' Reached only when NBITS is not 8, 16 or 32.
        Return Nothing

    End Function

    Public Function GetPointRandom(ByVal ICol As Integer, ByVal JRow As Integer) As Object

        ' returns value of the point:
        ' caller has to calculate where the icol and jrow integer corresponds to
        ' based on the lower left corner point
        '
        ' This does a random reading, so it can be used when data has not been loaded directly
        ' en masse to the data structure.  On the other hand, it returns a single point and needs
        ' to be reinitializated everytime, that it is, it calculates binary reader stream

        If OpenMode <> OpenMode.Input Then Throw New Exception("Trying to read from a BIL file that has not been opened")
        ' Out of range indices return a message string instead of a number, so callers must check
        ' the type. Only the upper bounds are tested.
        If ICol > CabezaBIL.NCOLS Or JRow > CabezaBIL.NROWS Then Return "Given point is out of bounds"

        ' Only "I" is accepted here, so an empty BYTEORDER is refused too.
        If CabezaBIL.BYTEORDER <> "I" Then Throw New Exception("Not prepared to read BigEndian order")
        Dim myReader As New System.IO.BinaryReader(fsBIL)
        Dim Valor As Object = New Object
        Dim PosPointer As Integer
        Dim NumBytes As Integer

        ' 1-based cell number in file order. For example, NCOLS = 100, ICol = 3, JRow = 2 give
        ' cell 103; at 16 bits the byte offset is (103 - 1) * 2 = 204.
        PosPointer = (JRow - 1) * CabezaBIL.NCOLS + ICol
        NumBytes = (PosPointer - 1) * (CabezaBIL.NBITS \ 8)

        fsBIL.Position = NumBytes
        Select Case CabezaBIL.NBITS
            Case 8 : Valor = myReader.ReadByte
            Case 16 : Valor = myReader.ReadInt16
            Case 32 : Valor = myReader.ReadInt32
        End Select

        Return Valor

    End Function

    ''' <summary>
    ''' Returns -100000 for points outside the grid. Closest and LowerBounds return a single cell.
    ''' BiCuadratic blends the four cells around the point.
    ''' </summary>
    Public Function GetZ(ByVal X As Double, ByVal Y As Double, ByVal Tipo As TipoInterpolacion) As Double

        Dim Buffer As Double
        Dim indices As Point = SacaIndices(X, Y, Tipo)

        ' SacaIndices signals an outside point with (0, 0). Indices inside are always 1 or more.
        If indices.X = 0 Or indices.Y = 0 Then Return -100000D

        Select Case Tipo

            Case TipoInterpolacion.Closest, TipoInterpolacion.LowerBounds
                Buffer = CDbl(GetPoint(indices.X, indices.Y))

            Case TipoInterpolacion.BiCuadratic

                Dim Ptt1 As Point, Ptt2 As Point, Ptt3 As Point
                Dim v1 As Double, v2 As Double, v3 As Double, v4 As Double
                Dim tt As Double, uu As Double, dtt As Double, duu As Double, utt As Double
                Dim f1 As Double, f2 As Double, f3 As Double, f4 As Double
                Dim dtduu As Double, uttduu As Double, dttuuu As Double, uttuuu As Double

                ' Map coordinate of the base cell, which is the corner the weights are measured
                ' from.
                Dim xo As Double = CabezaBLW.X0 + (indices.X - 1) * CabezaBLW.DX
                Dim YO As Double = CabezaBLW.Y0 + (indices.Y - 1) * CabezaBLW.DY

                ' Fractions of a cell from the base cell: 0 at the base, 1 at the next column or
                ' row.
                tt = (X - xo) / CabezaBLW.DX
                uu = (Y - YO) / CabezaBLW.DY

                dtt = 1.0 - tt
                duu = 1.0 - uu

                Ptt1.X = indices.X + 1
                Ptt1.Y = indices.Y

                Ptt2.X = indices.X + 1
                Ptt2.Y = indices.Y + 1

                Ptt3.X = indices.X
                Ptt3.Y = indices.Y + 1

                v1 = CDbl(GetPoint(indices.X, indices.Y))
                v2 = CDbl(GetPoint(Ptt1.X, Ptt1.Y))
                v3 = CDbl(GetPoint(Ptt2.X, Ptt2.Y))
                v4 = CDbl(GetPoint(Ptt3.X, Ptt3.Y))

                ' The four weights always sum to 1. For example, tt = 0.25 and uu = 0.5 give
                ' 0.375, 0.125, 0.125 and 0.375.
                dtduu = dtt * duu
                uttduu = tt * duu
                uttuuu = tt * uu
                dttuuu = dtt * uu

                f1 = v1 * dtduu
                f2 = v2 * uttduu
                f3 = v3 * uttuuu
                f4 = v4 * dttuuu

                utt = f1 + f2 + f3 + f4
                Buffer = utt

        End Select

        Return Buffer

    End Function

    Public Sub PutPoint(ByVal Icol As Integer, ByVal Jrow As Integer, ByVal Value As Object)

        ' put value in map

        Select Case CabezaBIL.NBITS
            Case 8 : ZByte(Icol, Jrow) = CByte(Value)
            Case 16 : ZShort(Icol, Jrow) = CShort(Value)
            Case 32 : ZInt(Icol, Jrow) = CInt(Value)
        End Select

    End Sub

    ''' <summary>
    ''' Converts a map coordinate into 1-based (column, row) indices, clamped to the grid. Returns
    ''' (0, 0) when Inside fails.
    ''' </summary>
    Public Function SacaIndices(ByVal X As Double, ByVal Y As Double, ByVal Tipo As TipoInterpolacion) As Point

        Dim Columna As Integer
        Dim Fila As Integer
        Dim DX As Double = CabezaBLW.DX
        Dim DY As Double = CabezaBLW.DY
        Dim X0 As Double = CabezaBLW.X0
        Dim Y0 As Double = CabezaBLW.Y0

        If Me.Inside(X, Y) = False Then
            Return New Point(0, 0)
        End If

        Select Case Tipo

            Case TipoInterpolacion.LowerBounds, TipoInterpolacion.BiCuadratic

                Columna = CInt(VBUtils.Int((X - X0) / DX) + 1)
                Fila = CInt(VBUtils.Int((Y - Y0) / DY) + 1)
                If Columna < 1 Then Columna = 1
                If Fila < 1 Then Fila = 1
                ' Capped at NCOLS - 1 and NROWS - 1 so the +1 neighbours that BiCuadratic reads
                ' stay inside the grid.
                If Columna > CabezaBIL.NCOLS - 1 Then Columna = CabezaBIL.NCOLS - 1
                If Fila > CabezaBIL.NROWS - 1 Then Fila = CabezaBIL.NROWS - 1
                Return New Point(Columna, Fila)

            Case TipoInterpolacion.Closest

                ' CInt rounds to the nearest integer (banker's rounding at .5), giving the nearest
                ' cell rather than the lower one.
                Columna = CInt((X - X0) / DX) + 1
                Fila = CInt((Y - Y0) / DY) + 1
                If Columna < 1 Then Columna = 1
                If Fila < 1 Then Fila = 1
                If Columna > CabezaBIL.NCOLS Then Columna = CabezaBIL.NCOLS
                If Fila > CabezaBIL.NROWS Then Fila = CabezaBIL.NROWS
                Return New Point(Columna, Fila)

        End Select

    End Function

    ''' <summary>
    ''' The bounds run between the first and last cell coordinates, not the outer cell edges.
    ''' </summary>
    Public Function Inside(ByVal X As Double, ByVal Y As Double) As Boolean

        ' condition for the point to be inside the map, only tests for the
        ' lower left corner

        Dim xf As Double = CabezaBLW.X0 + (CabezaBIL.NCOLS - 1) * CabezaBLW.DX
        Dim yf As Double = CabezaBLW.Y0 + (CabezaBIL.NROWS - 1) * CabezaBLW.DY

        ' A product above zero means X lies outside the interval between X0 and xf on either side,
        ' whatever the sign of DX or DY. For example, Y0 = 100, DY = -1 and 11 rows give yf = 90;
        ' Y = 95 gives -25, which is inside.
        If (X - CabezaBLW.X0) * (X - xf) > 0.0 Then Return False
        If (Y - CabezaBLW.Y0) * (Y - yf) > 0.0 Then Return False

        Return True

    End Function

#End Region

End Class
