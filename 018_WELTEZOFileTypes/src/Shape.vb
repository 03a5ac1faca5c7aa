' Reads, creates and appends to a shapefile set: three files sharing one base name, holding the
' .shp geometry, the .shx index of record offsets and the .dbf attribute table. Opening reads the
' three headers and checks that the index and the table hold the same record count. It then loads
' the field descriptors and fills a table of .shp offsets for each record, after which LeeRecord
' and its parts load one record into the current-record buffers. Creating writes provisional
' headers, and AddRecord appends records while updating those headers in memory. Close must be
' called to write the final headers and release the streams. On top of this sit point-in-polygon
' lookups, polygon areas and conversions of records into raster grids.
Imports Crisis.Geometry
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports WELTEZO.Proyecciones


''' <summary>
''' Provides a way to interface with ESRI's .shp  vector files
''' </summary>
''' <remarks>
''' OpenRead OpenReadWrite opens a file in read or read write mode.  OpenCreate creates a file
''' specifying the  geometric type (1 point,  3 line, 5 polygon...)
''' </remarks>
<CLSCompliant(True), Serializable()> _
Public Class Shape

    ''' <summary>
    ''' Headers of the .shp and .shx files, which share one layout; their FileLength values decide
    ''' where AddRecord appends and how many index entries an open reads.
    ''' </summary>
    Private HeaderSHP As New SHPHeader(0)
    Private HeaderSHX As New SHPHeader(0)
    ''' <summary>
    ''' The dBase header; its record count is what NumRecords reports and what AddRecord raises in
    ''' memory.
    ''' </summary>
    Private HeaderDBF As New DBFHeader
    ''' <summary>
    ''' Field descriptors indexed from 1; element 0 is never filled, so UBound gives the field count
    ''' (see NumCampos).
    ''' </summary>
    Private Campos() As DBFFieldDescriptor
    ''' <summary>
    ''' Maps each record number, counted from 1, to its .shp offset in 16-bit words as stored in the
    ''' .shx index; OffsetRecordSHP returns it and LeeRecordSHP doubles it to get a byte position.
    ''' </summary>
    Private Pointer As New Hashtable
    Private fsSHP As FileStream
    Private fsSHX As FileStream
    Private fsDBF As FileStream
    Private BaseFile As String
    ''' <summary>
    ''' Number of the record last read or appended; LeeRecordDBF, LeeRecordSHP and AddRecord set it,
    ''' and ReplaceCurrentDBFRecord writes at it.
    ''' </summary>
    Private mvarCurrentRecord As Integer
    Private mvarRecordSHP As ShapeRecord
    Private mvarRecordDBF As DBFRecord
    ''' <summary>
    ''' 0 after Close, 1 read-only, 2 freshly created, 8 opened for read-write; Close, AddRecord,
    ''' ReplaceCurrentDBFRecord and the read methods branch on it.
    ''' </summary>
    Private OpenMode As Integer
    ''' <summary>
    ''' Un Hashtable en que las llaves son el nombre del campo y los valores
    ''' el número ordinal del campo.
    ''' </summary>
    ''' <remarks></remarks>
    Dim mvarIndex As New Hashtable
    ''' <summary>
    ''' Filled only by OpenReadH, with a copy of every record keyed by record number from 1;
    ''' SacaAtributoV3 searches these copies instead of the files.
    ''' </summary>
    Public recordShpList As New Dictionary(Of Integer, ShapeRecord)
    Public recordDBFList As New Dictionary(Of Integer, DBFRecord)


    ''' <summary>
    ''' Raised by the raster conversions with the progress as a percentage from 0 to 100; being
    ''' Shared, its handlers hear the progress of every instance.
    ''' </summary>
    Public Shared Event Avance(ByVal avanceEnPorc As Double)

    ''' <summary>
    ''' The shapefile main-file header, used for both the .shp and the .shx, whose headers have the
    ''' same layout.
    ''' </summary>
    <Serializable()> _
    Private Class SHPHeader
        Private FileCode As Integer
        Private Unused_1 As Integer
        Private Unused_2 As Integer
        Private Unused_3 As Integer
        Private Unused_4 As Integer
        Private Unused_5 As Integer
        Public FileLength As Integer
        Private Version As Integer
        Public ShapeType As Integer
        Public Box As BoundingBox
        Private Zmin As Double
        Private Zmax As Double
        Private Mmin As Double
        Private Mmax As Double

        ''' <summary>
        ''' Copies every field; the box is filled through its own Iguala method instead of by
        ''' assigning the Box field.
        ''' </summary>
        Public Sub IgualaCon(ByVal newShapeHeader As SHPHeader)
            With newShapeHeader
                Me.FileCode = .FileCode
                Me.Unused_1 = .Unused_1
                Me.Unused_2 = .Unused_2
                Me.Unused_3 = .Unused_3
                Me.Unused_4 = .Unused_4
                Me.Unused_5 = .Unused_5
                Me.FileLength = .FileLength
                Me.Version = .Version
                Me.ShapeType = .ShapeType
                Me.Box.Iguala(.Box)
                Me.Zmin = .Zmin
                Me.Zmax = .Zmax
                Me.Mmin = .Mmin
                Me.Mmax = .Mmax
            End With
        End Sub

        ''' <summary>
        ''' The file code, the five unused words and the file length are big-endian in the shapefile
        ''' format, so NetworkToHostOrder swaps them on little-endian hosts (the swap is its own
        ''' inverse); version, type, box and the Z/M ranges stay little-endian.
        ''' </summary>
        Public Sub Escribe(ByVal fs As FileStream)
            Dim writer As BinaryWriter
            writer = New BinaryWriter(fs)
            ' Rewinding makes each call overwrite the header in place, which lets Close rewrite it
            ' after records were appended.
            fs.Position = 0

            writer.Write(System.Net.IPAddress.NetworkToHostOrder(Me.FileCode))
            writer.Write(System.Net.IPAddress.NetworkToHostOrder(Me.Unused_1))
            writer.Write(System.Net.IPAddress.NetworkToHostOrder(Me.Unused_2))
            writer.Write(System.Net.IPAddress.NetworkToHostOrder(Me.Unused_3))
            writer.Write(System.Net.IPAddress.NetworkToHostOrder(Me.Unused_4))
            writer.Write(System.Net.IPAddress.NetworkToHostOrder(Me.Unused_5))
            writer.Write(System.Net.IPAddress.NetworkToHostOrder(Me.FileLength))
            writer.Write(Me.Version)
            writer.Write(Me.ShapeType)
            Me.Box.Escribe(fs)
            writer.Write(Me.Zmin)
            writer.Write(Me.Zmax)
            writer.Write(Me.Mmin)
            writer.Write(Me.Mmax)
        End Sub

        ''' <summary>
        ''' FileLength counts 16-bit words, so 50 is the bare 100-byte header of a file with no
        ''' records; the box starts at the extremes 1e20 and -1e20 before any record box is joined
        ''' into it.
        ''' </summary>
        Public Sub New(ByVal newShapeType As Integer)
            Me.FileCode = 9994
            Me.Unused_1 = 0
            Me.Unused_2 = 0
            Me.Unused_3 = 0
            Me.Unused_4 = 0
            Me.Unused_5 = 0
            Me.FileLength = 50
            Me.Version = 1000
            Me.ShapeType = newShapeType
            Me.Box = New BoundingBox(1.0E+20, -1.0E+20, 1.0E+20, -1.0E+20)
            Me.Zmin = 0.0R
            Me.Zmax = 0
            Me.Mmin = 0
            Me.Mmax = 0
        End Sub

        Public Sub Clear()
            FileCode = 0
            FileLength = 0
            Version = 0
            ShapeType = 0
            Box.Clear()
            Zmin = 0
            Zmax = 0
            Mmin = 0
            Mmax = 0

        End Sub

        ''' <summary>
        ''' Mirror of Escribe: rewinds to 0 and leaves the stream right after the header, which is
        ''' where the .shx index entries begin.
        ''' </summary>
        Public Sub Lee(ByVal fs As FileStream)
            Dim fr As BinaryReader

            fr = New BinaryReader(fs)
            fs.Position = 0
            Me.FileCode = System.Net.IPAddress.NetworkToHostOrder(fr.ReadInt32())
            Me.Unused_1 = System.Net.IPAddress.NetworkToHostOrder(fr.ReadInt32())
            Me.Unused_2 = System.Net.IPAddress.NetworkToHostOrder(fr.ReadInt32())
            Me.Unused_3 = System.Net.IPAddress.NetworkToHostOrder(fr.ReadInt32())
            Me.Unused_4 = System.Net.IPAddress.NetworkToHostOrder(fr.ReadInt32())
            Me.Unused_5 = System.Net.IPAddress.NetworkToHostOrder(fr.ReadInt32())
            Me.FileLength = System.Net.IPAddress.NetworkToHostOrder(fr.ReadInt32())
            Me.Version = fr.ReadInt32()
            Me.ShapeType = fr.ReadInt32()
            Me.Box.Lee(fs)
            Me.Zmin = fr.ReadDouble
            Me.Zmax = fr.ReadDouble
            Me.Mmin = fr.ReadDouble
            Me.Mmax = fr.ReadDouble
        End Sub
    End Class

    ''' <summary>
    ''' The 32-byte dBase table header; YY, MM and DD hold the date of the last update, with the
    ''' year counted from 1900.
    ''' </summary>
    <Serializable()> _
    Private Class DBFHeader
        Private Version As Byte
        Private YY As Byte
        Private MM As Byte
        Private DD As Byte
        Public NumRecords As Integer
        ''' <summary>
        ''' Byte length of the header, the field descriptors and their terminator together; it is
        ''' also the byte offset of record 1 (OffsetRecordDBF), and the open functions derive the
        ''' field count from it.
        ''' </summary>
        Public HeaderStructureLength As Short
        ''' <summary>
        ''' Bytes per record, including the leading deletion-flag byte (see ComputeRecordLength).
        ''' </summary>
        Public RecordLength As Short
        Private Reserved_1 As Short
        Private IncTransaction As Byte
        Private EncrFlag As Byte
        Private FreeRecordThread As Integer
        Private MultiUser As Int64
        Private MDXFlag As Byte
        Friend LangDriver As Byte
        Private Reserved_2 As Short

        Public Sub IgualaCon(ByVal newDBFHeader As DBFHeader)
            With newDBFHeader
                Me.Version = .Version
                Me.YY = .YY
                Me.MM = .MM
                Me.DD = .DD
                Me.NumRecords = .NumRecords
                Me.HeaderStructureLength = .HeaderStructureLength
                Me.RecordLength = .RecordLength
                Me.Reserved_1 = .Reserved_1
                Me.Reserved_2 = .Reserved_2
                Me.IncTransaction = .IncTransaction
                Me.EncrFlag = .EncrFlag
                Me.FreeRecordThread = .FreeRecordThread
                Me.MultiUser = .MultiUser
                Me.MDXFlag = .MDXFlag
                Me.LangDriver = .LangDriver
            End With
        End Sub


        ''' <summary>
        ''' Writes the 32 header bytes at position 0 and leaves the stream just after them, where
        ''' Close then writes the field descriptors.
        ''' </summary>
        Public Sub Escribe(ByVal fs As FileStream)
            Dim writer As BinaryWriter
            writer = New BinaryWriter(fs)
            fs.Position = 0

            writer.Write(Version)
            writer.Write(YY)
            writer.Write(MM)
            writer.Write(DD)
            writer.Write(NumRecords)
            writer.Write(HeaderStructureLength)
            writer.Write(RecordLength)
            writer.Write(Reserved_1)
            writer.Write(IncTransaction)
            writer.Write(EncrFlag)
            writer.Write(FreeRecordThread)
            writer.Write(MultiUser)
            writer.Write(MDXFlag)
            writer.Write(LangDriver)
            writer.Write(Reserved_2)
        End Sub

        ''' <summary>
        ''' Header for an empty table; the LangDriver value set here is the one LeeRecordDBF treats
        ''' as the case where the caller's encoding applies.
        ''' </summary>
        Public Sub New()
            Version = 3
            YY = 0
            MM = 0
            DD = 0
            NumRecords = 0
            HeaderStructureLength = 0
            RecordLength = 0
            Reserved_1 = 0
            IncTransaction = 0
            EncrFlag = 0
            FreeRecordThread = 0
            MultiUser = 0
            MDXFlag = 0
            LangDriver = &H59
            Reserved_2 = 0
        End Sub

        ''' <summary>
        ''' Header stamped with a date and the record layout; OpenCreateBase passes zero records,
        ''' and Close writes the final count.
        ''' </summary>
        Public Sub New(ByVal newYY As Byte, ByVal newMM As Byte, ByVal newDD As Byte, _
                       ByVal newNumRecords As Integer, ByVal newHeaderStructureLength As Short, ByVal newRecordLength As Short)
            Version = 3
            YY = newYY
            MM = newMM
            DD = newDD
            NumRecords = newNumRecords
            HeaderStructureLength = newHeaderStructureLength
            RecordLength = newRecordLength
            Reserved_1 = 0
            IncTransaction = 0
            EncrFlag = 0
            FreeRecordThread = 0
            MultiUser = 0
            MDXFlag = 0
            LangDriver = &H59
            Reserved_2 = 0
        End Sub

        ''' <summary>
        ''' Leaves the stream at byte 32, the first field descriptor, which the open functions read
        ''' right after this call.
        ''' </summary>
        Public Sub Lee(ByVal fs As FileStream)
            Dim fr As BinaryReader

            fr = New BinaryReader(fs)
            fs.Position = 0
            Me.Version = fr.ReadByte()
            Me.YY = fr.ReadByte()
            Me.MM = fr.ReadByte()
            Me.DD = fr.ReadByte()
            Me.NumRecords = fr.ReadInt32()
            Me.HeaderStructureLength = fr.ReadInt16()
            Me.RecordLength = fr.ReadInt16()
            Me.Reserved_1 = fr.ReadInt16()
            Me.IncTransaction = fr.ReadByte()
            Me.EncrFlag = fr.ReadByte()
            Me.FreeRecordThread = fr.ReadInt32()
            Me.MultiUser = fr.ReadInt64()
            Me.MDXFlag = fr.ReadByte()
            Me.LangDriver = fr.ReadByte()
            Me.Reserved_2 = fr.ReadInt16()
        End Sub
    End Class

    ''' <summary>
    ''' One 8-byte .shx entry: the record's offset and content length, both big-endian and in 16-bit
    ''' words. Lee and Escribe work at the stream's current position, so callers must set it first.
    ''' </summary>
    <Serializable()> _
    Private Class SHPIndexRecord
        Public Offset As Integer
        Public ContentLength As Integer

        Public Sub Lee(ByVal fs As FileStream)
            Dim fr As BinaryReader
            fr = New BinaryReader(fs)
            Me.Offset = System.Net.IPAddress.NetworkToHostOrder(fr.ReadInt32())
            Me.ContentLength = System.Net.IPAddress.NetworkToHostOrder(fr.ReadInt32())
        End Sub

        Public Sub Escribe(ByVal fs As FileStream)
            Dim writer As BinaryWriter
            writer = New BinaryWriter(fs)
            writer.Write(System.Net.IPAddress.NetworkToHostOrder(Me.Offset))
            writer.Write(System.Net.IPAddress.NetworkToHostOrder(Me.ContentLength))
        End Sub

    End Class




    ''' <summary>
    ''' Base path without extension, set by a successful open or by a create.
    ''' </summary>
    Public ReadOnly Property FileName() As String
        Get
            FileName = BaseFile
        End Get
    End Property

    ''' <summary>
    ''' Array of DBFieldDescriptor that holds the information of the field
    ''' </summary>
    ''' <value>An Array of DBFieldDescriptor type</value>
    ''' <remarks>Uses Lbound and Ubound to index fields, however the Field() parameter
    ''' uses a Vb indexing convention [Base 1]
    ''' </remarks>
    Public ReadOnly Property Fields() As DBFFieldDescriptor()
        Get
            Fields = Campos
        End Get
    End Property

    ''' <summary>
    ''' Field numbers are 1-based; an out-of-range number returns Nothing instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Field(ByVal index As Integer) As DBFFieldDescriptor
        Get
            If index <= NumCampos And index >= 1 Then
                Field = Campos(index)
            Else
                Field = Nothing
            End If
        End Get
    End Property


    Public ReadOnly Property ShapeType() As Integer
        Get
            ShapeType = HeaderSHP.ShapeType
        End Get
    End Property

    Public ReadOnly Property RecordSHP() As ShapeRecord
        Get
            RecordSHP = mvarRecordSHP
        End Get
    End Property

    Public ReadOnly Property RecordDBF() As DBFRecord
        Get
            RecordDBF = mvarRecordDBF
        End Get
    End Property


    Public ReadOnly Property RecordLength() As Integer
        Get
            RecordLength = HeaderDBF.RecordLength
        End Get
    End Property

    Public ReadOnly Property CurrentRecord() As Integer
        Get
            CurrentRecord = mvarCurrentRecord
        End Get
    End Property

    ''' <summary>
    ''' UBound, because element 0 is unused; a table with 5 fields has Campos(0 to 5) and returns 5.
    ''' </summary>
    Public ReadOnly Property NumCampos() As Integer
        Get
            If Campos Is Nothing Then
                NumCampos = 0
            Else
                NumCampos = UBound(Campos)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Read from the .dbf header; after AddRecord it already counts the appended records, although
    ''' the file only gets the new count on Close.
    ''' </summary>
    Public ReadOnly Property NumRecords() As Integer
        Get
            NumRecords = HeaderDBF.NumRecords
        End Get
    End Property

    Public Function OpenReadWrite(ByVal ArchivoBase As String) As Boolean
        Return OpenReadOpenWrite(ArchivoBase, FileAccess.ReadWrite)
    End Function

    Public Function OpenRead(ByVal ArchivoBase As String) As Boolean
        Return OpenReadOpenWrite(ArchivoBase, FileAccess.Read)
    End Function

    ''' <summary>
    ''' Unlike OpenRead, this throws one exception whose message joins every error with "|". On
    ''' success it also caches all records in recordShpList and recordDBFList.
    ''' </summary>
    Public Function OpenReadH(ByVal ArchivoBase As String, Optional encode As System.Text.Encoding = Nothing) As Boolean
        Dim salida As ArrayList
        salida = OpenReadOpenWriteH(ArchivoBase, FileAccess.Read, encode)
        If salida.Count > 0 Then
            Dim mensaje As String = String.Empty
            For Each s As String In salida
                mensaje += s + "|"
            Next
            Throw New Exception("OpenReadH " + mensaje)
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Returns False when any of the three files is missing or when the record counts disagree; no
    ''' stream is opened until all three files are found.
    ''' </summary>
    Private Function OpenReadOpenWrite(ByVal Archivo As String, ByVal Modo As FileAccess) As Boolean
        Dim ArchBase As String
        ArchBase = ""
        Dim ext As String = LCase(Path.GetExtension(Archivo))
        ' The extension test is lowercased, so "roads.SHP" and "roads.dbf" both reduce to the base
        ' "roads". Any other extension, .shx included, stays part of the base name.
        If ext = ".dbf" Or ext = ".shp" Then
            ArchBase = Path.Combine(Path.GetDirectoryName(Archivo), Path.GetFileNameWithoutExtension(Archivo))
        Else
            ArchBase = Archivo
        End If

        Dim FShp As String = ArchBase & ".shp"
        Dim fSHx As String = ArchBase & ".shx"
        Dim fDBF As String = ArchBase & ".dbf"

        'verifica que existan los archivos
        If Not File.Exists(FShp) Then Return False
        If Not File.Exists(fSHx) Then Return False
        If Not File.Exists(fDBF) Then Return False

        ' All three streams get the requested access, so AddRecord can write to each of them.
        fsSHP = New FileStream(FShp, FileMode.Open, Modo)
        fsSHX = New FileStream(fSHx, FileMode.Open, Modo)
        fsDBF = New FileStream(fDBF, FileMode.Open, Modo)

        HeaderDBF.Lee(fsDBF)
        HeaderSHP.Lee(fsSHP)
        HeaderSHX.Lee(fsSHX)
        Dim nIndexSHX As Integer
        Dim nRecordDBF As Integer
        Dim Indice As SHPIndexRecord
        Dim NCampos As Integer
        ' Each .shx entry is 4 words after a 50-word header; a FileLength of 90 words gives (90 -
        ' 50) \ 4 = 10 entries, which must equal the .dbf record count.
        nIndexSHX = (HeaderSHX.FileLength - 50) \ 4
        nRecordDBF = HeaderDBF.NumRecords
        ' On a mismatch the streams are closed, but the headers already read stay in the instance.
        If nIndexSHX <> nRecordDBF Then
            fsSHP.Close()
            fsSHX.Close()
            fsDBF.Close()
            Return False
        Else
            OpenMode = 1
            ' Each field descriptor takes 32 bytes after the 32-byte header, and the final 1 is
            ' the terminator byte; a HeaderStructureLength of 193 gives (193 - 33) \ 32 = 5
            ' fields.
            NCampos = (HeaderDBF.HeaderStructureLength - 32 - 1) \ 32
            mvarIndex = New Hashtable
            ReDim Campos(NCampos)
            For n As Integer = 1 To NCampos
                ' The placeholder is overwritten by Lee, which reads the descriptors one after
                ' another, so this loop must run while the .dbf stream still sits right after its
                ' header.
                Campos(n) = New DBFFieldDescriptor(" ", "C"c, 1, 0)
                Campos(n).Lee(fsDBF)
                ' Hashtable.Add throws on a repeated key, so a table whose field names repeat
                ' cannot be opened this way.
                mvarIndex.Add(Campos(n).Nombre, n)
            Next
            ' One index object is reused for every entry because only its Offset is kept.
            Indice = New SHPIndexRecord

            ' Cleared so that reopening the same instance does not collide with the offsets of an
            ' earlier file.
            Pointer.Clear()
            ' Entries are read sequentially from byte 100, where HeaderSHX.Lee left the stream.
            For n As Integer = 1 To nIndexSHX
                Indice.Lee(fsSHX)
                Pointer.Add(n, Indice.Offset)
            Next
            ' Fresh buffers are filled with record 1, so RecordSHP and RecordDBF hold data as soon
            ' as the open returns.
            mvarRecordSHP = New ShapeRecord(0)
            mvarRecordDBF = New DBFRecord(True, 0)

            LeeRecordSHP(1)
            LeeRecordDBF(1)
            BaseFile = ArchBase

            ' OpenMode is taken from the requested access, so read-write opens (8) can append and
            ' replace records.
            If Modo = FileAccess.Read Then
                OpenMode = 1
            Else
                OpenMode = 8
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same opening sequence as OpenReadOpenWrite, but it collects error messages instead of
    ''' returning False, opens with FileShare.ReadWrite so other openers may share the files, and
    ''' caches every record.
    ''' </summary>
    Private Function OpenReadOpenWriteH(ByVal Archivo As String, ByVal Modo As FileAccess, Optional encode As System.Text.Encoding = Nothing) As ArrayList
        Dim salida As New ArrayList
        Dim ArchBase As String
        ArchBase = ""
        Dim ext As String = LCase(Path.GetExtension(Archivo))
        If ext = ".dbf" Or ext = ".shp" Then
            ArchBase = Path.Combine(Path.GetDirectoryName(Archivo), Path.GetFileNameWithoutExtension(Archivo))
        Else
            ArchBase = Archivo
        End If

        Dim FShp As String = ArchBase & ".shp"
        Dim fSHx As String = ArchBase & ".shx"
        Dim fDBF As String = ArchBase & ".dbf"

        'verifica que existan los archivos
        If Not File.Exists(FShp) Then salida.Add("File " & FShp & " does not exist")
        If Not File.Exists(fSHx) Then salida.Add("File " & fSHx & " does not exist")
        If Not File.Exists(fDBF) Then salida.Add("File " & fDBF & " does not exist")
        If salida.Count > 0 Then Return salida

        ' The .shp and .shx are always opened read-only here; only the .dbf receives the requested
        ' access.
        fsSHP = New FileStream(FShp, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        fsSHX = New FileStream(fSHx, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        fsDBF = New FileStream(fDBF, FileMode.Open, Modo, FileShare.ReadWrite)

        HeaderDBF.Lee(fsDBF)
        HeaderSHP.Lee(fsSHP)
        HeaderSHX.Lee(fsSHX)
        Dim nIndexSHX As Integer = (HeaderSHX.FileLength - 50) \ 4
        Dim nRecordDBF As Integer = HeaderDBF.NumRecords
        If nIndexSHX <> nRecordDBF Then
            fsSHP.Close()
            fsSHX.Close()
            fsDBF.Close()
            salida.Add("Numbers of records in the SHX file (" & nIndexSHX & ") and in the DBF file (" & nRecordDBF & " do not coincide")
            Return salida
        Else
            OpenMode = 1
            Dim NCampos As Integer = (HeaderDBF.HeaderStructureLength - 32 - 1) \ 32
            mvarIndex = New Hashtable
            ReDim Campos(NCampos)
            For n As Integer = 1 To NCampos
                Campos(n) = New DBFFieldDescriptor(" ", "C"c, 1, 0)
                Campos(n).Lee(fsDBF)
                mvarIndex.Add(Campos(n).Nombre, n)
            Next
            Dim Indice As New SHPIndexRecord
            Pointer.Clear()
            For n As Integer = 1 To nIndexSHX
                Indice.Lee(fsSHX)
                Pointer.Add(n, Indice.Offset)
            Next
            mvarRecordSHP = New ShapeRecord(0)
            mvarRecordDBF = New DBFRecord(True, 0)

            LeeRecordSHP(1)
            ' The caller's encoding only takes effect for headers whose language driver byte
            ' matches the one this class writes (see LeeRecordDBF).
            LeeRecordDBF(1, encode)
            BaseFile = ArchBase

            'carga en los diccionarios la información
            For ii As Integer = 1 To Me.NumRecords
                Me.LeeRecord(ii, encode)
                Dim sh As New ShapeRecord(0)
                sh.Iguala(Me.RecordSHP)
                Dim dd As New DBFRecord(True, 0)
                dd.Iguala(Me.RecordDBF)
                recordShpList.Add(ii, sh)
                recordDBFList.Add(ii, dd)
            Next


            If Modo = FileAccess.Read Then
                OpenMode = 1
            Else
                OpenMode = 8
            End If

            Return salida
        End If
    End Function

    ''' <summary>
    ''' The field array is 1-based: element 0 of newCampo is ignored.
    ''' </summary>
    Public Sub OpenCreate(ByVal ArchBase As String, ByVal TipoShape As Integer, ByVal newCampo() As DBFFieldDescriptor)
        OpenCreateBase(ArchBase, TipoShape, newCampo)
    End Sub
    ''' <summary>
    ''' Copies the 0-based ArrayList into a 1-based array of new descriptors, so later changes to
    ''' the list's items do not reach this file.
    ''' </summary>
    Public Sub OpenCreate(ByVal ArchBase As String, ByVal TipoShape As Integer, ByVal arrayCampo As ArrayList)
        Dim arr() As DBFFieldDescriptor
        ReDim arr(arrayCampo.Count)
        For n As Integer = 1 To arrayCampo.Count
            Dim campo As DBFFieldDescriptor = CType(arrayCampo(n - 1), DBFFieldDescriptor)
            arr(n) = New DBFFieldDescriptor(campo.Nombre, campo.FieldType, campo.FieldLength, campo.DecimalCount)
        Next
        OpenCreateBase(ArchBase, TipoShape, arr)
    End Sub
    ''' <summary>
    ''' Deletes any files with this base name and writes headers for zero records; they become final
    ''' only on Close. ArchBase must come without extension, since one is appended for each file.
    ''' </summary>
    Private Sub OpenCreateBase(ByVal ArchBase As String, ByVal TipoShape As Integer, ByVal newCampo() As DBFFieldDescriptor)
        Dim ArchDBF As String
        Dim ArchSHP As String
        Dim ArchSHX As String

        Dim nYY, nMM, nDD As Byte
        Dim NCampos As Integer
        Dim nRecordLength As Integer
        Dim HeaderStrutureLength As Integer
        Dim n As Integer

        ArchDBF = ArchBase & ".dbf"
        ArchSHP = ArchBase & ".shp"
        ArchSHX = ArchBase & ".shx"

        NCampos = UBound(newCampo)
        mvarIndex = New Hashtable
        For n = 1 To NCampos
            ' AddCampo appends after whatever Campos already holds, so on a new instance the
            ' descriptors land at 1 to NCampos in input order.
            AddCampo(newCampo(n).Nombre, newCampo(n).FieldType, newCampo(n).FieldLength, newCampo(n).DecimalCount)
            mvarIndex.Add(newCampo(n).Nombre, n)
        Next

        ' One byte for the deletion flag plus the length of each field.
        nRecordLength = ComputeRecordLength()
        ' (fields + 1) * 32 + 1 covers the 32-byte header, one 32-byte descriptor per field and
        ' the terminator; 3 fields give 129.
        HeaderStrutureLength = (NumCampos + 1) * 32 + 1
        ' The dBase date byte stores the year counted from 1900.
        nYY = Today.Year - 1900
        nMM = Today.Month
        nDD = Today.Day
        HeaderDBF = New DBFHeader(nYY, nMM, nDD, 0, HeaderStrutureLength, nRecordLength)
        HeaderSHP = New SHPHeader(TipoShape)
        HeaderSHX = New SHPHeader(TipoShape)

        ' File.Delete does not throw when the file is absent, so an existing set is replaced and a
        ' missing one is simply created.
        File.Delete(ArchSHP)
        File.Delete(ArchSHX)
        File.Delete(ArchDBF)

        ' Write-only streams: LeeRecordSHP throws and LeeRecordDBF returns at once while OpenMode
        ' is 2.
        fsSHP = New FileStream(ArchSHP, FileMode.Create, FileAccess.Write)
        fsSHX = New FileStream(ArchSHX, FileMode.Create, FileAccess.Write)
        fsDBF = New FileStream(ArchDBF, FileMode.Create, FileAccess.Write)

        ' Only the 32-byte .dbf header is written now; the field descriptors are written by Close.
        HeaderDBF.Escribe(fsDBF)
        HeaderSHP.Escribe(fsSHP)
        HeaderSHX.Escribe(fsSHX)

        BaseFile = ArchBase
        ' The header's record count is 0, so the first AddRecord becomes record 1.
        mvarCurrentRecord = 0
        mvarRecordSHP = New ShapeRecord(TipoShape)
        mvarRecordDBF = New DBFRecord(True, NCampos)
        OpenMode = 2
        Pointer.Clear()
    End Sub

    Public Sub Close()
        Dim EOF As Byte
        Dim CR As Byte
        Dim NCampos As Integer
        Dim n As Integer
        Dim writer As BinaryWriter

        ' In create mode the headers written at creation still hold zero counts, and in read-write
        ' mode they count only the records read. They are rewritten here with the final record
        ' count, file lengths and boxes.
        If OpenMode = 2 OrElse OpenMode = 8 Then
            ' 0x1A marks the end of the dBase data and 0x0D ends the list of field descriptors.
            EOF = &H1A
            CR = &HD
            writer = New BinaryWriter(fsDBF)
            fsDBF.Position = 0
            HeaderDBF.Escribe(fsDBF)
            ' In read-write mode the field descriptors stay as read.
            If OpenMode = 2 Then
                NCampos = Me.NumCampos()
                For n = 1 To NCampos
                    Campos(n).Escribe(fsDBF)
                Next

                ' The terminator follows the last descriptor, so record 1 starts at
                ' HeaderStructureLength as OffsetRecordDBF expects.
                writer.Write(CR)
            End If
            ' The end-of-file byte goes right after the last record; with HeaderStructureLength
            ' 129, RecordLength 21 and 4 records it lands at 129 + 4 * 21 = 213.
            fsDBF.Position = OffsetRecordDBF(NumRecords + 1)
            writer.Write(EOF)
            ' The .shp and .shx headers receive the file lengths and boxes that AddRecord
            ' accumulated.
            HeaderSHP.Escribe(fsSHP)
            HeaderSHX.Escribe(fsSHX)
        End If
        ' Streams are closed in every mode; in read mode nothing was written. Reading again
        ' requires another open.
        fsSHP.Close()
        fsSHX.Close()
        fsDBF.Close()
        OpenMode = 0
    End Sub

    ''' <summary>
    ''' Overwrites the attribute row of the current record in place and leaves the geometry
    ''' untouched. It returns False without writing unless the file was opened read-write (mode 8)
    ''' and the record has as many fields as the table.
    ''' </summary>
    Public Function ReplaceCurrentDBFRecord(ByVal DBFRec As DBFRecord) As Boolean
        Dim Offset As Long
        If OpenMode <> 8 Then
            ReplaceCurrentDBFRecord = False
        Else
            If DBFRec.NumCampos <> NumCampos Then
                ReplaceCurrentDBFRecord = False
            Else
                Offset = OffsetRecordDBF(mvarCurrentRecord)
                fsDBF.Position = Offset
                WriteRecordDBF(DBFRec)
                ' The passed object itself becomes the current buffer, so later reads into the
                ' buffer change that object.
                mvarRecordDBF = DBFRec
                ReplaceCurrentDBFRecord = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Appends one attribute row and one geometry: the row at the end of the table and the geometry
    ''' at the current end of the .shp. It also writes an index entry pointing at the geometry, then
    ''' grows the header counters in memory.
    ''' </summary>
    Public Sub AddRecord(ByVal DBFRec As DBFRecord, ByVal SHPRec As ShapeRecord)
        Dim fwSHP As BinaryWriter
        Dim OffsetDBF As Long
        Dim OffsetSHP As Integer
        Dim OffsetSHX As Long
        Dim Indice As SHPIndexRecord

        ' Only read mode is refused. The new record follows the last one in the file, so the
        ' first record is number 1.
        If OpenMode = 1 Then Throw New Exception("Trying to write in a SHP file opened in read mode. No record was added")

        Indice = New SHPIndexRecord
        fwSHP = New BinaryWriter(fsDBF)
        mvarCurrentRecord = NumRecords + 1
        OffsetDBF = OffsetRecordDBF(mvarCurrentRecord)
        fsDBF.Position = OffsetDBF
        WriteRecordDBF(DBFRec)
        ' FileLength is in 16-bit words, so it is both the word offset stored in the index and,
        ' doubled, the byte position; a new file with FileLength 50 puts record 1 at byte 100.
        OffsetSHP = HeaderSHP.FileLength
        ' Entry n of the .shx sits at byte 100 + (n - 1) * 8, right after the previous entry.
        OffsetSHX = OffsetRecordSHX(mvarCurrentRecord)
        Indice.Offset = OffsetSHP
        Indice.ContentLength = SHPRec.ContentLength
        fsSHX.Position = OffsetSHX
        Indice.Escribe(fsSHX)
        Dim off As Integer = 2 * OffsetSHP
        fsSHP.Position = off
        SHPRec.Escribe(fsSHP, mvarCurrentRecord)
        ' Hashtable.Add throws when the key is already present; on any failure a garbage
        ' collection is forced and the add is tried once more, and a second failure propagates to
        ' the caller.
        Try
            Pointer.Add(mvarCurrentRecord, OffsetSHP)
        Catch ex As Exception
            Try
                GC.WaitForPendingFinalizers()
                GC.Collect()
            Catch
            End Try
            Pointer.Add(mvarCurrentRecord, OffsetSHP)
        End Try


        ' These header values stay in memory. Close writes them to disk.
        HeaderDBF.NumRecords = mvarCurrentRecord
        ' Each record adds its 4-word record header plus its content length; content of 20 words
        ' grows FileLength from 50 to 74, which is where the next record starts.
        HeaderSHP.FileLength = HeaderSHP.FileLength + 4 + SHPRec.ContentLength
        HeaderSHP.Box.JoinWith(SHPRec.Box)
        ' One 4-word index entry per record.
        HeaderSHX.FileLength = HeaderSHX.FileLength + 4
        HeaderSHX.Box.JoinWith(SHPRec.Box)

        ' The current buffers receive copies through Iguala, so RecordSHP and RecordDBF show the
        ' record just added.
        mvarRecordSHP.Iguala(SHPRec)
        mvarRecordDBF.Iguala(DBFRec)
    End Sub

    ''' <summary>
    ''' Copies values 1 to NumCampos of this instance (not the NCampos argument) from newValores,
    ''' which must therefore be 1-based with at least NumCampos + 1 elements.
    ''' </summary>
    Public Function CreateDBFRecord(ByVal DeletionFlag As Byte, ByVal newValores() As Object, ByVal NCampos As Integer) As DBFRecord
        Dim New_Rec As DBFRecord
        Dim n As Integer
        New_Rec = New DBFRecord(DeletionFlag, NCampos)

        For n = 1 To NumCampos
            New_Rec.mvarValor(n) = newValores(n)
        Next
        CreateDBFRecord = New_Rec
    End Function

    ''' <summary>
    ''' Both parts set CurrentRecord to index; the attribute row is read first, then the geometry.
    ''' </summary>
    Public Sub LeeRecord(ByVal index As Integer, Optional ByVal Formato As System.Text.Encoding = Nothing)
        LeeRecordDBF(index, Formato)
        LeeRecordSHP(index)
    End Sub

    ''' <summary>
    ''' Does nothing in create mode. It reads the row after the deletion flag as one character
    ''' string and cuts it by the declared field lengths, so the values are the raw, space-padded
    ''' text.
    ''' </summary>
    Public Sub LeeRecordDBF(ByVal index As Integer, Optional ByVal Formato As System.Text.Encoding = Nothing)
        Dim reader As BinaryReader
        Dim buflen As Integer
        Dim buf() As Char
        Dim cadena As String
        Dim Offset As Integer
        Dim n As Integer

        If OpenMode = 2 Then Exit Sub
        ' Only when the language driver byte equals the value this class writes does the caller's
        ' encoding apply, with UTF8 when none is given; any other value reads as UTF7.
        Select Case HeaderDBF.LangDriver
            Case &H59
                If Formato Is Nothing Then
                    reader = New BinaryReader(fsDBF, System.Text.Encoding.UTF8)
                Else
                    reader = New BinaryReader(fsDBF, Formato)
                End If
            Case Else
                reader = New BinaryReader(fsDBF, System.Text.Encoding.UTF7)
        End Select

        ' The value array is resized to NumCampos + 1, with index 0 unused to match the field
        ' numbering.
        ReDim mvarRecordDBF.mvarValor(NumCampos)
        mvarCurrentRecord = index
        fsDBF.Position = OffsetRecordDBF(index)
        ' The row length minus the flag byte read just before.
        buflen = HeaderDBF.RecordLength - 1
        ReDim buf(buflen - 1)
        mvarRecordDBF.DeletionFlag = reader.ReadByte()
        ' The cutting below counts characters, so it matches the byte layout when each decoded
        ' character came from one byte.
        buf = reader.ReadChars(buflen)
        cadena = New String(buf)
        Offset = 0
        For n = 1 To NumCampos
            ' Fields of lengths 10 and 5 take characters 0 to 9 and 10 to 14 of the row.
            mvarRecordDBF.mvarValor(n) = cadena.Substring(Offset, Campos(n).FieldLength)
            Offset = Offset + Campos(n).FieldLength
        Next
    End Sub

    ''' <summary>
    ''' Throws in create mode. It seeks to the stored word offset times two and lets the current
    ''' buffer read the record with the reader for the file's shape type. For any other type the
    ''' buffer becomes Nothing, and RecordSHP then returns Nothing.
    ''' </summary>
    Public Sub LeeRecordSHP(ByVal index As Integer)
        If OpenMode = 2 Then
            Throw New Exception("Trying to read in a SHP file opened in create mode. No record was added")
        End If
        ' A stored offset of 50 words puts the record at byte 100.
        Dim off As Long = OffsetRecordSHP(index) * 2
        fsSHP.Position = off
        mvarCurrentRecord = index
        Select Case HeaderSHP.ShapeType
            Case TiposShape.Point, TiposShape.PointM
                mvarRecordSHP.LeePoint(fsSHP)
            Case TiposShape.PolyLine, TiposShape.Polygon, TiposShape.PolyLineM, TiposShape.PolygonM
                mvarRecordSHP.LeePolygonPolyLine(fsSHP)
            Case TiposShape.MultiPoint
                mvarRecordSHP.LeeMultiPoint(fsSHP)
            Case TiposShape.PointZ
                mvarRecordSHP.LeePointZ(fsSHP)
            Case TiposShape.MultiPointZ
                mvarRecordSHP.LeeMultiPointZ(fsSHP)
            Case TiposShape.PolyLineZ, TiposShape.PolygonZ
                mvarRecordSHP.LeePolygonPolylineZ(fsSHP)
            Case Else
                mvarRecordSHP = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Grows Campos by one with ReDim Preserve; when Campos is Nothing, NumCampos is 0 and the
    ''' array becomes two elements, with the field at index 1.
    ''' </summary>
    Private Sub AddCampo(ByVal Name As String, ByVal Tipo As Char, ByVal Longitud As Byte, ByVal DC As Byte)
        Dim NCampos As Integer
        NCampos = NumCampos()
        ReDim Preserve Campos(NCampos + 1)
        Campos(NCampos + 1) = New DBFFieldDescriptor(Name, Tipo, Longitud, DC)
    End Sub

    ''' <summary>
    ''' Writes at the stream's current position, which the caller sets: the flag byte, then each
    ''' field formatted to exactly its length, one ASCII byte per character; Encoding.ASCII turns
    ''' non-ASCII characters into "?".
    ''' </summary>
    Private Sub WriteRecordDBF(ByVal Rec As DBFRecord)
        Dim writer As BinaryWriter
        Dim n, m As Integer
        Dim charbuf As String
        Dim bytebuf As Byte

        charbuf = ""
        writer = New BinaryWriter(fsDBF)
        writer.Write(Rec.DeletionFlag)
        For n = 1 To NumCampos
            charbuf = Formatea(Rec.mvarValor(n), n)
            For m = 1 To Campos(n).FieldLength
                bytebuf = System.Text.Encoding.ASCII.GetBytes(CStr(charbuf.Chars(m - 1)))(0)
                writer.Write(bytebuf)
            Next
        Next
    End Sub


    ''' <summary>
    ''' Returns the value of the field 
    ''' </summary>
    ''' <param name="fieldName">The name of the field</param>
    ''' <param name="forceNumericResult">Ensures that the result is numeric (if possible). Use with caution</param>
    ''' <returns>The value of the field. (As a double if the field  is numeric otherwise returns  a string)</returns>
    ''' <remarks></remarks>
    Public Function GetCurrentValueOfField(ByVal fieldName As String, Optional ByVal forceNumericResult As Boolean = False)
        ' Takes the field number from mvarIndex; a name missing from it yields Nothing, which CInt
        ' turns into 0.
        Dim i As Integer
        i = CInt(mvarIndex.Item(fieldName))
        Dim valorStr As String = CStr(mvarRecordDBF.Valor(i))
        ' N and F fields, or any field when forceNumericResult is set, return a Double: "  12.5"
        ' gives 12.5 and an all-blank value gives 0. Other fields return the raw padded string.
        If Campos(i).FieldType = "N"c Or Campos(i).FieldType = "F"c Or forceNumericResult Then
            If Trim(valorStr) = "" Then
                Return 0
            Else
                Return CDbl(valorStr)
            End If
        Else
            Return valorStr
        End If
    End Function

    ''' <summary>
    ''' Same conversion as the overload above, but the field is chosen by number and read through
    ''' the record's default property.
    ''' </summary>
    Public Function GetCurrentValueOfField(ByVal index As Integer, Optional ByVal forceNumericResult As Boolean = False)
        Dim valorStr As String

        If index < 0 Or index > NumCampos Then Throw New IndexOutOfRangeException("Desde GetCurrentValueOfField; index= " & index)
        valorStr = CStr(mvarRecordDBF(index))
        If Campos(index).FieldType = "N"c Or Campos(index).FieldType = "F"c Or forceNumericResult Then
            If Trim(valorStr) = "" Then
                Return 0
            Else
                Return CDbl(valorStr)
            End If
        Else
            Return valorStr
        End If
    End Function
    ''' <summary>
    ''' The extent from the .shp header, or the one grown by AddRecord on a created file.
    ''' </summary>
    Public Function Bounds() As BoundingBox
        Return HeaderSHP.Box
    End Function

    ''' <summary>
    ''' Calcula el área de un Object (Polígono) del archivo Shape
    ''' </summary>
    ''' <param name="numObject">Número del Object. (Polígono). Si se especifica cero, la función calcula el área total de
    ''' todos los polígonos.</param>
    ''' <param name="numPart">Número de la parte del Object Polígono. Si se especifica cero calcula el área de todas lsa partes</param>
    ''' <param name="degreesToKm2">Si las coordenadas del Shape están en un sistema geográfico (latitudes / 
    ''' longitudes), la función calcula el área en km cuadrados. Si el valor de este argumento es FALSO, el cálculo no 
    ''' resulta adecuado.</param>
    ''' <returns>Devuelve el área en metros cuadrados o kilómetros cuadrados</returns>
    ''' <remarks>Este método supone que los vértices del polígono siguen un sentido horario que es
    ''' el que resulta de convertir de la proyección UTM a latitudes / longitudes.</remarks>
    Public Function Area(ByVal numObject As Integer, ByVal numPart As Integer, Optional ByVal degreesToKm2 As Boolean = False) As Double
        ' Only polygon types (5, 15 and 25) yield an area; every other type returns 0.
        Select Case ShapeType
            Case 5, 15, 25 'polygon 5, polygonZ 15, polygonM 25
                Dim polis() As Poligono
                polis = ConvertToPolygons(numObject, numPart)
                ' ConvertToPolygons fills from index 1 and keeps a placeholder at 0, so UBound 0
                ' means there is no polygon and the area is 0.
                If (UBound(polis) <= 0) Then Return 0
                ' The origin is captured before the inner loop because vertex 1 is overwritten in
                ' its first pass; every vertex is replaced by its KiloNormaliza result against
                ' that origin.
                If degreesToKm2 Then
                    For i = 1 To UBound(polis)
                        Dim origen As PointType = polis(i).Vertice(1)
                        For j = 1 To polis(i).Nver
                            Dim dif As PointType = polis(i).Vertice(j).KiloNormaliza(origen)
                            polis(i).AddVertice(j, dif)
                        Next
                    Next
                End If
                Dim tot As Double
                tot = 0
                For i = 1 To UBound(polis)
                    ' The total is the plain sum of each ring's Area(False).
                    tot += polis(i).Area(False)
                Next
                Return tot
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Convierte los polígonos de un archivo .shp en una lista de objetos Poligono
    ''' </summary>
    ''' <param name="numObject">el número de objetos</param>
    ''' <param name="numPart">el número de partes del objeto</param>
    ''' <returns>una lista de polígonos con todos los vértices pertenecientes a las fronteras
    ''' de los polígonos. Si ocurre un error devuelve una matriz vacía.</returns>
    ''' <remarks>Precaución: esta función lee el archivo en forma directa; es decir 
    ''' no toma en cuenta si hay un record cargado en los buffers.</remarks>
    Public Function ConvertToPolygons(ByVal numObject As Integer, ByVal numPart As Integer) As Poligono()
        ' Element 0 is a placeholder, and polygons are appended from index 1. numObject 0 takes
        ' every record, while a number above NumRecords or below zero returns the placeholder-only
        ' array. numPart 0 takes every part, and a part above the count or below zero makes the
        ' part range 0 to 0.
        Dim loPoligons() As Poligono = New Poligono(0) {}
        Try
            'determina los límites de los polígonos a considerar
            'de acuerdo con la primera variable numObject
            Dim numObjIni As Integer = 0
            Dim numObjFin As Integer = 0
            Select Case numObject
                Case 0
                    numObjIni = 1
                    numObjFin = Me.NumRecords
                Case Is > 0
                    If numObject > Me.NumRecords() Then
                        Return loPoligons
                    Else
                        numObjIni = numObject
                        numObjFin = numObject
                    End If
                Case Is < 0
                    Return loPoligons
            End Select

            ' Each record is read into the shared buffer, so RecordSHP and CurrentRecord end at
            ' the last record processed.
            For numObj As Integer = numObjIni To numObjFin
                Me.LeeRecordSHP(numObj)
                'determina los límites de las partes a considerar
                'de acuerdo con la primera variable numPart
                Dim numPartIni As Integer = 0
                Dim numPartFin As Integer = 0
                Select Case numPart
                    Case 0
                        numPartIni = 1
                        numPartFin = Me.RecordSHP.NumParts()
                    Case Is > 0
                        If numPart > Me.RecordSHP.NumParts Then
                            numPartIni = 0
                            numPartFin = 0
                        Else
                            numPartIni = numPart
                            numPartFin = numPart
                        End If
                    Case Is < 0
                        numPartIni = 0
                        numPartFin = 0
                End Select

                For nump As Integer = numPartIni To numPartFin
                    Dim numVertices As Integer
                    numVertices = RecordSHP(nump) - 1
                    Dim tempPolygon = New Poligono(numVertices)
                    For numVtx = 1 To numVertices
                        tempPolygon.AddVertice(numVtx, Me.RecordSHP.GetPoint(numVtx, nump))
                    Next
                    ' Every ring is turned clockwise before it is stored, the orientation that the
                    ' remarks of Area assume.
                    tempPolygon.PonSentido(TipoSentido.ClockWise)
                    tempPolygon.Nombra("Polygon " & CStr(numObj) & "  Part " & CStr(nump))

                    ' The array grows by one with ReDim Preserve for each ring, and the new slot
                    ' gets its own Poligono filled through IgualaCon.
                    Dim indxPoly As Integer = UBound(loPoligons) + 1
                    ReDim Preserve loPoligons(indxPoly)
                    loPoligons(indxPoly) = New Poligono(numVertices)
                    loPoligons(indxPoly).IgualaCon(tempPolygon)
                Next
            Next

            ConvertToPolygons = loPoligons
        Catch ex As Exception
            ReDim loPoligons(0)
            ConvertToPolygons = loPoligons
        End Try
    End Function

    ''' <summary>
    ''' Devuelve la posición del campo indicado
    ''' </summary>
    ''' <param name="Nombre">El nombre del campo</param>
    ''' <returns>El índice del campo o cero si no lo encuentra</returns>
    ''' <remarks></remarks>
    Public Function GetFieldIndex(ByVal Nombre As String) As Integer
        ' Matches the stored name exactly, as Hashtable compares strings case-sensitively; 0 can
        ' mean "not found" because fields start at 1.
        If mvarIndex.ContainsKey(Nombre) Then
            Return CInt(mvarIndex.Item(Nombre))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns a string of exactly FieldLength characters, with the value left-aligned, padded with
    ''' spaces and cut when longer. A field of length 8 of type F with 2 decimals turns 2.5 into
    ''' "2.50" followed by four spaces.
    ''' </summary>
    Public Function Formatea(ByVal Value As Object, ByVal NCampo As Integer) As String
        Dim txtBlank As String
        txtBlank = Space(Campos(NCampo).FieldLength)
        Dim txtValue As String
        Dim n As Integer, nCar As Integer, nBlank As Integer
        Dim cadenaDec As String = ""
        Dim arrChar(0) As Char

        Select Case Campos(NCampo).FieldType
            Case "C"c ' Si es caracter
                txtValue = Trim(CStr(Value))
            Case "N"c                   ' Si es numérico
                If Trim(CStr(Value)) = "" Then
                    Value = "0"
                End If
                ' Rounding then ToString drops trailing zeros: 2.5 with 2 decimals gives "2.5",
                ' unlike the F case below.
                txtValue = Trim(CStr(Math.Round(CDbl(Value), Campos(NCampo).DecimalCount).ToString()))
            Case "F"c                   ' Si es flotante
                If Trim(CStr(Value)) = "" Then
                    Value = "0"
                End If
                cadenaDec = "0."
                For n = 1 To Campos(NCampo).DecimalCount
                    cadenaDec = cadenaDec & "0"
                Next
                ' The "F" format always shows DecimalCount digits after the separator: 2.5 with 2
                ' decimals gives "2.50".
                txtValue = String.Format("{0:F" & Campos(NCampo).DecimalCount.ToString() & "}", CDbl(Value))
            Case Else
                If Trim(CStr(Value)) = "" Then
                    Value = "0"
                End If
                txtValue = Trim(CStr(Value))
        End Select

        ' A value longer than the field keeps only its leading characters: "123456789" in a
        ' 5-character field becomes "12345".
        nCar = Math.Min(Len(txtValue), Campos(NCampo).FieldLength)
        nBlank = Math.Min(Campos(NCampo).FieldLength, Campos(NCampo).FieldLength - nCar + 1)
        Mid(txtBlank, 1, nCar) = txtValue
        Formatea = txtBlank
    End Function

    ''' <summary>
    ''' Only polygon files can contain a point. After the bounds check, each ring with at least 3
    ''' points counts when a ray from the point toward +x crosses its edges an odd number of times.
    ''' The point is inside when an odd number of rings count over all records, so a point inside
    ''' both an outer ring and a ring within it is outside.
    ''' </summary>
    Public Function InsideShape(ByVal Sitio As PointType) As Boolean
        Select Case HeaderSHP.ShapeType
            Case TiposShape.Polygon, TiposShape.PolygonZ, TiposShape.PolygonM
            Case Else
                Return False
        End Select

        If Not InsideShapeBounds(Sitio) Then Return False

        Dim n As Integer, i As Integer
        Dim numPuntos As Integer
        Dim Xs(0), Ys(0) As Double
        Dim P0 As New PointType
        Dim Cruces As Integer
        Dim CruzaEnEstaParte As Integer

        Cruces = 0
        For n = 1 To Me.NumRecords
            ' Every record is read into the shared buffer, so CurrentRecord ends at the last
            ' record.
            Me.LeeRecordSHP(n)
            For j As Integer = 1 To Me.RecordSHP.NumParts
                numPuntos = Me.RecordSHP.NumPointsOfPart(j)
                CruzaEnEstaParte = 0
                If numPuntos >= 3 Then
                    ReDim Xs(numPuntos - 1)
                    ReDim Ys(numPuntos - 1)
                    For i = 1 To numPuntos
                        P0 = Me.RecordSHP.GetPoint(i, j)
                        ' The vertices are shifted so the tested point is the origin, and the ray
                        ' becomes the positive x axis.
                        Xs(i - 1) = P0.x - Sitio.x
                        Ys(i - 1) = P0.y - Sitio.y
                    Next
                    Dim k As Integer
                    Dim cross As Integer
                    Dim xCross As Double
                    cross = 0
                    For i = 0 To numPuntos - 1
                        ' k is the vertex before i, wrapping to the last one when i is 0, which
                        ' closes the ring.
                        k = (i + numPuntos - 1) Mod numPuntos
                        ' Each edge counts only if it straddles y = 0, with one end above and one
                        ' at or below, so a vertex lying on the ray is counted once.
                        If (Ys(i) > 0 And Ys(k) <= 0) Or (Ys(k) > 0 And Ys(i) <= 0) Then
                            ' x where the edge meets y = 0: from (2, -1) to (2, 1) it gives (2 *
                            ' -1 - 2 * 1) / (-1 - 1) = 2, which is > 0 and counts; from (-1, -1)
                            ' to (1, 1) it gives 0, which does not.
                            xCross = (Xs(i) * Ys(k) - Xs(k) * Ys(i)) / (Ys(k) - Ys(i))
                            If xCross > 0 Then cross = cross + 1
                        End If
                    Next
                    If cross Mod 2 = 1 Then
                        CruzaEnEstaParte = 1
                    Else
                        CruzaEnEstaParte = 0
                    End If
                End If
                Cruces = Cruces + CruzaEnEstaParte
            Next
        Next

        If Cruces Mod 2 = 0 Then
            InsideShape = False
        Else
            InsideShape = True
        End If
    End Function

    ''' <summary>
    ''' A positive product means the coordinate lies beyond both bounds on the same side. With Xmin
    ''' 0, Xmax 10 and x 12, (10 - 12) * (0 - 12) = 24 gives outside, and a point on the edge gives
    ''' 0 and counts as inside.
    ''' </summary>
    Public Function InsideShapeBounds(ByVal Sitio As PointType) As Boolean
        If (HeaderSHP.Box.Xmax - Sitio.x) * (HeaderSHP.Box.Xmin - Sitio.x) > 0 Then
            InsideShapeBounds = False
            Exit Function
        End If

        If (HeaderSHP.Box.Ymax - Sitio.y) * (HeaderSHP.Box.Ymin - Sitio.y) > 0 Then
            InsideShapeBounds = False
            Exit Function
        End If

        InsideShapeBounds = True
    End Function

    ''' <summary>
    ''' Find the DBFRecord that corresponds to the specified point
    ''' </summary>
    ''' <param name="Sitio">The point to be looked for</param>
    ''' <returns>A DBFRecord if found, nothing otherwise</returns>
    ''' <remarks><b>Warning</b> uses the Bounds() method to exit early is the point is outside of 
    ''' the shape's geographic domain.
    ''' Function SacaAtributoV2(..) is recommended
    ''' </remarks>
    Public Function SacaAtributo(ByVal Sitio As PointType) As DBFRecord
        ' A linear scan in which the first record whose polygon holds the point wins. The result
        ' is the shared RecordDBF buffer, so the next read into this instance changes it.
        Dim n As Integer
        Select Case HeaderSHP.ShapeType
            Case TiposShape.Polygon, TiposShape.PolygonZ, TiposShape.PolygonM
            Case Else
                Return Nothing
        End Select

        If Not InsideShapeBounds(Sitio) Then
            Return Nothing
        Else
            For n = 1 To Me.NumRecords
                Me.LeeRecordSHP(n)
                If Me.RecordSHP.InsideShapePolygon(Sitio) Then
                    LeeRecordDBF(n)
                    Return Me.RecordDBF

                End If
            Next
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Find the DBFRecord that corresponds to the specified point
    ''' </summary>
    ''' <param name="Sitio">The point to be looked for</param>
    ''' <returns>A DBFRecord if found, nothing otherwise</returns>
    ''' <remarks>is faster than SacaAtributo(.)</remarks>
    Public Function SacaAtributoV3(ByVal Sitio As PointType) As DBFRecord
        ' The same scan over the copies OpenReadH cached, so it reads no file; without those
        ' copies the dictionary lookup throws KeyNotFoundException once there is a record. The
        ' result is the cached copy.
        Dim n As Integer
        Select Case HeaderSHP.ShapeType
            Case TiposShape.Polygon, TiposShape.PolygonZ, TiposShape.PolygonM
            Case Else
                Return Nothing
        End Select

        If Not InsideShapeBounds(Sitio) Then
            Return Nothing
        Else
            For n = 1 To Me.NumRecords()
                If recordShpList(n).InsideShapePolygon(Sitio) Then

                    Return recordDBFList(n)

                End If
            Next
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Find the DBFRecord that corresponds to the specified point using an
    ''' index to accelerate search
    ''' </summary>
    ''' <param name="Sitio">The point to be looked for</param>
    ''' <returns>A DBFRecord if found, nothing otherwise</returns>
    ''' <remarks> creates index bounds and updates current record </remarks>
    Public Function SacaAtributoPoligonosOrdenados(ByVal Sitio As PointType, ByVal Indicador() As Integer) As DBFRecord
        ' Static locals keep the last matching position and its records between calls on this
        ' instance, so each search starts where the previous hit was.
        Static currentRecord As Integer
        Static recordBase As New ShapeRecord(TiposShape.Polygon)
        Static snc As New DBFRecord(True, Me.NumCampos)

        Select Case HeaderSHP.ShapeType
            Case TiposShape.Polygon, TiposShape.PolygonZ, TiposShape.PolygonM
            Case Else
                Return Nothing
        End Select

        If Not InsideShapeBounds(Sitio) Then Return Nothing
        ' Indicador maps search positions 1 to NumRecords to record numbers, so its UBound must
        ' equal NumRecords.
        If UBound(Indicador) <> Me.NumRecords Then Throw New IndexOutOfRangeException("El arreglo de indicadores no tiene el tamaño correcto")


        ' The first call seeds the base from file record 1, not from Indicador(1).
        If currentRecord = 0 Then
            currentRecord = 1
            Me.LeeRecord(1)
            recordBase.Iguala(Me.RecordSHP)
            snc.Iguala(Me.RecordDBF)
        End If

        ' A hit on the base record returns the cached copy snc without reading the files.
        If recordBase.InsideShapePolygon(Sitio) Then
            Return snc
        End If

        ' Si no lo encuentra en el registro base explora en la vecindad del mimso
        ' acotando entre ...los que tengan indicador 1
        Dim step_ As Integer = 1
        Dim quedanPosiciones As Boolean = False

        ' Positions are tried outward from the base, alternating currentRecord - step and + step.
        ' With base 3 and 5 records the order is 2, 4, 1, 5, and at step 3 both sides leave the
        ' range and the loop ends.
        Do
            quedanPosiciones = False
            Dim izq As Integer = currentRecord - step_
            Dim der As Integer = currentRecord + step_
            If izq > 0 And izq <= Me.NumRecords Then
                Me.LeeRecordSHP(Indicador(izq))
                If Me.RecordSHP.InsideShapePolygon(Sitio) Then
                    Me.LeeRecordDBF(Indicador(izq))
                    currentRecord = izq
                    snc.Iguala(Me.RecordDBF)
                    recordBase.Iguala(Me.RecordSHP)
                    ' A hit here returns the live RecordDBF buffer and makes this position and its
                    ' records the new base.
                    Return RecordDBF
                End If
                quedanPosiciones = True
            End If
            If der > 0 And der <= Me.NumRecords Then
                Me.LeeRecordSHP(Indicador(der))
                If Me.RecordSHP.InsideShapePolygon(Sitio) Then
                    Me.LeeRecordDBF(Indicador(der))
                    currentRecord = der
                    snc.Iguala(Me.RecordDBF)
                    recordBase.Iguala(Me.RecordSHP)
                    Return RecordDBF
                End If
                quedanPosiciones = True
            End If
            step_ += 1
        Loop While quedanPosiciones

        Return Nothing
    End Function


    ''' <summary>
    ''' A word offset; LeeRecordSHP doubles it. A number missing from Pointer yields Nothing, which
    ''' CLng turns into 0.
    ''' </summary>
    Private Function OffsetRecordSHP(ByVal index As Integer) As Long
        OffsetRecordSHP = CLng(Pointer.Item(index))
    End Function

    ''' <summary>
    ''' With HeaderStructureLength 129 and RecordLength 21, record 3 starts at 129 + 2 * 21 = 171.
    ''' </summary>
    Private Function OffsetRecordDBF(ByVal index As Integer) As Long
        OffsetRecordDBF = HeaderDBF.HeaderStructureLength + (index - 1) * HeaderDBF.RecordLength
    End Function

    ''' <summary>
    ''' Skips the 100-byte header; each index entry is 8 bytes.
    ''' </summary>
    Private Function OffsetRecordSHX(ByVal index As Integer) As Long
        OffsetRecordSHX = 100 + (index - 1) * 8
    End Function

    ''' <summary>
    ''' One byte for the deletion flag plus each field length: fields of 10, 5 and 5 give 21.
    ''' </summary>
    Private Function ComputeRecordLength() As Integer
        Dim Length As Integer
        Dim n As Integer

        Length = 1
        For n = 1 To NumCampos
            Length = Length + Campos(n).FieldLength
        Next
        ComputeRecordLength = Length
    End Function

    ''' <summary>
    ''' Spreads numeric field values over one grid per field. ObjectSubdivision breaks each geometry
    ''' into weighted points, and each point adds value times weight to the cell holding it, so
    ''' cells accumulate sums. Returns error messages; when the list is empty the grids were written
    ''' to rasterBaseFileName_&lt;field&gt;.grd.
    ''' </summary>
    Public Function AcumulaEnRaster(ByVal nombreCampos As ArrayList, ByVal rasterBaseFileName As String, ByVal Nx As Short, ByVal Ny As Short) As ArrayList
        ' valida el tipo de shape
        Dim salida As New ArrayList
        Select Case CType(Me.ShapeType, TiposShape)
            Case TiposShape.Point, TiposShape.PolyLine, TiposShape.Polygon, TiposShape.PointM, TiposShape.PolyLineM, TiposShape.PolygonM
            Case Else
                salida.Add("El archivo shape no es del tipo adecuado")
                Return salida
        End Select

        'valida que existan los campos
        If nombreCampos.Count = 0 Then
            salida.Add("La lista de campos está vacía")
            Return salida
        End If

        Dim indCampos(nombreCampos.Count) As Integer
        For ii As Integer = 1 To nombreCampos.Count
            Dim st As String = Trim(nombreCampos(ii - 1).ToString)
            indCampos(ii) = Me.GetFieldIndex(st)
            If indCampos(ii) = 0 Then
                salida.Add("No existe el campo " & st)
            End If
        Next
        If salida.Count > 0 Then Return salida


        ' Valida la malla que va a crear
        Dim xmin As Double = Me.Bounds.Xmin
        Dim ymin As Double = Me.Bounds.Ymin
        Dim xmax As Double = Me.Bounds.Xmax
        Dim ymax As Double = Me.Bounds.Ymax
        ' Nx nodes span Nx - 1 intervals: a width of 100 with Nx 11 gives DX 10.
        Dim DX As Double = (xmax - xmin) / (Nx - 1)
        Dim DY As Double = (ymax - ymin) / (Ny - 1)

        ' Inicia un vector de mapas de tipo single
        Dim cantCampos As Integer = nombreCampos.Count

        Dim grids(cantCampos) As ModGRN
        For ii As Integer = 1 To cantCampos
            grids(ii) = New ModGRN(Enumeraciones.TipoVariable.TipoSingle, Nx, Ny, xmin, xmax, ymin, ymax, 1.0E+20, -1.0E+20)
        Next

        ' establece el paso
        Dim paso As Double = Math.Min(DX, DY) / 2
        If paso < 0.005 Then paso = 0.005

        ' Subdivide el arreglo
        RaiseEvent Avance(0)
        Dim sub1 As New ObjectSubdivision
        For ii As Integer = 1 To Me.NumRecords
            Me.LeeRecord(ii)
            sub1.Initialize(paso)
            sub1.Subdivide(Me.RecordSHP, 0)

            ' Por cada subcentroide acumula los valores que le corresponden
            For iv As Integer = 1 To sub1.NumPoints
                ' The cell is looked up in grid 1 only, since all grids share the same extent and
                ' size.
                Dim indices As Point = grids(1).SacaIndices(sub1.Point(iv).Posicion, TipoInterpolacion.LowerBounds)
                For jj As Integer = 1 To cantCampos
                    ' The raw field text goes through CDbl, so a blank or non-numeric value throws
                    ' here.
                    Dim valorNuevo As Double = CDbl(Me.RecordDBF.Valor(indCampos(jj))) * sub1.Point(iv).Peso
                    Dim valorGrid As Double = CDbl(grids(jj).GetZ(indices.X, indices.Y))
                    grids(jj).SetZValue(indices.X, indices.Y, valorNuevo + valorGrid)
                Next
            Next
            ' Progress is reported once per record as a share of NumRecords.
            RaiseEvent Avance(ii / Me.NumRecords * 100)
        Next
        RaiseEvent Avance(100)

        'fincalmente salva los rasters
        For ii As Integer = 1 To cantCampos
            ' Each grid is named after the base name and its trimmed field name.
            Dim nom As String = rasterBaseFileName & "_" & Trim(nombreCampos(ii - 1).ToString) & ".grd"
            grids(ii).WriteToFile(nom, VersionesGRNSoportadas.Surfer6Binario)
        Next

        Return salida 'esto es llegar al éxito
    End Function

    ''' <summary>
    ''' Acumulates  a value of a point over a raster
    ''' </summary>
    ''' <param name="datosgeo">A Shape file name</param>
    ''' <param name="nombreCampos">A list of numeric fields in the Shape file</param>
    ''' <returns> A list of errors, should be empty if rasterization suceeds</returns>
    ''' <remarks>For each point in the Shape file and each numeric field specified in the input 
    ''' ArrayList nombreCampos the sub rasterizes the correspoding value over a 
    ''' raster that has the same name as the numeric field but has a ".grd" extension.
    ''' Takes the size of the grid and the discretization step on the edges from the shape file
    ''' </remarks>
    Public Shared Function RasterizaShape(ByVal datosgeo As String, ByVal nombreCampos As ArrayList, ByVal Dx As Double, ByVal Dy As Double, ByVal tipoVar As Enumeraciones.TipoVariable) As ArrayList
        ' Opens the given shapefile itself and, at every grid node inside the polygons, stores the
        ' attributes of the first polygon that holds the node; nodes outside keep their initial
        ' value. Returns error messages, and an empty list means the grids were written next to
        ' the input file.
        Dim Salida As New ArrayList
        Dim shp As New Shape
        Dim StDIR As String
        Dim NCampos As Integer
        Dim indCampos() As Integer
        Dim st As String
        Dim Xmin As Double
        Dim Ymin As Double
        Dim Xmax As Double
        Dim Ymax As Double
        Dim ResX As Integer
        Dim ResY As Integer
        Dim NX As Short
        Dim NY As Short
        Dim numGrids As Integer
        Dim aGrids() As ModGRN
        Dim Covered As Integer
        Dim n As Integer

        'abre el shape
        If Not shp.OpenRead(datosgeo) Then
            Salida.Add("Archivo shape incorrecto. El proceso termina")
            Return Salida
        End If


        'verifica que el shape sea tipo Polígono
        Select Case CType(shp.ShapeType, TiposShape)
            Case TiposShape.Polygon, TiposShape.PolygonZ, TiposShape.PolygonM
                    'nada
            Case Else
                shp.Close()
                Salida.Add("El archivo shape no es tipo polígono")
                Return Salida
        End Select

        'verifica que existan los campos
        NCampos = nombreCampos.Count
        ReDim indCampos(NCampos)
        For n = 1 To NCampos
            st = Trim(nombreCampos.Item(n - 1).ToString)
            indCampos(n) = shp.GetFieldIndex(st)
            If indCampos(n) = 0 Then
                Salida.Add("No existe el campo " & st)
            End If
        Next
        If Salida.Count > 0 Then
            shp.Close()
            Return Salida
        End If

        'determina la resolución del raster
        Xmin = shp.Bounds().Xmin
        Ymin = shp.Bounds().Ymin
        Xmax = shp.Bounds().Xmax
        Ymax = shp.Bounds().Ymax
        ' Nodes per axis are span / step + 1: a width of 100 with Dx 10 gives 11.
        ResX = CInt((Xmax - Xmin) / Dx + 1)
        ResY = CInt((Ymax - Ymin) / Dy + 1)
        ' CShort throws OverflowException above 32767 nodes, which is reported as an error instead
        ' of propagating.
        Try
            NX = CShort(ResX)
            NY = CShort(ResY)
        Catch ex As Exception
            Salida.Add(ex.Message)
            shp.Close()
            Return Salida
        End Try

        'crea los GRN
        numGrids = nombreCampos.Count()
        ReDim aGrids(numGrids)
        For n = 1 To numGrids
            aGrids(n) = New ModGRN(tipoVar, NX, NY, Xmin, Xmax, Ymin, Ymax, 0, 0)
        Next
        Covered = 0

        'loop para el barridos sobre los puntos de la malla
        For x As Integer = 1 To NX
            For y As Integer = 1 To NY
                Dim Punto As New PointType
                Punto = aGrids(1).GetCoordinates(x, y)

                'si el punto está dentro del shape, deposita los valores
                If shp.InsideShape(Punto) Then
                    Dim atributos As New DBFRecord(True, shp.NumCampos())
                    atributos = shp.SacaAtributo(Punto)
                    For n = 1 To numGrids
                        Dim valorNum As Double = CDbl(atributos.Valor(indCampos(n)))
                        aGrids(n).SetZValue(x, y, valorNum)
                    Next
                End If
                Covered += 1
                ' Progress is reported per node as a share of NX * NY.
                RaiseEvent Avance(Covered / (CDbl(NX) * CDbl(NY)) * 100)
            Next
        Next

        ' Almacena el archivo
        StDIR = Path.GetDirectoryName(datosgeo)
        For x As Integer = 1 To numGrids
            Dim expSt As String = ""
            ' Single grids are saved as .grd and other types as .grn, named after the field.
            If tipoVar = Enumeraciones.TipoVariable.TipoSingle Then
                expSt = Path.Combine(StDIR, Trim(nombreCampos.Item(x - 1).ToString) & ".grd")
            Else
                expSt = Path.Combine(StDIR, Trim(nombreCampos.Item(x - 1).ToString) & ".grn")
            End If
            aGrids(x).WriteToFile(expSt, VersionesGRNSoportadas.Surfer6Binario)
        Next
        shp.Close()
        Return Salida 'esto es llegar al éxito
    End Function

    ''' <summary>
    ''' Works on Point files only, with "SUMA" or "PROMEDIO" in any case and a field matched by
    ''' exact name; otherwise it returns Nothing. Each point's value divided by FactorDivisivo goes
    ''' to its closest cell, where sums add up and averages are kept as running means.
    ''' </summary>
    Public Function RasterizaViejo(ByVal ArchBase As String, ByVal Dx As Single, ByVal DY As Single, ByVal Campo As String, ByVal Operacion As String, ByVal FactorDivisivo As Single) As MapaBIL
        Dim n As Integer
        Dim Xmin As Double
        Dim Ymin As Double
        Dim Xmax As Double
        Dim Ymax As Double
        Dim NumX As Integer
        Dim NumY As Integer
        Dim X As Double
        Dim Y As Double

        Dim Mapa As New MapaBIL
        Dim Punto As PointType
        Dim Valor As Single
        Dim PosCampo As Integer
        Dim Target As Point
        Dim comp As Single
        Dim Operador As String
        Dim numPuntos(,) As Integer

        Target = New Point
        ReDim numPuntos(0, 0)
        Operador = UCase(Operacion)

        If Me.ShapeType <> TiposShape.Point Then
            Return Nothing
        End If
        If Operador <> "SUMA" AndAlso Operador <> "PROMEDIO" Then
            Return Nothing
        End If
        PosCampo = 0
        For n = 1 To NumCampos
            If Campos(n).Nombre = Campo Then
                PosCampo = n
                Exit For
            End If
        Next
        If PosCampo = 0 Then
            Return Nothing
        End If

        Mapa.OpenCreate(ArchBase)
        Xmin = HeaderSHP.Box.Xmin
        Ymax = HeaderSHP.Box.Ymax
        Xmax = HeaderSHP.Box.Xmax
        Ymin = HeaderSHP.Box.Ymin

        ' One extra node on each axis beyond span / step: a width of 100 with Dx 10 gives 12
        ' columns.
        NumX = CInt((Xmax - Xmin) / Dx + 2)
        NumY = CInt((Ymax - Ymin) / DY + 2)
        X = Xmin + (NumX - 1) * Dx
        Y = Ymax - (NumY - 1) * DY

        ' The map's origin is its top-left corner (Xmin, Ymax), so the row step is negative.
        Mapa.LlenaHeaders("I", NumY, NumX, 32, Xmin, Ymax, Dx, -DY)
        If Operador = "PROMEDIO" Then
            ' Point counts per cell are needed only for the running mean.
            ReDim numPuntos(NumX, NumY)
        End If
        For n = 1 To NumRecords
            Me.LeeRecordSHP(n)
            Me.LeeRecordDBF(n)
            Punto = Me.RecordSHP.GetPoint(1, 0)
            Target = Mapa.SacaIndices(CSng(Punto.x), CSng(Punto.y), TipoInterpolacion.Closest)
            Valor = CSng(Me.RecordDBF.mvarValor(PosCampo)) / FactorDivisivo
            Select Case Operador
                Case "SUMA"
                    Mapa.AddToPoint(Target.X, Target.Y, Valor)
                Case "PROMEDIO"
                    comp = CSng(Mapa.GetPoint(Target.X, Target.Y))
                    ' Running mean: a cell holding 4 from one point that receives 10 becomes (4 *
                    ' 1 + 10) / 2 = 7, and its count becomes 2.
                    Valor = (comp * numPuntos(Target.X, Target.Y) + Valor) / (numPuntos(Target.X, Target.Y) + 1)
                    numPuntos(Target.X, Target.Y) += 1
                    Mapa.PutPoint(Target.X, Target.Y, Valor)
                Case Else
            End Select
        Next
        Return Mapa
    End Function

End Class
