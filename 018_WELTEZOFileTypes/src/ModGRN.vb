' Holds a regular two-dimensional grid of Z values whose cells live in one of six typed arrays,
' chosen by mvarTipo, while a GridHeader carries the cell counts, X/Y extents, Z range and file
' version. ReadGRNFromFile peeks at the header to pick the Surfer text reader, the Colombia text
' reader or the binary reader. Each reader rereads the header, sets the cell type, calls
' ResizeGrid and fills the cells, mostly through SetZValue, which also widens the header's Z
' range. WriteToFile passes through WriteNextGRN to WriteBinary or WriteAscii, which write rows
' with X varying fastest; GetZValueFromBinary relies on that same order to seek single values in
' the file named by mvarArchivo. Arrays are sized (Nx, Ny) and used from index 1, so the header
' and type must be set before ResizeGrid and before any cell is stored.
Imports Crisis.Geometry
Imports System.Drawing
Imports System.IO
Imports WELTEZO.FileTypes.GridUtils

''' <summary>
''' Grilla 2D regular para almacenamientos arbitrarios.
''' </summary>
''' <remarks>Hasta la versión 1.2.0 se llamó clsVariableGrilla.
''' Todas las demás son especializaciones incluidas dentro de ésta.</remarks>
<System.CLSCompliant(True)> <System.Serializable()>
Public Class ModGRN

#Region "Atributos"
    ''' <summary>
    ''' Selects which of the six arrays holds the data; ResizeGrid allocates only that one and
    ''' leaves the others empty. While it is TipoVacio, GetZ returns Nothing and ResizeGrid
    ''' allocates nothing.
    ''' </summary>
    Dim mvarTipo As Enumeraciones.TipoVariable = Enumeraciones.TipoVariable.TipoVacio
    ''' <summary>
    ''' Friend so that ChangeVariableType can set the version on the header of the new instance it
    ''' builds.
    ''' </summary>
    Friend mvarHeader As GridHeader

    ''' <summary>
    ''' Path of the last file read or written. GetZValueFromBinary reopens this path on every call,
    ''' so it must name a file whose layout matches the current header and type.
    ''' </summary>
    Private mvarArchivo As String

    ''' <summary>
    ''' Each array is dimensioned (Nx, Ny), which gives bounds 0..Nx and 0..Ny; every loop in the
    ''' class starts at 1, so row 0 and column 0 are never used.
    ''' </summary>
    Private ZByte(,) As Byte
    Private ZShort(,) As Short
    Private ZInteger(,) As Int32
    Private ZSingle(,) As Single
    Private ZDouble(,) As Double
    Private ZLong(,) As Int64

#End Region

    ''' <summary>
    ''' Raised once per grid row while reading or writing, with the percentage j / Ny * 100, and
    ''' then once more with 100 at the end.
    ''' </summary>
    Public Event Avance(ByVal mensaje As String, ByVal porcAvance As Double)

    ''' <summary>
    ''' Builds a new header and derives its version from the type, so TipoShort gets GRNShort and
    ''' TipoSingle gets Surfer6Binario. It then allocates a zero-filled array of newNx by newNy.
    ''' </summary>
    Public Sub New(ByVal newType As Enumeraciones.TipoVariable, ByVal newNx As Short, ByVal newNy As Short, ByVal newXlo As Double, ByVal newXhi As Double, ByVal newYlo As Double, ByVal newYhi As Double, ByVal newZlo As Double, ByVal newZhi As Double)
        mvarHeader = New GridHeader(newNx, newNy, newXlo, newXhi, newYlo, newYhi, newZlo, newZhi)
        mvarTipo = newType
        mvarHeader.mvarVersion = TipoToVersion(newType)
        ResizeGrid()
    End Sub

    ''' <summary>
    ''' Does not call ResizeGrid, so no array exists until a reader or an explicit ResizeGrid runs
    ''' after the header is set.
    ''' </summary>
    Public Sub New(ByVal newType As Enumeraciones.TipoVariable)
        mvarHeader = New GridHeader
        mvarTipo = newType
        mvarHeader.mvarVersion = TipoToVersion(newType)
    End Sub

    ''' <summary>
    ''' Works on a SuperClon of the given header rather than the caller's object. Its version is
    ''' then overwritten to match newTipo, and the array is allocated from the copied Nx and Ny.
    ''' </summary>
    Public Sub New(ByVal newTipo As Enumeraciones.TipoVariable, ByVal header As GridHeader)
        mvarHeader = header.SuperClon
        mvarTipo = newTipo
        mvarHeader.mvarVersion = TipoToVersion(newTipo)
        ResizeGrid()
    End Sub

    ''' <summary>
    ''' ReDim to (-1, -1) leaves zero-length arrays instead of Nothing. With the type back at
    ''' TipoVacio, GetZ returns Nothing for every index.
    ''' </summary>
    Public Sub Clear()
        mvarHeader = New GridHeader
        mvarArchivo = ""
        mvarTipo = Enumeraciones.TipoVariable.TipoVacio
        ReDim ZByte(-1, -1)
        ReDim ZShort(-1, -1)
        ReDim ZInteger(-1, -1)
        ReDim ZSingle(-1, -1)
        ReDim ZDouble(-1, -1)
        ReDim ZLong(-1, -1)
    End Sub

#Region "SUBS "
    ''' <summary>
    ''' Only the header is replaced. The arrays keep their old size, so call ResizeGrid after a
    ''' change in Nx or Ny before storing cells.
    ''' </summary>
    Public Sub SetGridHeader(ByVal newGridHeader As GridHeader)
        mvarHeader = newGridHeader.SuperClon
    End Sub

    ''' <summary>
    ''' Multiplies every cell of the active array in place. The product is a Double, so storing it
    ''' in an integer array rounds it: a Byte cell of 3 scaled by 0.5 gives 1.5, which is stored as
    ''' 2 (VB rounds halves to even). Zlo and Zhi in the header are not changed.
    ''' </summary>
    Public Sub Escala(ByVal factor As Double)
        If factor = 1 Then Return
        Try
            Select Case mvarTipo
                Case Enumeraciones.TipoVariable.TipoByte
                    Dim bmax As Byte = Zhi * factor
                    Dim bmin As Byte = Zlo * factor
                    For i As Integer = 1 To Nx
                        For j As Integer = 1 To Ny
                            ZByte(i, j) = ZByte(i, j) * factor
                        Next
                    Next
                Case Enumeraciones.TipoVariable.TipoShort
                    Dim bmax As Short = Zhi * factor
                    Dim bmin As Short = Zlo * factor
                    For i As Integer = 1 To Nx
                        For j As Integer = 1 To Ny
                            ZShort(i, j) = ZShort(i, j) * factor
                        Next
                    Next
                Case Enumeraciones.TipoVariable.TipoInteger
                    Dim bmax As Int32 = Zhi * factor
                    Dim bmin As Int32 = Zlo * factor
                    For i As Integer = 1 To Nx
                        For j As Integer = 1 To Ny
                            ZInteger(i, j) = ZInteger(i, j) * factor
                        Next
                    Next
                Case Enumeraciones.TipoVariable.TipoLong
                    Dim bmax As Int64 = Zhi * factor
                    Dim bmin As Int64 = Zlo * factor
                    For i As Integer = 1 To Nx
                        For j As Integer = 1 To Ny
                            ZLong(i, j) = ZLong(i, j) * factor
                        Next
                    Next
                Case Enumeraciones.TipoVariable.TipoSingle
                    Dim bmax As Single = Zhi * factor
                    Dim bmin As Single = Zlo * factor
                    For i As Integer = 1 To Nx
                        For j As Integer = 1 To Ny
                            ZSingle(i, j) = ZSingle(i, j) * factor
                        Next
                    Next
                Case Enumeraciones.TipoVariable.TipoDouble
                    Dim bmax As Double = Zhi * factor
                    Dim bmin As Double = Zlo * factor
                    For i As Integer = 1 To Nx
                        For j As Integer = 1 To Ny
                            ZDouble(i, j) = ZDouble(i, j) * factor
                        Next
                    Next
            End Select
        Catch ex As Exception
            ' An overflow in any type conversion above ends up here; the original exception is not
            ' passed on.
            Throw New Exception("Scaling of modGRN failed")
        End Try
    End Sub

    ''' <summary>
    ''' Abre el archivo y lee la versión y los datos del encabezado junto con el tipo de datos y los coloca en la instancia del
    ''' modGRN.
    ''' </summary>
    ''' <param name="Archivo">Nombre del archivo a leer</param>
    ''' <returns>'' Si todo sale bien, de lo contrario una descripción del error</returns>
    Public Function ReadValidateHeaderFromFile(ByVal Archivo As String) As String
        ' Errors come back as message strings instead of exceptions, and an empty string means
        ' success.
        If Archivo = "" Then
            Return "El nombre del archivo GRN es nulo"
        ElseIf Not File.Exists(Archivo) Then
            Return "No existe el archivo GRN" + Archivo
        Else
            Dim fs As New FileStream(Archivo, IO.FileMode.Open, IO.FileAccess.Read)
            Try
                ' Only the header is read. The cell arrays and mvarTipo stay as they were, so the
                ' grid may no longer match its arrays until a full read.
                mvarHeader = GridHeader.Read(fs)
                ' A header with an unrecognised version comes back from GridHeader.Read as
                ' Nothing, and that case is reported as its own message.
                If mvarHeader Is Nothing Then
                    Return "No se reconoce la versión del encabezado del archivo " & Archivo
                Else
                    mvarArchivo = Archivo
                    Return ""
                End If
            Catch ex As Exception
                Return "Error abriendo archivo GRN: " + ex.Message
            Finally
                ' The Finally also runs after the Returns inside the Try, so the stream is closed
                ' on every path that opened it.
                If Not IsNothing(fs) Then fs.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Lee un archivo GRN, en ASCII o en Binario soportado
    ''' </summary>
    ''' <param name="Arch"></param>
    ''' <returns></returns>
    ''' <remarks>El modelo modGRN tratará de asignar la misma versión que el archivo. Si la versión no se puede leer o es 
    ''' Surfer7Binario, el valor interno en el header del archivo se establecerá en Surfer6Binario, siempre que la Z-máxima
    ''' y Z-minima se puedan leer bien.
    ''' El formato GriUtils.VersionesGRNsoportadas.Colombia se considera una especialización de GriUtils.VersionesGRNsoportadas.Surfer6ASCII
    ''' </remarks>
    Public Function ReadGRNFromFile(ByVal Arch As String) As String
        If Arch = "" Then Return "El nombre del archivo GRN está en blanco"
        If Not File.Exists(Arch) Then Return "No existe el archivo " & Arch
        ' FileShare.Read lets other readers open the same file while this one reads it.
        Dim fs As New FileStream(Arch, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        ' This read happens outside the Try, so any exception it raises reaches the caller instead
        ' of being turned into a returned message.
        Dim tempHeader As GridHeader = GridHeader.Read(fs)
        ' Rewinds to the start, because each reader below reads the header again from the
        ' beginning.
        fs.Position = 0
        Try
            Select Case tempHeader.Version
                Case VersionesGRNSoportadas.Surfer6ASCII
                    readGRNASCIIFile(fs)
                Case VersionesGRNSoportadas.Colombia
                    readColASCIIFile(fs)
                Case VersionesGRNSoportadas.NoSoportada
                    Return "Formato no soportado"
                ' Every other recognised version, the typed binaries and both Surfer binaries,
                ' goes to the binary reader.
                Case Else
                    ReadNextBinaryGRN(fs)
            End Select
            mvarArchivo = Arch
            Return ""
        Catch ex As Exception ' Por si falla al convertir algún dato, o que el binario no coincida con el encabezado
            ' Catches conversion failures in the text readers and reads past the end when a binary
            ' body is shorter than its header promises.
            Return "Error abriendo archivo GRN: " + ex.Message
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads one header and one grid body from the current stream position, so several grids stored
    ''' back to back can be read with repeated calls. The body is Nx*Ny values, written row by row
    ''' with X varying fastest.
    ''' </summary>
    Public Sub ReadNextBinaryGRN(ByVal fs As IO.FileStream)
        Dim br As New IO.BinaryReader(fs)
        Dim i As Integer, j As Integer

        mvarHeader = GridHeader.Read(fs)

        Select Case mvarHeader.Version
            Case VersionesGRNSoportadas.Surfer7Binario
                ' For Surfer 7 binaries, the cell type is taken from a field of the header itself
                ' rather than from the version.
                mvarTipo = mvarHeader.mvarSizeSurfer7
            Case VersionesGRNSoportadas.GRNByte
                mvarTipo = Enumeraciones.TipoVariable.TipoByte
            Case VersionesGRNSoportadas.GRNDouble
                mvarTipo = Enumeraciones.TipoVariable.TipoDouble
            Case VersionesGRNSoportadas.GRNInteger
                mvarTipo = Enumeraciones.TipoVariable.TipoInteger
            Case VersionesGRNSoportadas.GRNLong
                mvarTipo = Enumeraciones.TipoVariable.TipoLong
            Case VersionesGRNSoportadas.GRNShort
                mvarTipo = Enumeraciones.TipoVariable.TipoShort
            Case VersionesGRNSoportadas.Surfer6Binario
                mvarTipo = Enumeraciones.TipoVariable.TipoSingle
        End Select
        ' Runs only after the type is known, so that the right array gets allocated at the
        ' header's Nx by Ny.
        ResizeGrid()

        Select Case mvarTipo
            Case Enumeraciones.TipoVariable.TipoByte
                For j = 1 To Ny
                    For i = 1 To Nx
                        ' SetZValue also widens Zlo/Zhi. Those values start from the header just
                        ' read, so the range moves only if a cell lies outside the one stored in
                        ' the file.
                        SetZValue(i, j, br.ReadByte)
                    Next
                    RaiseEvent Avance("Reading file", j / Ny * 100)
                Next
            Case Enumeraciones.TipoVariable.TipoDouble
                For j = 1 To Ny
                    For i = 1 To Nx
                        SetZValue(i, j, br.ReadDouble)
                    Next
                    RaiseEvent Avance("Reading file", j / Ny * 100)
                Next
            Case Enumeraciones.TipoVariable.TipoInteger
                For j = 1 To Ny
                    For i = 1 To Nx
                        ' Int32 cells are stored directly, without SetZValue, so they leave the
                        ' header's Z range exactly as it was read.
                        ZInteger(i, j) = br.ReadInt32
                    Next
                    RaiseEvent Avance("Reading file", j / Ny * 100)
                Next
            Case Enumeraciones.TipoVariable.TipoLong
                For j = 1 To Ny
                    For i = 1 To Nx
                        SetZValue(i, j, br.ReadInt64)
                    Next
                    RaiseEvent Avance("Reading file", j / Ny * 100)
                Next
            Case Enumeraciones.TipoVariable.TipoShort
                For j = 1 To Ny
                    For i = 1 To Nx
                        SetZValue(i, j, br.ReadInt16)
                    Next
                    RaiseEvent Avance("Reading file", j / Ny * 100)
                Next
            Case Enumeraciones.TipoVariable.TipoSingle
                For j = 1 To Ny
                    For i = 1 To Nx
                        SetZValue(i, j, br.ReadSingle)
                    Next
                    RaiseEvent Avance("Reading file", j / Ny * 100)
                Next
        End Select
        RaiseEvent Avance("File read", 100)
    End Sub

    Public Sub WriteToFile(ByVal ArchGRD As String, Optional ByVal format As VersionesGRNSoportadas = VersionesGRNSoportadas.Surfer6Binario)
        ' Any existing file is deleted before a new one is created.
        If File.Exists(ArchGRD) Then File.Delete(ArchGRD)
        Dim fs As New FileStream(ArchGRD, FileMode.Create, FileAccess.Write)
        fs.Position = 0
        WriteNextGRN(fs, format)
        ' Records the path so that GetZValueFromBinary can later seek values in this file.
        mvarArchivo = ArchGRD
        fs.Close()
    End Sub

    ''' <summary>
    ''' Writes at the stream's current position and does not close it, so callers can append several
    ''' grids to one stream. ReadNextBinaryGRN can read them back the same way.
    ''' </summary>
    Public Sub WriteNextGRN(ByVal fs As IO.FileStream, ByVal format As VersionesGRNSoportadas)
        ' The format chooses only between the binary and the text writer. The cells are always
        ' written in the current Tipo, and a binary header takes the version of that Tipo.
        Select Case format
            Case VersionesGRNSoportadas.GRNByte, _
                VersionesGRNSoportadas.GRNDouble, _
                VersionesGRNSoportadas.GRNInteger, _
                VersionesGRNSoportadas.GRNLong, _
                VersionesGRNSoportadas.GRNShort, _
                VersionesGRNSoportadas.Surfer6Binario, _
                VersionesGRNSoportadas.GridV4x, _
                VersionesGRNSoportadas.GRN_AMENativo_v2
                WriteBinary(fs)
            Case VersionesGRNSoportadas.Surfer6ASCII
                WriteAscii(fs)
            ' No writer exists for Surfer7Binario, Colombia, NoSoportada or the AME headers.
            Case Else
                ' Callers receive an InvalidCastException for a format that has no writer.
                Throw New InvalidCastException("No hay función de escritura para tipo " & format.ToString)
        End Select
    End Sub

    Public Function GetZ(ByVal I As Integer, ByVal J As Integer) As Object
        If I <= 0 Or I > Nx Then Return Nothing
        If J <= 0 Or J > Ny Then Return Nothing
        Select Case mvarTipo
            Case Enumeraciones.TipoVariable.TipoByte : Return ZByte(I, J)
            Case Enumeraciones.TipoVariable.TipoDouble : Return ZDouble(I, J)
            Case Enumeraciones.TipoVariable.TipoInteger : Return ZInteger(I, J)
            Case Enumeraciones.TipoVariable.TipoLong : Return ZLong(I, J)
            Case Enumeraciones.TipoVariable.TipoShort : Return ZShort(I, J)
            Case Enumeraciones.TipoVariable.TipoSingle : Return ZSingle(I, J)
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Each Metodo other than the three handled below falls through, and the function returns 0.
    ''' </summary>
    Public Function GetZValue(ByVal Punto As PointType, ByVal Metodo As TipoInterpolacion) As Double
        Select Case Metodo
            Case TipoInterpolacion.LowerBounds, TipoInterpolacion.Nearest
                Dim indices As Point = mvarHeader.SacaIndices(Punto, Metodo)
                ' An index that lands outside the grid makes GetZ return Nothing, which converts
                ' to 0 here.
                Return GetZ(indices.X, indices.Y)

            Case TipoInterpolacion.BiCuadratic
                Dim Id, Jd, d1, d2, d3, d4 As Double, I0, J0 As Integer
                ' Maps X to a fractional column index, with 1 at Xlo and Nx at Xhi. For example,
                ' with Nx=11, Xlo=0, Xhi=100 and x=37, Id = 1 + 37*10/100 = 4.7, so I0=4, d2=0.7
                ' and d1=0.3.
                Id = 1 + (Punto.x - Xlo) * (Nx - 1) / (Xhi - Xlo)
                ' The clamp to Nx-1 keeps I0+1 inside the grid. At x=Xhi, Id=11 becomes I0=10 with
                ' d2=1, so all the weight falls on column 11.
                I0 = Math.Min(CInt(Int(Id)), Nx - 1)
                d2 = Id - I0
                d1 = 1 - d2
                Jd = 1 + (Punto.y - Ylo) * (Ny - 1) / (Yhi - Ylo)
                J0 = Math.Min(CInt(Int(Jd)), Ny - 1)
                d3 = Jd - J0
                d4 = 1 - d3
                Dim z11 As Double = GetZ(I0, J0)
                Dim z21 As Double = GetZ(I0 + 1, J0)
                Dim z22 As Double = GetZ(I0 + 1, J0 + 1)
                Dim z12 As Double = GetZ(I0, J0 + 1)
                ' Weights each of the four surrounding cells by the product of its distances along
                ' X and Y; the four weights add up to 1. A point outside the extents gives indices
                ' outside the grid, and those cells count as 0.
                Return d1 * d4 * z11 + d4 * d2 * z21 + d3 * d2 * z22 + d1 * d3 * z12

        End Select
    End Function

    ''' <summary>
    ''' Reads the needed cells straight from the saved file instead of the arrays. It therefore
    ''' needs mvarArchivo set and the current header and type to describe that file, and it opens
    ''' and closes the file on every call.
    ''' </summary>
    Public Function GetZValueFromBinary(ByVal Punto As PointType, ByVal Metodo As TipoInterpolacion) As Double
        'Busca los valores de Z en el layer que contienen al punto 
        Select Case (mvarHeader.Version)
            Case VersionesGRNSoportadas.Surfer6ASCII, VersionesGRNSoportadas.Colombia, VersionesGRNSoportadas.NoSoportada
                Throw New Exception("Lectura binaria no implementada para este tipo de archivo: " & mvarHeader.Version().ToString)
            Case Else
                ' NumBytes returns 0 for TipoVacio, which would make every offset below equal to
                ' the header length.
                Dim bytesPorDato As Integer = NumBytes(mvarTipo)
                Dim z11, z12, z22, z21 As Double

                Dim fs As New FileStream(mvarArchivo, IO.FileMode.Open, IO.FileAccess.Read)

                Dim indices As Point = mvarHeader.SacaIndices(Punto, Metodo)
                ' This is a 1-based byte number in a file laid out row by row, X fastest. For
                ' example, with a 56-byte header, Single cells (4 bytes), Nx=10, X=3 and Y=2: 1 +
                ' 56 + 4*((2-1)*10 + 2) = 105. The stream position used below is then 104.
                Dim byteIndex As Long = 1 + mvarHeader.HeaderLength + bytesPorDato * ((indices.Y - 1) * Nx + (indices.X - 1))
                Dim br As New System.IO.BinaryReader(fs)
                ' Calcula los índices en el archivo binario, que es de a un grid por vez, en sentido X
                Select Case Metodo
                    Case TipoInterpolacion.LowerBounds, TipoInterpolacion.Nearest
                        fs.Position = byteIndex - 1
                        Select Case Tipo
                            Case Enumeraciones.TipoVariable.TipoByte : GetZValueFromBinary = br.ReadByte
                            Case Enumeraciones.TipoVariable.TipoDouble : GetZValueFromBinary = br.ReadDouble
                            Case Enumeraciones.TipoVariable.TipoInteger : GetZValueFromBinary = br.ReadInt32
                            Case Enumeraciones.TipoVariable.TipoLong : GetZValueFromBinary = br.ReadInt64
                            Case Enumeraciones.TipoVariable.TipoShort : GetZValueFromBinary = br.ReadInt16
                            Case Enumeraciones.TipoVariable.TipoSingle : GetZValueFromBinary = br.ReadSingle
                        End Select

                    Case TipoInterpolacion.BiCuadratic
                        ' The four positions are the cell itself, the next cell in X (one value
                        ' on), the next row (Nx values on) and the diagonal (Nx+1 values on). They
                        ' are passed to Interpola in that order: this cell, X neighbour, diagonal,
                        ' Y neighbour.
                        Dim index11 As Long = byteIndex - 1
                        Dim index12 As Long = byteIndex + bytesPorDato - 1
                        Dim index22 As Long = byteIndex + (Nx + 1) * bytesPorDato - 1
                        Dim index21 As Long = byteIndex + (Nx) * bytesPorDato - 1
                        Select Case Tipo
                            Case Enumeraciones.TipoVariable.TipoByte
                                fs.Position = index11 : z11 = br.ReadByte
                                fs.Position = index12 : z12 = br.ReadByte
                                fs.Position = index22 : z22 = br.ReadByte
                                fs.Position = index21 : z21 = br.ReadByte
                            Case Enumeraciones.TipoVariable.TipoDouble
                                fs.Position = index11 : z11 = br.ReadDouble
                                fs.Position = index12 : z12 = br.ReadDouble
                                fs.Position = index22 : z22 = br.ReadDouble
                                fs.Position = index21 : z21 = br.ReadDouble
                            Case Enumeraciones.TipoVariable.TipoInteger
                                fs.Position = index11 : z11 = br.ReadInt32
                                fs.Position = index12 : z12 = br.ReadInt32
                                fs.Position = index22 : z22 = br.ReadInt32
                                fs.Position = index21 : z21 = br.ReadInt32
                            Case Enumeraciones.TipoVariable.TipoLong
                                fs.Position = index11 : z11 = br.ReadInt64
                                fs.Position = index12 : z12 = br.ReadInt64
                                fs.Position = index22 : z22 = br.ReadInt64
                                fs.Position = index21 : z21 = br.ReadInt64
                            Case Enumeraciones.TipoVariable.TipoShort
                                fs.Position = index11 : z11 = br.ReadInt16
                                fs.Position = index12 : z12 = br.ReadInt16
                                fs.Position = index22 : z22 = br.ReadInt16
                                fs.Position = index21 : z21 = br.ReadInt16
                            Case Enumeraciones.TipoVariable.TipoSingle
                                fs.Position = index11 : z11 = br.ReadSingle
                                fs.Position = index12 : z12 = br.ReadSingle
                                fs.Position = index22 : z22 = br.ReadSingle
                                fs.Position = index21 : z21 = br.ReadSingle
                        End Select
                        ' Uses Interpola, which measures the point's offset from the lower cell in
                        ' cell sizes, rather than the extent-based formula used by GetZValue.
                        GetZValueFromBinary = Interpola(Punto, indices, z11, z12, z22, z21)
                End Select
                ' Closing the stream first and the reader afterwards releases both.
                fs.Close()
                br.Close()
        End Select
    End Function

    ''' <summary>
    ''' Converts Value to the active type with VB's conversions, which round halves to even (for
    ''' example, 2.5 becomes 2 as a Short) and throw OverflowException when the value is out of
    ''' range. The array must already be allocated.
    ''' </summary>
    Public Sub SetZValue(ByVal I As Integer, ByVal j As Integer, ByVal Value As Object)
        ' With TipoVacio nothing is stored and valor stays 0, so the Z range below is still
        ' widened to include 0.
        Dim valor As Object = 0
        Select Case mvarTipo
            Case Enumeraciones.TipoVariable.TipoByte
                valor = CByte(Value)
                ZByte(I, j) = CByte(Value)
            Case Enumeraciones.TipoVariable.TipoDouble
                valor = CDbl(Value)
                ZDouble(I, j) = CDbl(Value)
            Case Enumeraciones.TipoVariable.TipoInteger
                valor = CInt(Value)
                ZInteger(I, j) = CInt(Value)
            Case Enumeraciones.TipoVariable.TipoLong
                valor = CLng(Value)
                ZLong(I, j) = CLng(Value)
            Case Enumeraciones.TipoVariable.TipoShort
                valor = CShort(Value)
                ZShort(I, j) = CShort(Value)
            Case Enumeraciones.TipoVariable.TipoSingle
                valor = CSng(Value)
                ZSingle(I, j) = CSng(Value)
        End Select
        ' The range can only grow. With Zlo=5 and Zhi=10, storing 12 gives Zhi=12 and leaves Zlo
        ' at 5. To rebuild the range from the cells, first reset it outside the data, as
        ' ChangeVariableType does with ±1E+20.
        mvarHeader.SetZlo(Math.Min(Zlo, CDbl(valor)))
        mvarHeader.SetZhi(Math.Max(Zhi, CDbl(valor)))
    End Sub

    ''' <summary>
    ''' Discards every stored value. Only the array of the current type is reallocated, zero-filled,
    ''' at (Nx, Ny), so the type and header must be final before this call.
    ''' </summary>
    Public Sub ResizeGrid()
        ReDim ZByte(-1, -1)
        ReDim ZShort(-1, -1)
        ReDim ZInteger(-1, -1)
        ReDim ZSingle(-1, -1)
        ReDim ZDouble(-1, -1)
        ReDim ZLong(-1, -1)
        Select Case Tipo
            Case Enumeraciones.TipoVariable.TipoByte : ReDim ZByte(Nx, Ny)
            Case Enumeraciones.TipoVariable.TipoDouble : ReDim ZDouble(Nx, Ny)
            Case Enumeraciones.TipoVariable.TipoInteger : ReDim ZInteger(Nx, Ny)
            Case Enumeraciones.TipoVariable.TipoLong : ReDim ZLong(Nx, Ny)
            Case Enumeraciones.TipoVariable.TipoShort : ReDim ZShort(Nx, Ny)
            Case Enumeraciones.TipoVariable.TipoSingle : ReDim ZSingle(Nx, Ny)
        End Select
    End Sub

    ''' <summary>
    ''' Changes only the path used by GetZValueFromBinary; no file is read.
    ''' </summary>
    Public Sub SetFile(ByVal Archivo As String)
        mvarArchivo = Archivo
    End Sub

    ''' <summary>
    ''' Only the header's version changes. WriteBinary overwrites it from the cell type before it
    ''' writes.
    ''' </summary>
    Public Sub SetVersion(ByVal newVer As VersionesGRNSoportadas)
        mvarHeader.mvarVersion = newVer
    End Sub

    ''' <summary>
    ''' Sets the header value directly, without checking it against the stored cells.
    ''' </summary>
    Public Sub SetZhi(ByVal newZHi As Double)
        mvarHeader.SetZhi(newZHi)
    End Sub

    Public Sub SetZlo(ByVal newZlo As Double)
        mvarHeader.SetZlo(newZlo)
    End Sub

    ''' <summary>
    ''' This and the helpers below delegate straight to the header, so they reflect whatever header
    ''' is currently assigned.
    ''' </summary>
    Public Function SacaIndices(ByVal Punto As PointType, ByVal Metodo As TipoInterpolacion) As Point
        Return mvarHeader.SacaIndices(Punto, Metodo)
    End Function

    Public Function InsideX(ByVal X As Double) As Boolean
        Return mvarHeader.InsideX(X)
    End Function

    Public Function InsideY(ByVal Y As Double) As Boolean
        Return mvarHeader.InsideY(Y)
    End Function

    Public Function InsideGrid(ByVal Coordinates As PointType) As Boolean
        Return mvarHeader.InsideGrid(Coordinates)
    End Function

    Public Function GetCoordinates(ByVal Icol As Integer, ByVal JRow As Integer) As PointType
        Return mvarHeader.GetCoordinates(Icol, JRow)
    End Function

    ''' <summary>
    ''' Adds up every cell and multiplies the sum by the area of one cell. For a 2 by 2 grid holding
    ''' 1, 2, 3 and 4 with Dx=10 and Dy=5, the result is 10*50 = 500. Blanking values are included,
    ''' and an empty type adds 0s.
    ''' </summary>
    Public Function GetVolumen() As Double
        GetVolumen = 0
        For I As Integer = 1 To Nx
            For j As Integer = 1 To Ny
                GetVolumen += CDbl(GetZ(I, j))
            Next j
        Next I
        Return GetVolumen * Dx * Dy
    End Function

    ''' <summary>
    ''' Turns the zone's corners into LowerBounds indices and scans that inclusive rectangle of
    ''' cells. Values of 1E+38 or more are skipped. If no cell qualifies, zmin stays at 1E+20 and
    ''' zmax at -1E+20, which callers can test for.
    ''' </summary>
    Public Sub MáximosEnZona(ByVal zona As Crisis.Geometry.BoundingBox, ByRef zmin As Double, ByRef zmax As Double)
        Dim esqInfIzq As New PointType(zona.Xmin, zona.Ymin, 0)
        Dim esqSupDer As New PointType(zona.Xmax, zona.Ymax, 0)
        Dim indicesInfIzq As Point = mvarHeader.SacaIndices(esqInfIzq, TipoInterpolacion.LowerBounds)
        Dim indicesSupDer As Point = mvarHeader.SacaIndices(esqSupDer, TipoInterpolacion.LowerBounds)
        zmin = 1.0E+20
        zmax = -1.0E+20
        For i As Integer = indicesInfIzq.X To indicesSupDer.X
            For j As Integer = indicesInfIzq.Y To indicesSupDer.Y
                ' Indices outside the grid make GetZ return Nothing, which becomes 0 here, so such
                ' cells enter the scan as 0.
                Dim vj As Double = GetZ(i, j)
                If vj < 1.0E+38 Then ' suponiendo que a 1e+38 están los blancking values
                    zmin = Math.Min(zmin, vj)
                    zmax = Math.Max(zmax, vj)
                End If
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Devuelve una instancia del modGRN de otro tipo
    ''' cpn idéntico contenidobajo la forma de un ModGRN, replicando los datos de este objeto.
    ''' </summary>
    ''' <param name="newVariableType">Nunvo ModGRN. Se pretende que vaya mejorando la calidad de los datos
    ''' di newVariableType tiene un tamaño más grande.</param>
    ''' <returns>El contenido de esta instancia de ModGRN</returns>
    ''' <remarks> Las conversiones siempre se hacen desde un ModGRN con valores más pequeños a más grandes. P.e.:
    ''' TipoSingle ==&gt; TipoDouble
    ''' TipoInteger ==&gt; TipoDouble
    ''' TipoShort ==&gt; TipoInteger
    ''' etc.
    ''' </remarks>
    Public Function ChangeVariableType(ByVal newVariableType As Enumeraciones.TipoVariable) As ModGRN
        ' For the same type or TipoVacio, the result is this very instance, not a copy, so changes
        ' made through it also affect this grid.
        If newVariableType = mvarTipo Then
            Return Me
        ElseIf newVariableType = Enumeraciones.TipoVariable.TipoVacio Then
            Return Me
        Else
            ' The constructor copies the header, so the new grid has its own geometry object and
            ' an array of the new type.
            Dim newGRN As New ModGRN(newVariableType, mvarHeader)
            ' The range is set outside any real value, so the SetZValue calls below rebuild Zlo
            ' and Zhi from the converted cells alone.
            newGRN.SetZhi(-1.0E+20)
            newGRN.SetZlo(+1.0E+20)
            For i As Integer = 1 To Nx
                For j As Integer = 1 To Ny
                    ' Each value passes through SetZValue's conversion, so a narrower target type
                    ' rounds or overflows. For example, a Single 2.5 copied into a Short becomes
                    ' 2.
                    newGRN.SetZValue(i, j, GetZ(i, j))
                Next
            Next
            newGRN.mvarHeader.mvarVersion = TipoToVersion(newGRN.mvarTipo)
            Return newGRN
        End If
    End Function

    ''' <summary>
    ''' Devuelve una sección transversal entre un punto inicial en coordenadas X,Y y
    ''' hasta más allá del tamaño de la Grilla en la dirección especificada por un ángulo 
    ''' </summary>
    ''' <param name="PuntoInicial">Punto no necesariamente contenido en la grilla</param>
    ''' <param name="AnguloGrados">Dirección en la cual desarrollar la sección transversal</param>
    ''' <param name="N">Cantidad de avances en el pasaje. El dx de los pasos es la mitad del promedio de los dx y los dy de la grilla original</param>
    ''' <returns>Sección coloreada en Z. La sección empieza en el punto especificado siempre que esté adentro de la grilla. 
    ''' Si el punto incial proporcionado está afuera, la función devolverá una cadena vacía</returns>
    Public Function SeccionTransversal(
    ByVal PuntoInicial As PointType,
    ByVal AnguloGrados As Double,
    ByVal N As Integer) As SeccionTransversalOblicua
        Dim res As New SeccionTransversalOblicua
        ' A start point outside the grid gives a section with no points.
        If Not InsideGrid(PuntoInicial) Then Return res
        Dim AnguloRadianes As Double = AnguloGrados / 180 * Math.PI
        ' N divides the step length; it does not fix the number of points. With Dx=10, Dy=20 and
        ' N=5 the step is 3. The number of points depends on how far the line stays inside the
        ' grid.
        Dim paso As Double = 0.5 * (Dx + Dy) / N
        ' An angle of 0 degrees steps along +X and 90 degrees steps along +Y.
        Dim pasoX As New PointType(paso * Math.Cos(AnguloRadianes), paso * Math.Sin(AnguloRadianes), 0)

        Dim punto As New PointType(PuntoInicial)
        punto.z = GetZValue(PuntoInicial, TipoInterpolacion.BiCuadratic)
        res.Agregar(punto)

        Dim punto0 As New PointType(PuntoInicial)
        Dim punto1 As New PointType(PuntoInicial + pasoX)
        ' Each pass samples one more step and stops at the first point that falls outside the
        ' grid, so the section ends at the grid's edge.
        Do
            If InsideGrid(punto1) Then
                punto1.z = GetZValue(punto1, TipoInterpolacion.BiCuadratic)
                res.Agregar(punto1)
            Else
                Return res
            End If
            ' The next point is built from the last accepted one, so positions advance by one step
            ' per pass.
            punto0.IgualaCon(punto1)
            punto1 = punto0 + pasoX
        Loop
    End Function

#End Region

#Region "Properties"

    Public ReadOnly Property Ancho() As Double
        Get
            Return mvarHeader.Ancho
        End Get
    End Property

    Public ReadOnly Property Alto() As Double
        Get
            Return mvarHeader.Alto
        End Get
    End Property

    Public ReadOnly Property Dx() As Double
        Get
            Return mvarHeader.Dx
        End Get
    End Property

    Public ReadOnly Property Dy() As Double
        Get
            Return mvarHeader.Dy
        End Get
    End Property

    ''' <summary>
    ''' Nx and Ny are Short values, which caps a grid at 32767 cells on each side.
    ''' </summary>
    Public ReadOnly Property Nx() As Short
        Get
            Return mvarHeader.Nx
        End Get
    End Property

    Public ReadOnly Property Ny() As Short
        Get
            Return mvarHeader.Ny
        End Get
    End Property

    Public ReadOnly Property Xlo() As Double
        Get
            Return mvarHeader.Xlo
        End Get
    End Property

    Public ReadOnly Property Xhi() As Double
        Get
            Return mvarHeader.Xhi
        End Get
    End Property

    Public ReadOnly Property Ylo() As Double
        Get
            Return mvarHeader.Ylo
        End Get
    End Property

    Public ReadOnly Property Yhi() As Double
        Get
            Return mvarHeader.Yhi
        End Get
    End Property

    Public ReadOnly Property Zlo() As Double
        Get
            Return mvarHeader.Zlo
        End Get
    End Property

    Public ReadOnly Property Zhi() As Double
        Get
            Return mvarHeader.Zhi
        End Get
    End Property

    Public ReadOnly Property Archivo() As String
        Get
            Return mvarArchivo
        End Get
    End Property

    ''' <summary>
    ''' Returns the live header, not a copy, so changes made through it act on this grid directly.
    ''' </summary>
    Public ReadOnly Property MyGridHeader() As GridHeader
        Get
            Return mvarHeader
        End Get
    End Property

    Public ReadOnly Property Tipo() As Enumeraciones.TipoVariable
        Get
            Return mvarTipo
        End Get
    End Property
#End Region

#Region "FUNCIONES SHARED"
    ''' <summary>
    ''' Retorna el tamaño en bytes de un vallor de celda modGRN
    ''' </summary>
    ''' <param name="tipo">Tipo de valor</param>
    ''' <returns>Cantidad de bytes de un cada valor en C</returns>
    ''' <remarks>De acuerdo a la implementación en Windows de .Net, los valores de Integer, 
    ''' Long, Single y Double son los mismos que en lenguaje C. El tamaño de las cadenas, 
    ''' que son de 8 bits, sí difiere: las cadenas .Net son unicode y miden el doble que en
    ''' C.
    ''' </remarks>
    Public Shared Function NumBytes(ByVal tipo As Enumeraciones.TipoVariable) As Integer
        ' The sizes match what BinaryReader and BinaryWriter read and write for each type, and
        ' they set the offsets in GetZValueFromBinary. An unlisted type, such as TipoVacio,
        ' returns 0.
        Select Case tipo
            Case Enumeraciones.TipoVariable.TipoByte : Return 1
            Case Enumeraciones.TipoVariable.TipoDouble : Return 8
            Case Enumeraciones.TipoVariable.TipoInteger : Return 4
            Case Enumeraciones.TipoVariable.TipoLong : Return 8
            Case Enumeraciones.TipoVariable.TipoShort : Return 2
            Case Enumeraciones.TipoVariable.TipoSingle : Return 4
        End Select
    End Function

    ''' <summary>
    ''' Devuelve el encabezado correcto para los archivos GRN admitidos
    ''' </summary>
    ''' <param name="version">El tipo de datos para el que se carga la ID </param>
    ''' <returns>Devuelve un arreglo de bytes con la ID</returns>
    ''' <remarks>Caracteres para indicar: 1: Byte; 2: Short; 3: int32; 5:Double; 6: long; 7: float; D: Double; I: Short (?)
    ''' getVersion lee de vuelta la versión de cada ID.</remarks>
    Public Shared Function getID(ByVal version As VersionesGRNSoportadas) As Byte()
        ' Returns the four-byte identifier that begins a file of each version. The typed binary
        ' versions share their last three bytes and differ only in the first, which getVersion
        ' checks. NoSoportada and unlisted versions get four zero bytes.
        Select Case version
            Case VersionesGRNSoportadas.Colombia : Return System.Text.Encoding.ASCII.GetBytes("NCOL")
            Case VersionesGRNSoportadas.GRNByte : Return New Byte() {1, 83, 66, 66}
            Case VersionesGRNSoportadas.GRNDouble : Return New Byte() {5, 83, 66, 66}
            Case VersionesGRNSoportadas.GRNInteger : Return New Byte() {3, 83, 66, 66}
            Case VersionesGRNSoportadas.GRNLong : Return New Byte() {6, 83, 66, 66}
            Case VersionesGRNSoportadas.GRNShort : Return New Byte() {2, 83, 66, 66}
            Case VersionesGRNSoportadas.NoSoportada : Return New Byte(3) {}
            Case VersionesGRNSoportadas.Surfer6ASCII : Return System.Text.Encoding.ASCII.GetBytes("DSAA")
            Case VersionesGRNSoportadas.Surfer6Binario : Return System.Text.Encoding.ASCII.GetBytes("DSBB")
            Case VersionesGRNSoportadas.Surfer7Binario : Return System.Text.Encoding.ASCII.GetBytes("DSRB")
            Case Else : Return New Byte(3) {}
        End Select
    End Function

    ''' <summary>
    ''' Devuelve el tipo de  lectura del archivo, de acuerdo al primer byte del archivo
    ''' </summary>
    ''' <param name="myID"></param>
    ''' <returns></returns>
    Public Shared Function getVersion(ByVal myID As Byte()) As VersionesGRNSoportadas
        ' Compares the ASCII text from the second byte onward, so "DSAA" and "NCOL" are told apart
        ' by "SAA" and "COL". Only the "SBB" family looks at the first byte, and an unknown first
        ' byte there gives NoSoportada.
        Select Case System.Text.Encoding.ASCII.GetString(myID).Substring(1)
            Case "SAA" : Return VersionesGRNSoportadas.Surfer6ASCII
            Case "SBB"
                Select Case myID(0)
                    Case 1 : Return VersionesGRNSoportadas.GRNByte
                    Case 2 : Return VersionesGRNSoportadas.GRNShort
                    Case 3 : Return VersionesGRNSoportadas.GRNInteger
                    Case 5 : Return VersionesGRNSoportadas.GRNDouble
                    Case 6 : Return VersionesGRNSoportadas.GRNLong
                    Case 68 : Return VersionesGRNSoportadas.Surfer6Binario
                    Case Else : Return VersionesGRNSoportadas.NoSoportada
                End Select
            Case "SRB" : Return VersionesGRNSoportadas.Surfer7Binario
            Case "COL" : Return VersionesGRNSoportadas.Colombia
            Case Else
                Return VersionesGRNSoportadas.NoSoportada
        End Select
    End Function

    Public Shared Function Surfer6HeaderLength() As Integer
        Return 56
    End Function
#End Region

#Region "FUNCIONES PRIVATE"
    ''' <summary>
    ''' Single maps to Surfer6Binario, each other numeric type maps to its own typed binary version,
    ''' and TipoVacio gives NoSoportada. This keeps a written binary header consistent with the cell
    ''' size.
    ''' </summary>
    Friend Shared Function TipoToVersion(ByVal tipo As Enumeraciones.TipoVariable) As VersionesGRNSoportadas
        Select Case tipo
            Case Enumeraciones.TipoVariable.TipoByte : Return VersionesGRNSoportadas.GRNByte
            Case Enumeraciones.TipoVariable.TipoDouble : Return VersionesGRNSoportadas.GRNDouble
            Case Enumeraciones.TipoVariable.TipoInteger : Return VersionesGRNSoportadas.GRNInteger
            Case Enumeraciones.TipoVariable.TipoLong : Return VersionesGRNSoportadas.GRNLong
            Case Enumeraciones.TipoVariable.TipoShort : Return VersionesGRNSoportadas.GRNShort
            Case Enumeraciones.TipoVariable.TipoSingle : Return VersionesGRNSoportadas.Surfer6Binario
            Case Else
                Return VersionesGRNSoportadas.NoSoportada
        End Select
    End Function

    Private Sub ReadHeader(ByVal fs As FileStream)
        mvarHeader = GridHeader.Read(fs)
    End Sub

    Private Sub WriteBinary(ByVal fs As FileStream)
        ' A grid read from a text or Surfer 7 file keeps that version; the binary ID must name
        ' the cell type written below.
        mvarHeader.mvarVersion = TipoToVersion(mvarTipo)
        ' The header is written first, then the cells row by row with X fastest. This is the order
        ' ReadNextBinaryGRN reads and GetZValueFromBinary uses for its offsets.
        mvarHeader.WriteBinary(fs)
        Dim bw As New BinaryWriter(fs)
        Select Case mvarTipo
            Case Enumeraciones.TipoVariable.TipoByte
                For j As Integer = 1 To Ny
                    For i As Integer = 1 To Nx
                        bw.Write(ZByte(i, j))
                    Next i
                    RaiseEvent Avance("Writing file", j / Ny * 100)
                Next j
            Case Enumeraciones.TipoVariable.TipoDouble
                For j As Integer = 1 To Ny
                    For i As Integer = 1 To Nx
                        bw.Write(ZDouble(i, j))
                    Next i
                    RaiseEvent Avance("Writing file", j / Ny * 100)
                Next j
            Case Enumeraciones.TipoVariable.TipoInteger
                For j As Integer = 1 To Ny
                    For i As Integer = 1 To Nx
                        bw.Write(ZInteger(i, j))
                    Next i
                    RaiseEvent Avance("Writing file", j / Ny * 100)
                Next j
            Case Enumeraciones.TipoVariable.TipoLong
                For j As Integer = 1 To Ny
                    For i As Integer = 1 To Nx
                        bw.Write(ZLong(i, j))
                    Next i
                    RaiseEvent Avance("Writing file", j / Ny * 100)
                Next j
            Case Enumeraciones.TipoVariable.TipoShort
                For j As Integer = 1 To Ny
                    For i As Integer = 1 To Nx
                        bw.Write(ZShort(i, j))
                    Next i
                    RaiseEvent Avance("Writing file", j / Ny * 100)
                Next j
            Case Enumeraciones.TipoVariable.TipoSingle
                For j As Integer = 1 To Ny
                    For i As Integer = 1 To Nx
                        bw.Write(ZSingle(i, j))
                    Next i
                    RaiseEvent Avance("Writing file", j / Ny * 100)
                Next j
        End Select
        RaiseEvent Avance("File read", 100)
    End Sub

    Private Sub WriteAscii(ByRef fs As FileStream)
        ' Writes values with their culture-dependent ToString, while the text readers parse them
        ' with Double.Parse. Both use the current culture, so a file round-trips only under
        ' matching settings.
        Dim sw As New StreamWriter(fs)
        mvarHeader.WriteASCII(sw)
        For j As Short = 1 To Ny
            For i As Integer = 1 To Nx
                ' Each cell is converted to Double and followed by two spaces, and each row ends
                ' with a line break.
                sw.Write(CDbl(GetZ(i, j)).ToString & "  ")
            Next i
            RaiseEvent Avance("Writing file", j / Ny * 100)
            sw.WriteLine()
        Next j
        ' The StreamWriter buffers its output and is not closed, since closing it would close the
        ' caller's stream. This flush pushes the text into fs before the caller closes it.
        sw.Flush()
        RaiseEvent Avance("File read", 100)
    End Sub

    Private Sub Swap(ByRef a As Double, ByRef b As Double)
        Dim temp As Double = b
        b = a
        a = temp
    End Sub

    Private Sub Swap(ByRef a As Integer, ByRef b As Integer)
        Dim temp As Integer = b
        b = a
        a = temp
    End Sub

    ''' <summary>
    ''' Reads the grid as a list of points: the column is the point's position, and rows 1, 2 and 3
    ''' hold its x, y and z. For example, section 3 with 10 points per section and point 4 gives
    ''' column (3-1)*10 + 4 = 24.
    ''' </summary>
    Private Function GetValueLinealIJ(ByVal ISeccion As Integer, ByVal JPunto As Integer, ByVal NumPorSeccion As Integer) As PointType
        Dim index As Integer = ((ISeccion - 1) * NumPorSeccion + JPunto)
        Return New PointType(CDbl(GetZ(index, 1)), CDbl(GetZ(index, 2)), CDbl(GetZ(index, 3)))
    End Function

    ''' <summary>
    ''' Same layout as above, but the column is given directly.
    ''' </summary>
    Private Function GetPointFromLinearAME(ByVal index As Integer) As PointType
        Return New PointType(CDbl(GetZ(index, 1)), CDbl(GetZ(index, 2)), CDbl(GetZ(index, 3)))
    End Function

    Private Function GetIndiceLinealIJ(ByVal ISeccion As Integer, ByVal JPunto As Integer, ByVal NumPorSeccion As Integer) As Integer
        Return ((ISeccion - 1) * NumPorSeccion + JPunto)
    End Function

    ''' <summary>
    ''' Measures the point's offset from the lower cell's coordinates in whole cells; with
    ''' coords.x=20, Dx=10 and x=27, fracX is 0.7. The weights then follow the order: this cell, X
    ''' neighbour, diagonal, Y neighbour.
    ''' </summary>
    Private Function Interpola(ByVal Punto As PointType, ByVal Indices As Point, ByVal z1 As Double, ByVal z2 As Double, ByVal z3 As Double, ByVal z4 As Double) As Double
        Dim coords As PointType = mvarHeader.GetCoordinates(Indices.X, Indices.Y)
        Dim fracX As Double = (Punto.x - coords.x) / Dx
        Dim fracY As Double = (Punto.y - coords.y) / Dy
        Return (1 - fracX) * (1 - fracY) * z1 + (1 - fracY) * fracX * z2 + fracY * fracX * z3 + (1 - fracX) * fracY * z4
    End Function

    Private Sub readColASCIIFile(ByVal fs As FileStream)
        Dim posIni As Long = fs.Position
        mvarHeader = GridHeader.Read(fs)
        ' A type already set by an earlier read or constructor is kept. Only an empty grid
        ' defaults to Single.
        If mvarTipo = Enumeraciones.TipoVariable.TipoVacio Then mvarTipo = Enumeraciones.TipoVariable.TipoSingle
        ResizeGrid()
        ' The header reader reads ahead, so the position is restored and the six header lines
        ' are skipped, as in readGRNASCIIFile.
        fs.Position = posIni
        Dim sr As New StreamReader(fs)
        For k As Integer = 1 To 6
            sr.ReadLine()
        Next
        Dim valores() As String
        Dim ivalor As Integer = 0
        For j As Integer = 1 To Ny
            Do
                ' Blank lines before a row are skipped until a line with values appears.
                valores = sr.ReadLine.Split(New Char() {CChar(" ")}, StringSplitOptions.RemoveEmptyEntries)
            Loop While valores.Length = 0
            ivalor = 0
            For i As Integer = 1 To Nx
                ' The first row in the file is stored at row Ny. With Ny=5, the first data row
                ' fills row 5 and the last fills row 1, so the Y index grows upward.
                SetZValue(i, Ny + 1 - j, Double.Parse(valores(ivalor)))
                ivalor += 1
                ' A new line is fetched only when the current one runs out of values before the
                ' row's last column.
                If ivalor = valores.Length Then
                    If i < Nx Then
                        ivalor = 0
                        valores = sr.ReadLine.Split(New Char() {CChar(" ")}, StringSplitOptions.RemoveEmptyEntries)
                    End If
                End If
            Next i
            RaiseEvent Avance("Reading file", j / Ny * 100)
        Next j
        RaiseEvent Avance("File read", 100)
    End Sub

    Private Sub readGRNASCIIFile(ByRef fs As IO.FileStream)
        Dim separadores() As Char = {CChar(" "), CChar(",")}
        Dim posIni As Long = fs.Position
        mvarHeader = GridHeader.Read(fs)
        ' As in the Colombia reader, a type that is already set is kept, and an empty grid
        ' defaults to Single.
        If mvarTipo = Enumeraciones.TipoVariable.TipoVacio Then mvarTipo = Enumeraciones.TipoVariable.TipoSingle
        ResizeGrid()
        ' Rewinds because the header reader reads ahead, then skips the five header lines as plain
        ' text before the values.
        fs.Position = posIni
        Dim sr As New System.IO.StreamReader(fs)
        Dim linea As String = ""
        linea = sr.ReadLine
        linea = sr.ReadLine
        linea = sr.ReadLine
        linea = sr.ReadLine
        linea = sr.ReadLine
        Dim indexI As Integer = 1
        Dim indexJ As Integer = 1
        Dim valores() As String
        ' Values are taken as one stream of tokens, whatever the line breaks. X fills first and
        ' wraps to the next row at Nx. A blank line yields no tokens and is passed over. A value
        ' beyond Nx*Ny goes past the last row and raises an exception, which ReadGRNFromFile
        ' returns as its error message.
        Do
            valores = sr.ReadLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            For index As Integer = 0 To UBound(valores)
                Dim aux As Double = Double.Parse(valores(index))
                SetZValue(indexI, indexJ, aux)
                indexI += 1
                If indexI > Nx Then
                    RaiseEvent Avance("Reading file", indexJ / Ny * 100)
                    indexI = 1
                    indexJ += 1
                End If
            Next
        Loop Until sr.EndOfStream
        RaiseEvent Avance("File read", 100)
    End Sub

#End Region

End Class
