' Models a parametric earthquake scenario whose intensity at any point is computed on demand from
' an attenuation model rather than stored. EscenarioParametrico holds the source geometry,
' magnitude, origin and a set of polygons that choose which attenuation model applies at a point.
' GetIntensity turns a point into an RJB distance and a depth, then evaluates the chosen model at
' one of the periods held by DatosExtraParametrico. GeneraCabezas must run after the source data
' are set, because it calls GetIntensity to build one grid header per intensity and moment, and
' the drawing, grid and Write methods read those headers. Read and Write share one binary record
' layout whose length field lets GetLengthNextScenario step over a record; DatosExtraParametrico
' must be filled first, since Read checks model indices against it.
Imports System.IO
Imports System.Drawing
Imports WELTEZO.FileTypes.ModGRN
Imports WELTEZO.FileTypes

Imports Crisis.Geometry
Imports Crisis.Attenuation.Attenuation
Imports Crisis.GeneralClasses.Clases

Imports Crisis.GeneralFunctions
Imports Crisis.GeneralFunctions.Enumerations
Imports Crisis.Graph2
Imports WELTEZO.RandomFunctions

''' <summary>
''' Arrays here are used from index 1 with index 0 unused, except mvarImo, whose element 0 is
''' meaningful.
''' </summary>
Public Class EscenarioParametrico
    ''' <summary>
    ''' Indexed (intensity, moment), both from 1. Each entry is a clone of the scenario grid with
    ''' its own Zlo and Zhi, and GetIntensity reads the entry to decide whether a point lies inside.
    ''' </summary>
    Private mvarCabeza(,) As FileTypes.GridHeader
    Private mvarFoco As ParamJB
    Private mvarOrigen As PointType
    Private mvarMagnitud As Double
    Private mvarTipoFuente As Enumerations.TipoSource
    Private mvarK1 As Double
    Private mvarK2 As Double
    ''' <summary>
    ''' Index 0 holds the model used for points outside every polygon; index i holds the model index
    ''' for polygon i. Values index Atenua.mvarAtMod.
    ''' </summary>
    Private mvarImo() As Short
    Private mvarPolate() As Poligono   '1 a n
    ''' <summary>
    ''' Assigned by reference from the constructor argument, so several scenarios can share one
    ''' instance.
    ''' </summary>
    Private Atenua As New DatosExtraParametrico
    Private mvarNumIntensities As Integer
    Private mvarFrequency As Double = 0
    Private mvarName As String = ""
    'Inicizalizar el escenario paramétrico. 
    Public Sub Close()
        ReDim mvarImo(0)
        ReDim mvarCabeza(0, 0)
        Atenua.Close()
    End Sub
    ''' <summary>
    ''' Builds an empty scenario to be filled by Read. mvarCabeza gets no elements, so header
    ''' lookups fail until Read runs GeneraCabezas. The intensity count is the upper bound of the
    ''' periods, which are stored from index 1.
    ''' </summary>
    Public Sub New(ByVal newExtraData As DatosExtraParametrico)
        mvarNumIntensities = VBUtils.UBound(newExtraData.mvarPeriodo)
        ReDim mvarCabeza(-1, -1)
        mvarFoco = New ParamJB
        mvarOrigen = New PointType
        mvarMagnitud = 0
        mvarTipoFuente = Enumerations.TipoSource.ALEATORY
        mvarK1 = 0
        mvarK2 = 0
        Atenua = newExtraData
        ReDim mvarImo(0)
        mvarImo(0) = 0
        ReDim mvarPolate(0)
        mvarPolate(0) = New Poligono(0)
    End Sub
    ''' <summary>
    ''' Copies the source data, then builds the headers last, because GeneraCabezas calls
    ''' GetIntensity, which needs the focus, origin, polygons and models already in place. Imo and
    ''' PolAte must reach index NPolAte; PolAte(0) is not read.
    ''' </summary>
    Public Sub New(ByVal grdHeader As FileTypes.GridHeader, ByVal foco As ParamJB,
                   ByVal newOrigen As PointType, ByVal newMag As Double, ByVal newTipo As Enumerations.TipoSource,
                   ByVal newK1 As Double, ByVal newK2 As Double, ByVal NPolAte As Integer, ByVal Imo() As Short,
                   ByVal PolAte() As Poligono, ByVal newExtraData As DatosExtraParametrico,
                   ByVal newFrecuency As Double, ByVal newName As String)
        mvarFrequency = newFrecuency
        mvarName = newName

        mvarNumIntensities = VBUtils.UBound(newExtraData.mvarPeriodo)
        mvarFoco = New ParamJB
        mvarFoco.IgualaCon(foco)
        mvarOrigen = New PointType(newOrigen)
        mvarMagnitud = newMag
        mvarTipoFuente = newTipo
        mvarK1 = newK1
        mvarK2 = newK2
        Atenua = newExtraData

        ReDim mvarPolate(NPolAte)
        ReDim mvarImo(NPolAte)
        For i = 0 To NPolAte
            mvarImo(i) = Imo(i)
        Next
        For i = 1 To NPolAte
            mvarPolate(i) = New Poligono(PolAte(i))
        Next

        GeneraCabezas(grdHeader)
    End Sub
    Public ReadOnly Property Frequency() As Double
        Get
            Return mvarFrequency
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return mvarName
        End Get
    End Property
    Public Function CurrentScenarioHeader(numIntensity As Integer, numMoment As Integer) As FileTypes.GridHeader
        Return mvarCabeza(numIntensity, numMoment)
    End Function
    ''' <summary>
    ''' Colours every pixel by converting it to map coordinates and computing its intensity, with
    ''' the colour scale bounded by the header's Zlo and Zhi. An existing bitmap is reused and
    ''' overwritten, and pixels outside the grid get intensity 0.
    ''' </summary>
    Public Sub DrawBitMap(ByRef g As Crisis.Graph2.GraficaWELTEZO, numIntensity As Integer, numMoment As Integer, clr As ColorStructure)
        If (g.BM Is Nothing) Then
            g.BM = New Bitmap(g.EscalaPixels.Width, g.EscalaPixels.Height)
        End If
        Dim curGeomGridHeader As GridHeader = CurrentScenarioHeader(numIntensity, numMoment)

        Dim logP As New PointType
        Dim currentIntensity As Double
        Dim curColor As Color
        For i = 0 To g.EscalaPixels.Width - 1
            For j = 0 To g.EscalaPixels.Height - 1
                logP.x = g.PixToLogX(i)
                logP.y = g.PixToLogY(j)
                currentIntensity = GetIntensity(logP, numIntensity, numMoment)
                curColor = clr.GetColor(currentIntensity, curGeomGridHeader.Zhi, curGeomGridHeader.Zlo)
                g.BM.SetPixel(i, j, curColor)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Returns 0 for points outside the header's grid. Inside, the distance uses the point
    ''' normalised against the scenario origin, while the polygon lookup uses the raw position. A
    ''' point inside polygon 2 uses mvarImo(2); a point in none (lookup result 0 or less) uses
    ''' mvarImo(0).
    ''' </summary>
    Public Function GetIntensity(Position As PointType, numIntensity As Integer, numMoment As Integer) As Double
        Dim curPoint As New PointType
        If mvarCabeza(numIntensity, numMoment).InsideGrid(Position) Then
            curPoint = New PointType(Position.KiloNormaliza(mvarOrigen))
            Dim imo As Integer
            Dim nusi As Integer = Poligono.InsideArrayOfPolygons(Position, mvarPolate, False)
            If nusi <= 0 Then imo = mvarImo(0) Else imo = mvarImo(nusi)
            Dim rdJB As Double = mvarFoco.SacaRDCalaca(mvarTipoFuente, mvarK1, mvarK2, Atenua.mvarAtMod(imo).TipoDis, curPoint, mvarMagnitud,
                                                       Enumerations.TipoDistancia.RJB, True)
            Dim prof As Double = mvarFoco.SacaProf(curPoint)
            Dim vAleat As VariableAleatoria = Atenua.mvarAtMod(imo).Calaca(Atenua.mvarPeriodo(numIntensity), mvarMagnitud, rdJB, prof)
            ' Moment 1 is the central value of the predicted random variable and moment 2 is its
            ' dispersion, which is why NumMoments is 2.
            Select Case numMoment
                Case 1
                    Return vAleat.Central
                Case 2
                    Return vAleat.Dispersion
                Case Else
                    Throw New IndexOutOfRangeException("No hay momento mayor que 2 en sismo paramétrico")
            End Select
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Resizes the caller's array to (Nx, Ny) and fills it from index 1, so row 0 and column 0 stay
    ''' at 0.
    ''' </summary>
    Public Sub GetIntensityGrid(ByRef grid(,) As Double, numIntensity As Integer, numMoment As Integer)
        Dim curHeader As GridHeader = mvarCabeza(numIntensity, numMoment)
        ReDim grid(curHeader.Nx, curHeader.Ny)
        For i = 1 To curHeader.Nx
            For j = 1 To curHeader.Ny
                Dim curPoint As PointType = curHeader.GetCoordinates(i, j)
                grid(i, j) = GetIntensity(curPoint, numIntensity, numMoment)
            Next
        Next
    End Sub
    Public ReadOnly Property NumIntensities As Integer
        Get
            Return mvarNumIntensities
        End Get
    End Property
    Public ReadOnly Property NumMoments As Integer
        Get
            Return 2
        End Get
    End Property
    ''' <summary>
    ''' Reads one record in the order Write emits it, then regenerates the headers. Atenua must
    ''' already hold its models, since every model index read is checked against it. numIntensities
    ''' must not exceed its period count, because GeneraCabezas evaluates each period.
    ''' </summary>
    Public Sub Read(ByRef fs As FileStream, numIntensities As Integer)
        Dim dirIni As New PointType
        Dim V1 As New PointType
        Dim V2 As New PointType
        Dim V3 As New PointType
        Dim testTri As New Triangulo

        mvarNumIntensities = numIntensities

        Dim br As New BinaryReader(fs)
        mvarName = br.ReadString
        mvarFrequency = br.ReadDouble
        Dim grdHeader As GridHeader = GridHeader.Read(fs)
        ' The record length written by Write; it is consumed here only to keep the reader aligned.
        Dim polySize As Integer = br.ReadInt32()

        mvarMagnitud = br.ReadDouble()  'Magnitud
        dirIni.x = br.ReadDouble()
        dirIni.y = br.ReadDouble()
        dirIni.z = br.ReadDouble()
        V1.x = br.ReadDouble()
        V1.y = br.ReadDouble()
        V1.z = br.ReadDouble()
        V2.x = br.ReadDouble()
        V2.y = br.ReadDouble()
        V2.z = br.ReadDouble()
        V3.x = br.ReadDouble()
        V3.y = br.ReadDouble()
        V3.z = br.ReadDouble()
        ' The three xyz triples form the source triangle, which together with dirIni defines the
        ' focus.
        testTri = Triangulo.LlenaConVertices(V1, V2, V3)
        mvarFoco = New ParamJB(testTri, dirIni, 0, 0, 1, 1)

        mvarOrigen.x = br.ReadDouble() 'Origen
        mvarOrigen.y = br.ReadDouble()
        mvarOrigen.z = br.ReadDouble()
        mvarTipoFuente = br.ReadInt32() 'Tipo de Fuente
        mvarK1 = br.ReadDouble() 'K1
        mvarK2 = br.ReadDouble() 'K2
        '***************************************************************
        Dim NV As Integer
        Dim x As Double
        Dim y As Double

        Dim imo As Integer
        imo = br.ReadInt32()
        ' This becomes mvarImo(0), the model used outside all polygons.
        If imo < 0 OrElse imo > VBUtils.UBound(Atenua.mvarAtMod) Then
            Throw New InvalidDataException("Índice de modelo de atenuación fuera de rango")
        End If
        Dim NumPolateVirtual As Integer = br.ReadInt32() 'Num Polígonos Sism o Zona atenuación
        ' Each polygon takes at least 8 bytes (vertex count and model index), so a count above the
        ' remaining bytes divided by 8 cannot be met by the stream.
        If NumPolateVirtual < 0 OrElse NumPolateVirtual > (fs.Length - fs.Position) \ 8 Then
            Throw New InvalidDataException("Número de polígonos fuera de rango")
        End If
        ReDim mvarPolate(NumPolateVirtual)
        ReDim mvarImo(NumPolateVirtual)
        mvarImo(0) = imo
        For j = 1 To NumPolateVirtual
            NV = br.ReadInt32
            ' Each vertex is two doubles, 16 bytes.
            If NV < 0 OrElse NV > (fs.Length - fs.Position) \ 16 Then
                Throw New InvalidDataException("Número de vértices fuera de rango")
            End If
            mvarPolate(j) = New Poligono(NV)
            For V = 1 To NV
                x = br.ReadDouble
                y = br.ReadDouble
                mvarPolate(j).AddVertice(V, New PointType(x, y, 0))
            Next
            Dim imoPoligono As Integer = br.ReadInt32
            If imoPoligono < 0 OrElse imoPoligono > VBUtils.UBound(Atenua.mvarAtMod) Then
                Throw New InvalidDataException("Índice de modelo de atenuación fuera de rango")
            End If
            mvarImo(j) = imoPoligono
        Next
        '*********************************************8
        GeneraCabezas(grdHeader)
    End Sub
    ''' <summary>
    ''' Zhi is taken as the intensity at the grid centre and Zlo as the intensity at the (Xlo, Ylo)
    ''' corner, not from a scan of all nodes. For example, Xlo=0, Xhi=100, Ylo=0, Yhi=40 gives a
    ''' centre of (50, 20). Each header must be assigned before its GetIntensity calls, because
    ''' GetIntensity tests InsideGrid on that same entry.
    ''' </summary>
    Public Sub GeneraCabezas(ByVal gh As FileTypes.GridHeader)
        Dim centerPoint As New PointType
        centerPoint.x = (gh.Xhi + gh.Xlo) / 2
        centerPoint.y = (gh.Yhi + gh.Ylo) / 2
        centerPoint.z = 0
        ReDim mvarCabeza(NumIntensities, NumMoments)
        For numIntensity = 1 To NumIntensities
            For numMoment As Integer = 1 To NumMoments
                mvarCabeza(numIntensity, numMoment) = New GridHeader
                mvarCabeza(numIntensity, numMoment) = gh.SuperClon
                Dim maxZ As Double = GetIntensity(centerPoint, numIntensity, numMoment)
                Dim cornerPoint As New PointType(gh.Xlo, gh.Ylo, 0)
                Dim minZ As Double = GetIntensity(cornerPoint, numIntensity, numMoment)
                mvarCabeza(numIntensity, numMoment).SetZhi(maxZ)
                mvarCabeza(numIntensity, numMoment).SetZlo(minZ)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Needs mvarCabeza(1, 1), so the headers must already exist. Only that header is written; Read
    ''' rebuilds the others from the grid and the source data.
    ''' </summary>
    Public Sub Write(ByRef fs As FileStream)
        Dim bw As New BinaryWriter(fs)
        'OJO. al final introduzco la longitud antes de la cabecera
        Dim initPos As Long = fs.Position
        bw.Write(mvarName)
        bw.Write(mvarFrequency)
        ' Bytes taken by the name string, with its length prefix, and the frequency double.
        Dim gridHeaderLength As Long = fs.Position - initPos

        bw.Write(getID(VersionesGRNSoportadas.Surfer6Binario))
        bw.Write(mvarCabeza(1, 1).Nx)
        bw.Write(mvarCabeza(1, 1).Ny)
        bw.Write(mvarCabeza(1, 1).Xlo)
        bw.Write(mvarCabeza(1, 1).Xhi)
        bw.Write(mvarCabeza(1, 1).Ylo)
        bw.Write(mvarCabeza(1, 1).Yhi)
        bw.Write(mvarCabeza(1, 1).Zlo)
        bw.Write(mvarCabeza(1, 1).Zhi)

        ' Total record length measured from the record's start: name and frequency, the grid
        ' header, 4 for this length field itself, 8 for magnitude, 24 for direction, 72 for three
        ' vertices, 24 for origin, 4 for source type, 16 for K1 and K2, and 4 each for the default
        ' model index and the polygon count.
        Dim polyGridLength As Integer = gridHeaderLength + Surfer6HeaderLength()
        polyGridLength += 4 + 8
        polyGridLength += 24 + 72 + 24 'Coordenadas foco
        polyGridLength += 4                                     'Tipo fuente
        polyGridLength += 16                                    'K1 K2
        polyGridLength += 4 + 4

        ' Each polygon adds its vertex count, 16 bytes per vertex and its model index; a polygon
        ' with 5 vertices adds 4 + 80 + 4 = 88.
        For numPolygon As Integer = 1 To NumPolate
            polyGridLength += 4
            Dim numVertex As Integer = Me(numPolygon)
            For k As Integer = 1 To numVertex
                polyGridLength += 16
            Next
            polyGridLength += 4
        Next

        bw.Write(polyGridLength)

        bw.Write(mvarMagnitud)                  'Magnitud
        bw.Write(mvarFoco.Centro.x)             'Directriz
        bw.Write(mvarFoco.Centro.y)
        bw.Write(mvarFoco.Centro.z)
        For i = 1 To 3
            bw.Write(mvarFoco.VectorUnitario(i).x) 'Vértices del foco
            bw.Write(mvarFoco.VectorUnitario(i).y)
            bw.Write(mvarFoco.VectorUnitario(i).z)
        Next
        bw.Write(mvarOrigen.x)      'Origen
        bw.Write(mvarOrigen.y)
        bw.Write(mvarOrigen.z)
        ' Written as Int32 so that Read can use ReadInt32; the same holds for the Short model
        ' indices below.
        bw.Write(CInt(mvarTipoFuente))    'Tipo de Fuente
        bw.Write(mvarK1)            'K1
        bw.Write(mvarK2)            'K2
        bw.Write(CInt(mvarImo(0)))
        bw.Write(NumPolate)                 'Polígono sísmico y Datos Atenuación
        For j = 1 To NumPolate
            ' Me(j) is the default NumVertices property.
            bw.Write(Me(j))
            For V = 1 To Me(j)
                bw.Write(mvarPolate(j).Vertice(V).x)
                bw.Write(mvarPolate(j).Vertice(V).y)
            Next
            bw.Write(CInt(mvarImo(j)))
        Next

    End Sub
    ''' <summary>
    ''' Polygons start at index 1, so the upper bound equals the polygon count.
    ''' </summary>
    Public ReadOnly Property NumPolate() As Integer
        Get
            If mvarPolate Is Nothing Then
                Return 0
            Else
                Return VBUtils.UBound(mvarPolate)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 when there are no polygons or the index is past the last one.
    ''' </summary>
    Default Public ReadOnly Property NumVertices(ByVal polygonIndex As Integer) As Integer
        Get
            If Me.NumPolate <= 0 Or polygonIndex > Me.NumPolate Then
                NumVertices = 0
            Else
                Return mvarPolate(polygonIndex).Nver
            End If
        End Get
    End Property
    Public ReadOnly Property Magnitud() As Double
        Get
            Return mvarMagnitud
        End Get
    End Property
    Public ReadOnly Property Foco() As ParamJB
        Get
            Return mvarFoco
        End Get
    End Property

    Public ReadOnly Property Origen() As PointType
        Get
            Return mvarOrigen
        End Get
    End Property

    Public ReadOnly Property TipoFuente() As Enumerations.TipoSource
        Get
            Return mvarTipoFuente
        End Get
    End Property


    Public ReadOnly Property K1() As Double
        Get
            Return mvarK1
        End Get
    End Property

    Public ReadOnly Property K2() As Double
        Get
            Return mvarK2
        End Get
    End Property
    Public ReadOnly Property Imo(ByVal index As Integer) As Integer
        Get
            Return mvarImo(index)
        End Get
    End Property
    ''' <summary>
    ''' Reads the record's leading name, frequency, grid header and length field, and stores the
    ''' name and frequency in this instance as a side effect. The stream is left just after the
    ''' length field, but the length counts from the record's start, so skipping a record needs the
    ''' position saved before this call.
    ''' </summary>
    Public Function GetLengthNextScenario(ByRef fs As FileStream) As Long
        Dim br As New BinaryReader(fs)
        Dim curGridHeader As New GridHeader
        Dim curName As String = br.ReadString
        Dim curFrequency As Double = br.ReadDouble
        mvarName = curName
        mvarFrequency = curFrequency
        curGridHeader = GridHeader.Read(fs)
        Dim length As Integer = br.ReadInt32
        Return length
    End Function
End Class
''' <summary>
''' Attenuation models and periods shared by parametric scenarios, both stored from index 1. A
''' scenario's intensity index selects a period, and its polygon model index selects a model.
''' </summary>
Public Class DatosExtraParametrico
    Friend Parametros(,) As Double
    Friend mvarAtMod() As ModeloAtenuacion
    Friend mvarPeriodo() As Double
    Public Sub New()
        ReDim mvarAtMod(0)
        ReDim mvarPeriodo(0)
    End Sub
    ''' <summary>
    ''' Copies elements 1 through the upper bound of each array; element 0 of the inputs is not
    ''' read.
    ''' </summary>
    Public Sub New(ByVal atMod() As ModeloAtenuacion, ByVal newPeriodos() As Double)
        Dim i As Integer
        Dim j As Integer
        i = VBUtils.UBound(atMod)
        ReDim mvarAtMod(i)
        For j = 1 To i
            mvarAtMod(j) = New ModeloAtenuacion
            mvarAtMod(j) = atMod(j)
        Next j
        i = VBUtils.UBound(newPeriodos)
        ReDim mvarPeriodo(i)
        For j = 1 To i
            mvarPeriodo(j) = newPeriodos(j)
        Next
    End Sub
    Public Sub Close()
        ReDim Parametros(0, 0)
        ReDim mvarAtMod(0)
        ReDim mvarPeriodo(0)
    End Sub

    ''' <summary>
    ''' Reads the models, then numIntensities periods, in the order Write uses. The period count is
    ''' not stored in the stream, so the caller must supply it. If any model reports errors, it
    ''' returns False before reading the periods, leaving the stream after the models and
    ''' mvarPeriodo unchanged.
    ''' </summary>
    Public Function Read(ByVal br As BinaryReader, numIntensities As Integer) As Boolean
        Dim tablaErrores As New ArrayList
        tablaErrores = LeeModelos(br)
        If tablaErrores.Count > 0 Then Return False

        ReDim mvarPeriodo(numIntensities)
        Dim i As Integer
        For i = 1 To numIntensities
            mvarPeriodo(i) = br.ReadDouble
        Next i
        Return True
    End Function

    Public Sub Write(ByVal bw As BinaryWriter)
        WriteModelos(bw)
        WritePeriodos(bw)
    End Sub
    ''' <summary>
    ''' Per model: built-in type, four parameters, WAmaxBI, unit coefficient and the model name
    ''' without its path. The table follows only when the type is 0.
    ''' </summary>
    Private Sub WriteModelos(ByVal bw As BinaryWriter)
        Dim nMod As Integer
        Dim i As Integer
        Dim ncur As Integer

        nMod = VBUtils.UBound(mvarAtMod)
        bw.Write(nMod)
        For i = 1 To nMod
            bw.Write(CInt(mvarAtMod(i).TipoBuiltIn))
            For ncur = 0 To 3
                bw.Write(mvarAtMod(i).Parametros(ncur))
            Next ncur
            bw.Write(mvarAtMod(i).WAmaxBI)
            bw.Write(mvarAtMod(i).CoefUnidades)
            bw.Write(Crisis.GeneralFunctions.Text.QuitaPath(mvarAtMod(i).NombreModelo))
            If mvarAtMod(i).TipoBuiltIn = 0 Then mvarAtMod(i).WriteTablaBinaria(bw)
        Next i
    End Sub

    ''' <summary>
    ''' Reads each model in the layout WriteModelos produces and collects the errors reported by
    ''' every model's table reader, continuing through all models rather than stopping at the first.
    ''' </summary>
    Private Function LeeModelos(ByVal br As BinaryReader) As ArrayList
        Dim NMod As Integer
        Dim ePrin As Integer
        Dim i As Integer
        Dim TablaErrores As New ArrayList
        Dim ordenadasParaLeer(1) As Ordenadas

        ordenadasParaLeer(1).Llena(1, 1000, 0.3, "nada")

        NMod = br.ReadInt32
        ' A model needs at least 53 bytes: 4 for the type, six doubles (48) and at least 1 for the
        ' name's length prefix. The check is skipped on streams that cannot seek.
        If NMod < 0 OrElse (br.BaseStream.CanSeek AndAlso NMod > (br.BaseStream.Length - br.BaseStream.Position) \ 53) Then
            Throw New InvalidDataException("Número de modelos de atenuación fuera de rango")
        End If
        ReDim mvarAtMod(NMod)
        For i = 1 To NMod
            mvarAtMod(i) = New ModeloAtenuacion
            mvarAtMod(i).Initialize(0, 0, 0)
            mvarAtMod(i).TipoBuiltIn = br.ReadInt32
            mvarAtMod(i).Parametros(0) = br.ReadDouble
            mvarAtMod(i).Parametros(1) = br.ReadDouble
            mvarAtMod(i).Parametros(2) = br.ReadDouble
            mvarAtMod(i).Parametros(3) = br.ReadDouble
            mvarAtMod(i).WAmaxBI = br.ReadDouble
            mvarAtMod(i).CoefUnidades = br.ReadDouble
            mvarAtMod(i).NombreModelo = br.ReadString()
            Dim erroresModelo As ArrayList = mvarAtMod(i).LlenaTablaAtenuacionBinaria(br, ordenadasParaLeer)
            If erroresModelo.Count > 0 Then
                For ePrin = 0 To erroresModelo.Count - 1
                    TablaErrores.Add(erroresModelo(ePrin))
                Next
            End If
        Next i
        Return TablaErrores
    End Function

    ''' <summary>
    ''' Writes no count; Read relies on its caller to supply it.
    ''' </summary>
    Private Sub WritePeriodos(ByVal bw As BinaryWriter)
        Dim nIntensidades As Integer
        Dim i As Integer

        nIntensidades = VBUtils.UBound(mvarPeriodo)
        For i = 1 To nIntensidades
            bw.Write(mvarPeriodo(i))
        Next i
    End Sub
End Class
