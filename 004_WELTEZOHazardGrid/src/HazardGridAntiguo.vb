' Reads and writes a binary file of hazard scenario grids, where each scenario stores one grid per
' intensity measure and statistical moment, and turns those scenarios into hazard maps for chosen
' return periods. The OpenWrite methods set the header state and create the file, AddGRN,
' AddSismoPar or AddSismoParFromCRISIS then append each scenario's data, and UpdateBounds and
' Close finish it. On the reading side, ReadScenario loads one scenario at a time into
' ScenarioGrids, and mvarCurrentScenario records which one is loaded, so repeated queries for the
' same scenario skip the file. The three modes (normal, linear, parametric) share this layout but
' differ in how a scenario's grids are stored and rebuilt.
Imports System.Drawing
Imports WELTEZO.FileTypes
Imports WELTEZO.FileTypes.Enumeraciones
Imports WELTEZO.RandomFunctions
Imports Crisis.Geometry
Imports Crisis.Attenuation.Attenuation
Imports Crisis.GeneralClasses.Clases
Imports Crisis.Graph2
Imports Crisis.GeneralFunctions.Interpolation
Imports Crisis.GeneralFunctions.Text

Partial Public Class HazardGridAntiguo
  ''' <summary>
  ''' Despite its name, it is used only as the base 10 when ComputeHazardMapsNormal rounds the
  ''' intensity range to whole powers of ten.
  ''' </summary>
  Const Rmax As Double = 10

  ''' <summary>
  ''' Fixed width in bytes of each scenario name in the file header. Longer names are cut to this
  ''' width and shorter ones are padded with zero bytes.
  ''' </summary>
  Public Const NumBytesNombre As Integer = 40
  Private mvarVariableType As TipoVariable
  Private mvarHazardType As TipoAmenaza
  Private mvarModo As TipoAME
  Private mvarRandomType As TipoDistribucion
  Private mvarNumIntensities As Integer
  Private mvarNumScenarios As Integer
  Private mvarNumMoments As Integer
  Private mvarFrequency() As Double
  Private mvarScenarioName() As String
  ''' <summary>
  ''' One-based byte offsets of each scenario's data in the stream. ReadScenario subtracts 1 before
  ''' seeking.
  ''' </summary>
  Private mvarPointers() As Long
  Private mvarFile As String
  Private mvarActive As Boolean
  Private mvarFs As System.IO.FileStream

  ''' <summary>
  ''' Zero means no scenario is loaded, which makes the next read load from the file.
  ''' </summary>
  Private mvarCurrentScenario As Integer

  ''' <summary>
  ''' Indexed (intensity, moment) from 1. It holds only the grids of the scenario named by
  ''' mvarCurrentScenario.
  ''' </summary>
  Private ScenarioGrids(,) As ModGRN
  Private Parametros(,) As Double
  Private mvarAtMod() As ModeloAtenuacion
  Private mvarPeriodo() As Double

  ''' <summary>
  ''' Parametric mode keeps the loaded event here. Its Encabezado serves as the grid header for
  ''' every intensity and moment.
  ''' </summary>
  Private mvarSismoPar As New SismoParametrico

  Public MetaDatos As New MetadatosCAPRA.MetaDatosCAPRA

  Public ReadOnly Property Modo() As TipoAME
    Get
      Return mvarModo
    End Get
  End Property
  Public ReadOnly Property FileName() As String
    Get
      Return mvarFile
    End Get
  End Property
  Public ReadOnly Property HazardType() As TipoAmenaza
    Get
      Return mvarHazardType
    End Get
  End Property
  Public ReadOnly Property NumIntensities() As Integer
    Get
      Return mvarNumIntensities
    End Get
  End Property
  Public ReadOnly Property NumScenarios() As Integer
    Get
      Return mvarNumScenarios
    End Get
  End Property
  Public ReadOnly Property NumMoments() As Integer
    Get
      Return mvarNumMoments
    End Get
  End Property
  ''' <summary>
  ''' Default property, so an instance can be indexed directly. Scenario indices run from 1, and any
  ''' index outside 1..NumScenarios yields a frequency of 0 instead of an exception.
  ''' </summary>
  Default Public ReadOnly Property Frequency(ByVal index As Integer) As Double
    Get
      If index > 0 And index <= NumScenarios Then
        Return mvarFrequency(index)
      Else
        Return 0
      End If
    End Get
  End Property
  Public ReadOnly Property ScenarioName(ByVal index As Integer) As String
    Get
      If index > 0 And index <= NumScenarios Then
        Return mvarScenarioName(index)
      Else
        Return Nothing
      End If
    End Get
  End Property
  Public ReadOnly Property RandomVariableType() As TipoDistribucion
    Get
      Return mvarRandomType
    End Get
  End Property
  Public ReadOnly Property CurrentScenario() As Integer
    Get
      Return mvarCurrentScenario
    End Get
  End Property
  ''' <summary>
  ''' In parametric mode both indices are ignored because all grids share the event header. Any mode
  ''' not listed returns Nothing.
  ''' </summary>
  Public ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader
    Get
      Select Case mvarModo
        Case TipoAME.Parametrico
          Return mvarSismoPar.Encabezado
        Case TipoAME.Normal, TipoAME.Lineal
          Return ScenarioGrids(NumIntensity, NumMoment).MyGridHeader
        Case Else
          Return Nothing
      End Select
    End Get
  End Property
  Public Property Active() As Boolean
    Get
      Return mvarActive
    End Get
    Set(ByVal Value As Boolean)
      mvarActive = Value
    End Set
  End Property
  ''' <summary>
  ''' Attenuation models, periods and the parametric event have meaning only in parametric mode, so
  ''' the other modes get Nothing here.
  ''' </summary>
  Public ReadOnly Property AttenuationModels() As ModeloAtenuacion()
    Get
      If mvarModo = TipoAME.Parametrico Then
        Return mvarAtMod
      Else
        Return Nothing
      End If
    End Get
  End Property
  Public ReadOnly Property Periodos() As Double()
    Get
      If mvarModo = TipoAME.Parametrico Then
        Return mvarPeriodo
      Else
        Return Nothing
      End If
    End Get
  End Property
  Public ReadOnly Property EscenarioParametrico() As SismoParametrico
    Get
      If mvarModo = TipoAME.Parametrico Then
        Return mvarSismoPar
      Else
        Return Nothing
      End If
    End Get
  End Property
  Public ReadOnly Property VariableType() As TipoVariable
    Get
      Return mvarVariableType
    End Get
  End Property

  ''' <summary>
  ''' Samples a loaded grid at an arbitrary position. Invalid scenario, intensity or moment indices
  ''' return the sentinel -10000, while a valid request whose position lies outside the grid returns
  ''' 0.
  ''' </summary>
  Public Function GetIntensidad(ByVal NumScenario As Integer, _
                  ByVal NumInt As Integer, _
                  ByVal NumMoment As Integer, _
                  ByVal Posicion As PointType, _
                  ByVal Argumentos() As Double) As Double
    If NumScenario <= 0 Or NumScenario > NumScenarios Then
      GetIntensidad = -10000
    ElseIf NumInt <= 0 Or NumInt > NumIntensities Then
      GetIntensidad = -10000
    ElseIf NumMoment <= 0 Or NumMoment > NumMoments Then
      GetIntensidad = -10000
    Else
      ' Loading another scenario replaces ScenarioGrids, so alternating between scenarios re-reads
      ' the file on every switch.
      If NumScenario <> mvarCurrentScenario Then ReadScenario(NumScenario)
      ' In linear mode, a point inside the grid leads to the exception below instead of a value.
      If ScenarioGrids(NumInt, NumMoment).InsideGrid(Posicion) Then
        Select Case mvarModo
          Case TipoAME.Normal, TipoAME.Parametrico
            GetIntensidad = _
              ScenarioGrids(NumInt, NumMoment).GetZValue(Posicion, 3)
          Case TipoAME.Lineal
            Throw New System.InvalidCastException("Ya no se soporta esto")
        End Select
      Else
        GetIntensidad = 0
      End If
    End If
  End Function

  ''' <summary>
  ''' Fills Grid with every node of one scenario grid, 1-based. The index-0 row and column stay 0
  ''' after ReDim.
  ''' </summary>
  Public Sub GetIntensityGrid(ByRef Grid(,) As Double, ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer)
    If numScenario <= 0 Or numScenario > NumScenarios Then _
      Throw New System.IndexOutOfRangeException("An invalid scenario number was requested")

    If numIntensity <= 0 Or numIntensity > NumIntensities Then _
      Throw New System.IndexOutOfRangeException("An invalid intensity measure was requested")

    If numMoment <= 0 Or numMoment > NumMoments Then _
      Throw New System.IndexOutOfRangeException("An invalid moment number was requested")

    If numScenario <> mvarCurrentScenario Then ReadScenario(numScenario, True)

    Dim cabeza As GridHeader = CurrentScenarioGridHeader(numIntensity, numMoment)
    ' The size comes from the header, which in parametric mode is the event header shared by all
    ' intensities and moments.
    ReDim Grid(0 To cabeza.Nx, 0 To cabeza.Ny)

    For j As Integer = 1 To cabeza.Nx
      For k As Integer = 1 To cabeza.Ny
        Grid(j, k) = GetIntensidadIJ(numScenario, numIntensity, numMoment, j, k)
      Next
    Next

  End Sub

  ''' <summary>
  ''' Reads one node by column and row without interpolation. It uses the same -10000 sentinel as
  ''' GetIntensidad for bad scenario, intensity or moment indices, and returns 0 for a node outside
  ''' the grid.
  ''' </summary>
  Public Function GetIntensidadIJ(ByVal NumScenario As Integer, _
    ByVal NumInt As Integer, _
    ByVal NumMoment As Integer, _
    ByVal IXColumn As Integer, ByVal JYRow As Integer) As Double
    If NumScenario <= 0 Or NumScenario > NumScenarios Then
      GetIntensidadIJ = -10000
    ElseIf NumInt <= 0 Or NumInt > NumIntensities Then
      GetIntensidadIJ = -10000
    ElseIf NumMoment <= 0 Or NumMoment > NumMoments Then
      GetIntensidadIJ = -10000
    Else
      ' Loads the scenario on demand, so callers may pass any valid scenario without calling
      ' ReadScenario first.
      If NumScenario <> mvarCurrentScenario Then ReadScenario(NumScenario, True)
      If IXColumn <= 0 Or IXColumn > ScenarioGrids(NumInt, NumMoment).Nx Then
        GetIntensidadIJ = 0
      ElseIf JYRow <= 0 Or JYRow > ScenarioGrids(NumInt, NumMoment).Ny Then
        GetIntensidadIJ = 0
      Else
        Select Case mvarModo
          Case TipoAME.Parametrico, TipoAME.Normal, TipoAME.Lineal
            'Ver cómo se envía regresa tipo estat al calcular
            GetIntensidadIJ = ScenarioGrids(NumInt, NumMoment).GetZ(IXColumn, JYRow)
        End Select
      End If
    End If
  End Function
  ''' <summary>
  ''' Makes this instance mirror newHG's header, scenario tables and parametric data. The FileStream
  ''' reference is shared rather than reopened, so reads through either instance move the same file
  ''' position, and closing one closes the stream for both.
  ''' </summary>
  Public Sub IgualaCon(ByVal newHG As HazardGridAntiguo)
    Dim j As Integer
    Dim k As Integer
    Dim NumMoments As Integer
    Dim NumScenarios As Integer

    mvarVariableType = newHG.mvarVariableType
    mvarHazardType = newHG.mvarHazardType
    mvarRandomType = newHG.mvarRandomType
    mvarNumIntensities = newHG.mvarNumIntensities
    mvarNumScenarios = newHG.mvarNumScenarios
    mvarNumMoments = newHG.mvarNumMoments
    mvarModo = newHG.mvarModo

    ' All three tables are sized from the frequency array's upper bound, and are copied from index
    ' 1 like the rest of the class.
    ReDim mvarFrequency(VBUtils.UBound(newHG.mvarFrequency))
    ReDim mvarScenarioName(VBUtils.UBound(newHG.mvarFrequency))
    ReDim mvarPointers(VBUtils.UBound(newHG.mvarFrequency))

    For j = 1 To VBUtils.UBound(newHG.mvarFrequency)
      mvarFrequency(j) = newHG.mvarFrequency(j)
      mvarScenarioName(j) = newHG.mvarScenarioName(j)
      mvarPointers(j) = newHG.mvarPointers(j)
    Next j

    mvarFile = newHG.mvarFile
    mvarFs = newHG.mvarFs
    ' The copy starts with no scenario loaded, so the next read loads it from the shared file.
    mvarCurrentScenario = 0

    ' In parametric mode the models, periods and event are copied, and grids are rebuilt later by
    ' ReadScenario. The other modes copy only grid type and header for each grid, not the node
    ' values.
    If mvarModo = TipoAME.Parametrico Then
      ReDim mvarAtMod(VBUtils.UBound(newHG.mvarAtMod))
      For j = 1 To VBUtils.UBound(mvarAtMod)
        mvarAtMod(j) = Nothing
        mvarAtMod(j) = newHG.mvarAtMod(j)
      Next
      ReDim mvarPeriodo(VBUtils.UBound(newHG.mvarPeriodo))
      For j = 1 To VBUtils.UBound(newHG.mvarPeriodo)
        mvarPeriodo(j) = newHG.mvarPeriodo(j)
      Next
      mvarSismoPar.IgualaCon(newHG.mvarSismoPar)
    ElseIf newHG.ScenarioGrids Is Nothing Then
      Exit Sub
    Else
      NumScenarios = VBUtils.UBound(newHG.ScenarioGrids, 1)
      NumMoments = VBUtils.UBound(newHG.ScenarioGrids, 2)

      ReDim ScenarioGrids(NumScenarios, NumMoments)
      For j = 1 To NumScenarios
        For k = 1 To NumMoments
          Me.ScenarioGrids(j, k) = New ModGRN(newHG.ScenarioGrids(j, k).Tipo, newHG.ScenarioGrids(j, k).MyGridHeader)
        Next k
      Next j
    End If
  End Sub
  ''' <summary>
  ''' Starts a new normal-mode file, and the arrays passed in must hold entries 1..newNumScenarios.
  ''' After this call, scenarios are appended with AddGRN: for each scenario, one grid per intensity
  ''' and, within each intensity, one per moment. That is the order ReadScenario reads them back.
  ''' </summary>
  Public Sub OpenWrite(ByVal Archivo As String, _
                       ByVal newVariableType As TipoVariable, _
                       ByVal newHazardtype As TipoAmenaza, _
                       ByVal newRandomType As TipoDistribucion, _
                       ByVal newNumIntenisities As Integer, _
                       ByVal newNumScenarios As Integer, _
                       ByVal newNumMoments As Integer, _
                       ByVal newFrec() As Double, _
                       ByVal newName() As String, _
                       ByVal newMetadatos As MetadatosCAPRA.MetaDatosCAPRA)

    MetaDatos = newMetadatos.SuperClon  'newMetadatos debería ser un metadato CON EL NOMBRE DE SER UNA AME TIPO GRILLA
    mvarVariableType = newVariableType
    mvarModo = TipoAME.Normal
    mvarHazardType = newHazardtype
    mvarRandomType = newRandomType
    mvarNumIntensities = newNumIntenisities
    mvarNumScenarios = newNumScenarios
    mvarNumMoments = newNumMoments

    ' Index 0 is unused, because scenarios are numbered from 1 throughout the class.
    ReDim mvarFrequency(0 To mvarNumScenarios)
    ReDim mvarScenarioName(0 To mvarNumScenarios)
    For j As Integer = 1 To mvarNumScenarios
      Me.mvarFrequency(j) = newFrec(j)
      Me.mvarScenarioName(j) = newName(j)
    Next

    ' Nothing is loaded yet, and the header is written next with the file opened for writing only.
    mvarCurrentScenario = 0
    'Si recibe una lista de escenarios, tiene que escribirlos

    WriteBase(Archivo)
  End Sub

  ''' <summary>
  ''' Same as OpenWrite but sets linear mode. In this mode each grid is a list of points with three
  ''' rows: X in row 1, Y in row 2 and the value in row 3. AddGRN enforces the three-row shape.
  ''' </summary>
  Public Sub OpenWriteLineal(ByVal Archivo As String, _
                             ByVal newVariableType As TipoVariable, _
                             ByVal newHazardtype As TipoAmenaza, _
                             ByVal newRandomType As TipoDistribucion, _
                             ByVal newNumIntenisities As Integer, _
                             ByVal newNumScenarios As Integer, _
                             ByVal newNumMoments As Integer, _
                             ByVal newFrec() As Double, _
                             ByVal newName() As String, _
                             ByVal newMetadatos As MetadatosCAPRA.MetaDatosCAPRA)

    MetaDatos = newMetadatos.SuperClon  'newMetadatos debería ser un metadato CON EL NOMBRE DE SER UNA AME TIPO GRILLA
    mvarVariableType = newVariableType
    mvarModo = TipoAME.Lineal
    mvarHazardType = newHazardtype
    mvarRandomType = newRandomType
    mvarNumIntensities = newNumIntenisities
    mvarNumScenarios = newNumScenarios
    mvarNumMoments = newNumMoments

    ReDim mvarFrequency(0 To mvarNumScenarios)
    ReDim mvarScenarioName(0 To mvarNumScenarios)
    For j As Integer = 1 To mvarNumScenarios
      Me.mvarFrequency(j) = newFrec(j)
      Me.mvarScenarioName(j) = newName(j)
    Next

    mvarCurrentScenario = 0
    'Si recibe una lista de escenarios, tiene que escribirlos

    WriteBase(Archivo)
  End Sub

  ''' <summary>
  ''' Starts a parametric earthquake file. The header, then the attenuation models, then the periods
  ''' are written to the stream in that order, so a reader must consume them in the same order.
  ''' </summary>
  Public Sub OpenWriteParametrico(ByVal Archivo As String, _
                                  ByVal newVariableType As TipoVariable, _
                                  ByVal newHazardtype As TipoAmenaza, _
                                  ByVal newRandomType As TipoDistribucion, _
                                  ByVal newNumScenarios As Integer, _
                                  ByVal newNumMoments As Integer, _
                                  ByVal newFrec() As Double, _
                                  ByVal newName() As String, _
                                  ByVal AtMod() As ModeloAtenuacion, _
                                  ByVal Periodos() As Double, _
                                  ByVal newMetadatos As MetadatosCAPRA.MetaDatosCAPRA)
    'Ningún parámetro incluye indicación de la intensidad tipo y el momento a generar
    'ya que el control que genera ese informacion es la capa que realiza la adquisición
    'de la amenaza

    If Not newHazardtype = TipoAmenaza.Sismo Then Throw New System.InvalidCastException("La amenaza paramétrica sólo se ha definido para sismo")

    MetaDatos = newMetadatos.SuperClon  'newMetadatos debería ser un metadato CON EL NOMBRE DE SER UNA AME TIPO GRILLA
    mvarVariableType = newVariableType
    mvarModo = TipoAME.Parametrico
    mvarHazardType = newHazardtype
    mvarRandomType = newRandomType
    ' The number of intensities is the number of periods, one intensity per period. WritePeriodos
    ' therefore needs to write no count of its own.
    mvarNumIntensities = VBUtils.UBound(Periodos)
    mvarNumScenarios = newNumScenarios
    mvarNumMoments = newNumMoments

    ReDim mvarFrequency(0 To mvarNumScenarios)
    ReDim mvarScenarioName(0 To mvarNumScenarios)
    Dim j As Integer
    For j = 1 To mvarNumScenarios
      Me.mvarFrequency(j) = newFrec(j)
      Me.mvarScenarioName(j) = newName(j)
    Next

    mvarCurrentScenario = 0
    'Si recibe una lista de escenarios, tiene que escribirlos

    WriteBase(Archivo)

    ' Each model slot is reset and initialized before it receives the caller's model.
    Dim i As Integer = VBUtils.UBound(AtMod)
    ReDim mvarAtMod(i)
    For j = 1 To i
      mvarAtMod(j) = Nothing
      mvarAtMod(j).Initialize(0, 0, 0)
      mvarAtMod(j) = AtMod(j)
    Next j

    ' Models go right after the scenario table, before the periods.
    WriteModelos()

    ReDim mvarPeriodo(0 To VBUtils.UBound(Periodos))
    For j = 1 To VBUtils.UBound(Periodos)
      mvarPeriodo(j) = Periodos(j)
    Next j

    ' Appends the periods as bare doubles with no length prefix.
    WritePeriodos()

  End Sub

  ''Add one map for next scenario
  Public Sub AddGRN(ByVal G As ModGRN)
    ' Parametric files store events rather than grids, so grids can't be added to them. Linear
    ' files require exactly three rows per grid.
    If Me.mvarModo = TipoAME.Parametrico Then Throw New System.InvalidCastException("Método no implementado para amenaza paramétrica")
    If mvarModo = TipoAME.Lineal And Not G.Ny = 3 Then Throw New System.InvalidCastException("Tratando de escribir un AME lineal con Ny<>3")
    ' Appends at the current stream position. Each call adds the next grid of the scenario being
    ' written, in intensity-then-moment order.
    G.WriteNextGRN(Me.mvarFs, VersionesGRNSoportadas.GridV4x)
  End Sub
  ''' <summary>
  ''' Writes one parametric earthquake event directly. The record holds a format identifier, the
  ''' grid header, a byte length, and then the event's magnitude, focus geometry, origin and
  ''' attenuation region polygons.
  ''' </summary>
  Public Sub AddSismoParFromCRISIS(ByVal Cabeza As GridHeader, _
                                   ByVal Magnitud As Double, _
                                   ByVal Foco As Crisis.GeneralClasses.Clases.ParamJB, _
                                   ByVal Origen As PointType, _
                                   ByVal Region As Crisis.GeneralClasses.Clases.RegionSismo)
    ' Only parametric earthquake files accept this record.
    If Not (Me.mvarModo = TipoAME.Parametrico And Me.mvarHazardType = TipoAmenaza.Sismo) Then Throw New System.InvalidCastException("Método implementado solamente para sismo paramétrico")
    Dim x As System.IO.BinaryWriter = New System.IO.BinaryWriter(Me.mvarFs)
    Dim largo As Integer
    Dim ipol, i, j As Integer

    x.Write(ModGRN.getID(VersionesGRNSoportadas.Surfer6Binario))

    'informacion del grid sobre el que está el sismo paramétrico
    x.Write(Cabeza.Nx)
    x.Write(Cabeza.Ny)
    x.Write(Cabeza.Xlo)
    x.Write(Cabeza.Xhi)
    x.Write(Cabeza.Ylo)
    x.Write(Cabeza.Yhi)
    x.Write(Cabeza.Zlo)
    x.Write(Cabeza.Zhi)

    'largo del header
    largo = ModGRN.Surfer6HeaderLength
    ' Each step matches the size of a field written after the length. The first 4 is the Int32
    ' length field itself, 8 is the magnitude, 3*8 the focus centre, 3*24 the three unit vectors
    ' and 3*8 the origin. Then come 4 for the source type, 16 for the two Rrup coefficients, 4 for
    ' Imo(0) and 4 for the polygon count. A region with one 4-vertex polygon adds 4 + 4*16 + 4 =
    ' 72 bytes in the loop below.
    largo += 4
    largo += 8
    largo += 3 * 8
    largo += 3 * 24
    largo += 3 * 8
    largo += 4
    largo += 16
    largo += 4
    largo += 4
    For ipol = 1 To Region.Npolate
      largo += 4
      For i = 1 To Region.PolAte(ipol).Nver
        largo += 16
      Next i
      largo += 4
    Next ipol
    ' The length is written before the data it measures, so it must be computed in full from the
    ' region first.
    x.Write(largo)

    x.Write(Magnitud)
    x.Write(Foco.Centro.x)
    x.Write(Foco.Centro.y)
    x.Write(Foco.Centro.z)
    For j = 1 To 3
      x.Write(Foco.VectorUnitario(j).x)
      x.Write(Foco.VectorUnitario(j).y)
      x.Write(Foco.VectorUnitario(j).z)
    Next j
    x.Write(Origen.x)
    x.Write(Origen.y)
    x.Write(Origen.z)
    ' Each polygon is written as its vertex count, its vertices as X,Y double pairs, and then its
    ' Imo value. This matches the byte count computed above.
    x.Write(CType(Region.TipoFuente, Integer))
    x.Write(Region.Rrup_K1)
    x.Write(Region.Rrup_K2)
    x.Write(CType(Region.Imo(0), Integer))
    x.Write(CType(Region.Npolate, Integer))
    For ipol = 1 To Region.Npolate
      x.Write(Region.PolAte(ipol).Nver)
      For i = 1 To Region.PolAte(ipol).Nver
        x.Write(CDbl(Region.PolAte(ipol).Vertice(i).x))
        x.Write(CDbl(Region.PolAte(ipol).Vertice(i).y))
      Next i
      x.Write(CType(Region.Imo(ipol), Integer))
    Next ipol
  End Sub
  ''' <summary>
  ''' Delegates the record layout to SismoParametrico.Write and appends it at the current stream
  ''' position.
  ''' </summary>
  Public Sub AddSismoPar(ByVal newSismoPar As SismoParametrico)
    If Not (Me.mvarModo = TipoAME.Parametrico And Me.mvarHazardType = TipoAmenaza.Sismo) Then Throw New System.InvalidCastException("Método implementado solamente para sismo paramétrico")
    newSismoPar.Write(Me.mvarFs)
  End Sub

  ''' <summary>
  ''' Resets the header state and releases the stream and the parametric event. Any other instance
  ''' that shares this stream through IgualaCon loses it as well.
  ''' </summary>
  Public Sub Close()
    mvarVariableType = Nothing
    mvarHazardType = TipoAmenaza.Vacia
    mvarRandomType = Nothing
    mvarNumIntensities = Nothing
    mvarNumScenarios = Nothing
    mvarNumMoments = Nothing
    ReDim mvarFrequency(0)
    ReDim mvarScenarioName(0)
    ReDim mvarPointers(0)
    mvarFile = ""
    ' mvarFs must have been set by an open. Calling Close on a fresh instance fails here.
    mvarFs.Close()
    mvarSismoPar.Close()
  End Sub
  ''' <summary>
  ''' Writes the metadata block with the given bounds at the end of the file. Closing the
  ''' BinaryWriter also closes mvarFs, so this must be the last write before Close.
  ''' </summary>
  Public Sub UpdateBounds(ByVal newBounds As BoundingBox)
    If mvarFs Is Nothing Then Throw New System.InvalidCastException("Error trying to update bounds of an AME not opened for writing")
    If Not mvarFs.CanWrite Then Throw New System.InvalidCastException("Error trying to update bounds of an AME not opened for writing")

    ' Min and Max sort the corners, so a box given with swapped minimum and maximum still yields
    ' correct west/east and south/north bounds.
    MetaDatos.WestBound = System.Math.Min(newBounds.Xmax, newBounds.Xmin)
    MetaDatos.EastBound = System.Math.Max(newBounds.Xmax, newBounds.Xmin)
    MetaDatos.SouthBound = System.Math.Min(newBounds.Ymax, newBounds.Ymin)
    MetaDatos.NorthBound = System.Math.Max(newBounds.Ymax, newBounds.Ymin)

    ' The metadata always goes after everything already written, whatever the current position.
    mvarFs.Position = mvarFs.Length
    Dim binaryWriter As System.IO.BinaryWriter = New System.IO.BinaryWriter(mvarFs)
    MetaDatos.escribirBinario(binaryWriter)
    binaryWriter.Close()

  End Sub

  ''' <summary>
  ''' Loads scenario NumScenario into ScenarioGrids and records it as current. Reading the scenario
  ''' that is already loaded returns at once, and an out-of-range number returns without changing
  ''' anything.
  ''' </summary>
  Public Sub ReadScenario(ByVal NumScenario As Integer, Optional ByVal preparaKriging As Boolean = True)
    If NumScenario = mvarCurrentScenario Then Exit Sub

    Dim j As Integer
    Dim k As Integer
    Dim escI As Integer
    Dim escJ As Integer

    Dim binaryReader As System.IO.BinaryReader
    ' An invalid number leaves both ScenarioGrids and mvarCurrentScenario as they were.
    If NumScenario <= 0 Or NumScenario > NumScenarios Then Exit Sub
    Select Case mvarModo
      Case TipoAME.Parametrico
        binaryReader = New System.IO.BinaryReader(mvarFs)
        ' Parametric scenarios store one event, not grids. After the event is read, each intensity
        ' and moment grid is computed node by node from it.
        ReDim ScenarioGrids(0 To mvarNumIntensities, 0 To mvarNumMoments)
        'Voy a ir moviendo el puntero del archivo, no voy a hacer cosas como posición i, j!!!
        mvarFs.Position = mvarPointers(NumScenario) - 1

        Dim minZ As Double
        Dim maxZ As Double
        'Leer la información del sismo paramétrico
        mvarSismoPar.Lee(mvarFs)
        ' Each node's value comes from the event evaluated at the node coordinates with the
        ' attenuation models and periods. The running minimum and maximum become the grid's Zlo
        ' and Zhi.
        For escI = 1 To mvarNumIntensities
          For escJ = 1 To mvarNumMoments
            ' The grid takes its size and extent from the event header just read.
            ScenarioGrids(escI, escJ) = New ModGRN(5, CurrentScenarioGridHeader(escI, escJ).Nx, CurrentScenarioGridHeader(escI, escJ).Ny, mvarSismoPar.Encabezado.Xlo, mvarSismoPar.Encabezado.Xhi, mvarSismoPar.Encabezado.Ylo, mvarSismoPar.Encabezado.Yhi, 0, 0)
            ScenarioGrids(escI, escJ).ResizeGrid()

            ' Starting at +1e20 and -1e20 makes the first computed value set both limits.
            minZ = 1.0E+20
            maxZ = -1.0E+20

            'Acá se llena el grid con paramétricos!
            For j = 1 To ScenarioGrids(escI, escJ).Nx
              For k = 1 To ScenarioGrids(escI, escJ).Ny
                Dim posicion As PointType = ScenarioGrids(escI, escJ).GetCoordinates(j, k)
                Dim z As Double = mvarSismoPar.GetIntensidad(posicion, escI, escJ, mvarAtMod, mvarPeriodo)
                ScenarioGrids(escI, escJ).SetZValue(j, k, z)
                minZ = System.Math.Min(z, minZ)
                maxZ = System.Math.Max(z, maxZ)
              Next k
            Next j
            ScenarioGrids(escI, escJ).SetZhi(maxZ)
            ScenarioGrids(escI, escJ).SetZlo(minZ)
          Next escJ
        Next escI

      ' Normal and linear scenarios are read back as consecutive grids, intensity-major. That is
      ' the order they were appended in with AddGRN.
      Case TipoAME.Normal
        binaryReader = New System.IO.BinaryReader(mvarFs)
        ReDim ScenarioGrids(0 To mvarNumIntensities, 0 To mvarNumMoments)

        mvarFs.Position = mvarPointers(NumScenario) - 1
        For escI = 1 To mvarNumIntensities
          For escJ = 1 To mvarNumMoments
            ScenarioGrids(escI, escJ) = New ModGRN(mvarVariableType)
            ScenarioGrids(escI, escJ).ReadNextBinaryGRN(Me.mvarFs)
          Next
        Next

      ' Linear grids are read the same way. Their three-row point layout is interpreted by the
      ' callers.
      Case TipoAME.Lineal
        ReDim ScenarioGrids(0 To mvarNumIntensities, 0 To mvarNumMoments)
        Dim IOStream As System.IO.BinaryReader
        IOStream = New System.IO.BinaryReader(mvarFs)
        mvarFs.Position = mvarPointers(NumScenario) - 1
        For escI = 1 To mvarNumIntensities
          For escJ = 1 To mvarNumMoments
            ScenarioGrids(escI, escJ) = New ModGRN(mvarVariableType)
            ScenarioGrids(escI, escJ).ReadNextBinaryGRN(Me.mvarFs)
          Next
        Next
    End Select
    ' Set only after a successful load, so an exception while reading leaves the previous number
    ' with partly replaced grids.
    mvarCurrentScenario = NumScenario

  End Sub

  ''' <summary>
  ''' Dispatches on mode. Parametric and normal both work on regular grids sampled at the
  ''' computation grid nodes, while linear mode needs its point-list path.
  ''' </summary>
  Public Function ComputeHazardMaps(ByVal ComputationGrid As MallaCalculo, _
              ByVal NumIntensity As Integer, _
              ByVal ReturnPeriod() As Double, _
              ByVal NumIntensityPoints As Integer, _
              ByVal Zini As Double, ByVal Zfin As Double) As ModGRN()
    Select Case mvarModo
      Case TipoAME.Parametrico, TipoAME.Normal
        Return ComputeHazardMapsNormal(ComputationGrid, NumIntensity, ReturnPeriod, NumIntensityPoints, Zini, Zfin)
      Case TipoAME.Lineal
        Return ComputeHazardMapsLineal(ComputationGrid, NumIntensity, ReturnPeriod, NumIntensityPoints, Zini, Zfin)
      Case Else
        Throw New System.InvalidCastException("No se reconoce el mode del AME")
    End Select
  End Function

  ''' <summary>
  ''' Reads every scenario in turn to build a header that covers all of them for one intensity and
  ''' moment. The header is the union of the extents, the Z ranges, and the largest Nx and Ny.
  ''' </summary>
  Public Function GetBoundsXYZ(ByVal NumIntensity As Integer, _
                ByVal NumMoment As Integer) As GridHeader
    Dim currentScenatioNumber As Integer = mvarCurrentScenario
    Dim j As Integer
    Dim current As GridHeader = New GridHeader
    Dim xlo As Double = 1.0E+20
    Dim xhi As Double = -1.0E+20
    Dim ylo As Double = 1.0E+20
    Dim yhi As Double = -1.0E+20
    Dim zlo As Double = 1.0E+20
    Dim zhi As Double = -1.0E+20
    Dim nx As Short = 0
    Dim ny As Short = 0

    ' This loop replaces the loaded scenario on every pass, so it costs one full read per
    ' scenario.
    For j = 1 To NumScenarios
      ReadScenario(j, False)
      current = CurrentScenarioGridHeader(NumIntensity, NumMoment)
      xlo = Math.Min(xlo, current.Xlo)
      ylo = Math.Min(ylo, current.Ylo)
      xhi = Math.Max(xhi, current.Xhi)
      yhi = Math.Max(yhi, current.Yhi)
      zlo = Math.Min(zlo, current.Zlo)
      zhi = Math.Max(zhi, current.Zhi)
      nx = Math.Max(nx, current.Nx)
      ny = Math.Max(ny, current.Ny)
    Next

    ' Restores the scenario that was loaded before. If none was, ReadScenario(0) exits early and
    ' the last scenario read stays loaded.
    ReadScenario(currentScenatioNumber)
    Return New GridHeader(nx, ny, xlo, xhi, ylo, yhi, zlo, zhi)

  End Function

  ''' <summary>
  ''' Draws one grid of a scenario into the chart. The scenario is loaded first if it differs from
  ''' the current one.
  ''' </summary>
  Public Sub DrawBitMap(ByRef grafWELTEZO As GraficaWELTEZO, _
              ByVal numEscenario As Integer, _
              ByVal numIntensity As Integer, _
              ByVal numMoment As Integer)
    ' The scenario must be loaded before ScenarioGrids is indexed below.
    If CurrentScenario <> numEscenario Then ReadScenario(numEscenario)

    Select Case mvarModo
      Case TipoAME.Normal, TipoAME.Parametrico
        grafWELTEZO.DibujaGRN(ScenarioGrids(numIntensity, numMoment), ColorStructure.DefaultStructure(255), 0)
        Exit Sub
      Case TipoAME.Lineal
      Case Else
        Exit Sub
    End Select

    Dim CellSizeZone As Double = ScenarioGrids(numIntensity, numMoment).Ancho
    Dim PixelsOgD As Double = grafWELTEZO.EscalaLogica.Width
    Dim ratio As Double = PixelsOgD / CellSizeZone
    Dim pixSize As Integer
    If ratio > 0.25 Then
      pixSize = 1
    Else
      pixSize = 2
    End If
  End Sub

  ''' <summary>
  ''' Builds hazard maps from a linear file whose grids are point lists. It accumulates exceedance
  ''' rates per point, interpolates an intensity for each return period, writes those points to a
  ''' temporary linear file, reopens it, and samples it on the computation grid.
  ''' </summary>
  Private Function ComputeHazardMapsLineal(ByVal ComputationGrid As MallaCalculo, _
  ByVal NumIntensity As Integer, _
  ByVal ReturnPeriod() As Double, _
  ByVal NumIntensityPoints As Integer, _
  ByVal Zini As Double, ByVal Zfin As Double) As ModGRN()

    Dim NumReturnP As Integer = VBUtils.UBound(ReturnPeriod)
    If NumReturnP <= 0 Then Return Nothing
    Dim newMaxZ As Ordenadas
    ' The intensity levels span three times the requested upper limit down to a lower limit. For
    ' example, Zfin = 100 and Zini = 0 give 300 and 0.3, and Zini = 0.9 instead gives a lower
    ' limit of 0.3.
    Dim Zmax As Double = 3 * Zfin
    Dim Zmin As Double
    If Zini <= 0 Then
      Zmin = Zmax / 1000.0
    Else
      Zmin = Zini / 3.0
    End If


    ' The number of levels is set through the type, Ordenadas.SetNA, and not through this
    ' instance.
    newMaxZ.Llena(Zmin, Zmax, 1, "Nothing")
    Ordenadas.SetNA(NumIntensityPoints)

    ' Point coordinates are taken from scenario 1 and moment 1 only. Every scenario is assumed to
    ' list the same points in the same order.
    ReadScenario(1)
    Dim cabeza As GridHeader = CurrentScenarioGridHeader(NumIntensity, 1)
    Dim numx As Integer = cabeza.Nx
    ' Both arrays are sized by the point count numx, because they hold the X and Y of each point.
    Dim coorX(0 To numx) As Double
    Dim coorY(0 To numx) As Double

    'Aquí lo que puede pasar es que voy a guardar [Escenarios][4]  (ojo, supone una AME con todas las posición en el mismo vector .. caso lineal!

    For ix As Integer = 1 To numx
      coorX(ix) = Me.GetIntensidadIJ(1, NumIntensity, 1, ix, 1)
      coorY(ix) = Me.GetIntensidadIJ(1, NumIntensity, 1, ix, 2)
    Next
    Dim curveIntensity(0 To numx, 0 To NumIntensityPoints) As Double

    ' Each point's intensity is modelled with this distribution type. Its central value is moment
    ' 1 and its dispersion is moment 2, both taken from row 3.
    Dim rand As New VariableAleatoria(RandomVariableType)
    'Para cada escenario i ....
    For escenario As Integer = 1 To NumScenarios
      'Para cada punto j a calcular
      For punto As Integer = 1 To numx
        rand.Central = Me.GetIntensidadIJ(escenario, NumIntensity, 1, punto, 3)
        rand.Dispersion = Me.GetIntensidadIJ(escenario, NumIntensity, 2, punto, 3)
        'Para cada momento en la panza de la curva ... 
        For momento As Integer = 1 To NumIntensityPoints
          Dim yCurve As Double = newMaxZ.IntensityLevel(momento)
          ' Rates add across scenarios: each scenario contributes its frequency times the
          ' probability of exceeding the level. Two scenarios with frequency 0.01 and
          ' probabilities 0.5 and 0.2 give 0.007.
          curveIntensity(punto, momento) += rand.ProbEx(yCurve) * Me.Frequency(escenario)
        Next ' del ciclo for del momento...
      Next ' del ciclo for del punto
    Next ' del ciclo for del escenario

    Dim zs(0 To numx, 0 To NumReturnP) As Double
    Dim pointCurve(0 To NumIntensityPoints) As Double
    Dim iterateCurve(0 To NumIntensityPoints) As Double
    Dim intPos As Integer
    Dim znew As Double
    Dim zmaxV(0 To NumReturnP) As Double
    Dim zminV(0 To NumReturnP) As Double

    ' Return periods that are zero or negative are skipped. Their range limits stay at ±1e20 and
    ' their maps end up as Nothing.
    For Ret As Integer = 1 To NumReturnP
      zmaxV(Ret) = -1.0E+20
      zminV(Ret) = 1.0E+20
      'Para cada punto j a calcular
      If ReturnPeriod(Ret) > 0 Then
        For punto As Integer = 1 To numx
          'Para cada momento en la panza de la curva ... 
          For momento As Integer = 1 To NumIntensityPoints
            pointCurve(momento) = curveIntensity(punto, momento)
            ' The curve is handed over against the natural log of each intensity level.
            iterateCurve(momento) = System.Math.Log(newMaxZ.IntensityLevel(momento))
          Next ' del ciclo for del momento...
          ' The target rate is 1/T, so T = 475 years asks for the intensity with a rate of about
          ' 0.0021.
          zs(punto, Ret) = AInterpola(iterateCurve, pointCurve, NumIntensityPoints, 1 / ReturnPeriod(Ret), intPos)
          zmaxV(Ret) = System.Math.Max(zmaxV(Ret), zs(punto, Ret))
          zminV(Ret) = System.Math.Min(zminV(Ret), zs(punto, Ret))
        Next ' del ciclo for del punto
      End If
    Next ' del ciclo for del periodo de retorno


    ' The intermediate maps go to a fixed file name in the system temp folder, and it is
    ' overwritten on each call.
    Dim newAME As New HazardGridAntiguo
    Dim archivo As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "temporal.ame")
    Dim periodi() As Double
    Dim nombri() As String

    ReDim periodi(0 To NumReturnP)
    ReDim nombri(0 To NumReturnP)
    For Ret As Integer = 1 To NumReturnP
      periodi(Ret) = ReturnPeriod(Ret)
      ' Each return period also serves as the scenario frequency and, as text, as its name in the
      ' temporary file.
      nombri(Ret) = ReturnPeriod(Ret)
    Next

    ' One intensity and one moment per return period. Each return period becomes a scenario of the
    ' temporary file.
    newAME.OpenWriteLineal(archivo, mvarVariableType, mvarHazardType, mvarRandomType, 1, NumReturnP, 1, periodi, nombri, New MetadatosCAPRA.MetaDatosCAPRA)
    For ireturn As Integer = 1 To NumReturnP
      Dim newMap As ModGRN = New ModGRN(mvarVariableType, cabeza.Nx, cabeza.Ny, cabeza.Xlo, cabeza.Xhi, cabeza.Ylo, cabeza.Yhi, zminV(ireturn), zmaxV(ireturn))
      For ix As Integer = 1 To numx
        newMap.SetZValue(ix, 1, coorX(ix))
        newMap.SetZValue(ix, 2, coorY(ix))
        newMap.SetZValue(ix, 3, zs(ix, ireturn))
      Next
      ' Rows 1 and 2 carry the point coordinates and row 3 carries the interpolated intensity,
      ' which satisfies AddGRN's three-row check.
      newAME.AddGRN(newMap)
    Next
    newAME.Close()

    newAME = New HazardGridAntiguo
    ' The temporary file is read back through a new instance.
    newAME.OpenRead(archivo)
    Dim mapas(0 To NumReturnP) As ModGRN
    Dim zminimo As Double
    Dim zmaximo As Double
    For ireturn As Integer = 1 To NumReturnP
      If ReturnPeriod(ireturn) > 0 Then
        ' Each map has the computation grid's size and extent, and its Z range is set once all
        ' nodes are filled.
        mapas(ireturn) = New ModGRN(4, ComputationGrid.Nlo, ComputationGrid.Nla, ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf, 0, 0)
        zminimo = 1.0E+20
        zmaximo = -1.0E+20
        For ix As Integer = 1 To ComputationGrid.Nlo
          Dim point As PointType
          For iy As Integer = 1 To ComputationGrid.Nla
            point = ComputationGrid.LongLat(ix, iy)
            ' Scenario ireturn of the temporary file corresponds to return period ireturn.
            znew = newAME.GetIntensidad(ireturn, 1, 1, point, Nothing)
            mapas(ireturn).SetZValue(ix, iy, znew)
            zminimo = Math.Min(zminimo, znew)
            zmaximo = Math.Max(zmaximo, znew)
          Next
        Next
        mapas(ireturn).SetZlo(zminimo)
        mapas(ireturn).SetZhi(zmaximo)
      Else
        mapas(ireturn) = Nothing
      End If
    Next
    newAME.Close()
    Return mapas
  End Function

  ''' <summary>
  ''' Builds hazard maps on the computation grid. Each node gets an exceedance-rate curve summed
  ''' over all scenarios, and each positive return period gets a map of the intensity interpolated
  ''' at rate 1/T.
  ''' </summary>
  Private Function ComputeHazardMapsNormal(ByVal ComputationGrid As MallaCalculo, _
  ByVal NumIntensity As Integer, _
  ByVal ReturnPeriod() As Double, _
  ByVal NumIntensityPoints As Integer, _
  ByVal Zini As Double, ByVal Zfin As Double) As ModGRN()

    Dim currentIntensity As Double
    Dim pointCurve(0 To NumIntensityPoints) As Double
    Dim iterateCurve(0 To NumIntensityPoints) As Double
    Dim intPos As Integer
    Dim Zmax As Double
    Dim Zmin As Double
    Dim newMaxZ As Ordenadas
    newMaxZ = Nothing
    ' Holds one rate curve per node, so memory grows with Nlo × Nla × NumIntensityPoints.
    Dim zs(ComputationGrid.Nlo, ComputationGrid.Nla, NumIntensityPoints) As Double
    Array.Clear(zs, 0, zs.Length)

    ' An empty return-period array gives Nothing instead of an empty map set.
    Dim NumReturnP As Integer = VBUtils.UBound(ReturnPeriod)
    If NumReturnP <= 0 Then Return Nothing

    ' The upper level is rounded to a power of ten above Zfin. For example, Zfin = 500 gives Log10
    ' ≈ 2.70, CInt gives 3, and the result is 10^4 = 10000.
    Zmax = Rmax ^ (CInt(Math.Log10(Zfin)) + 1)
    ' With Zini = 0 the lower level is four decades below the upper one. Otherwise Zini = 5 gives
    ' CInt(0.70) - 1 = 0, so the lower level is 1.
    If Zini = 0.0 Then
      Zmin = Zmax / 10000.0
    Else
      Zmin = Rmax ^ (CInt(Math.Log10(Zini)) - 1)
    End If


    ' The number of levels is set through the type, not through this instance.
    newMaxZ.Llena(Zmin, Zmax, 1, "Nothing")
    Ordenadas.SetNA(NumIntensityPoints)
    Dim point As PointType = New PointType
    Dim rand As New VariableAleatoria
    rand.Tipo = RandomVariableType
    ' Scenarios are loaded in order, and each node is then sampled by position, so every grid is
    ' read from the file once.
    For j As Integer = 1 To NumScenarios
      ReadScenario(j)
      For ix As Integer = 1 To ComputationGrid.Nlo
        For iy As Integer = 1 To ComputationGrid.Nla
          point = ComputationGrid.LongLat(ix, iy)
          rand.Central = Me.GetIntensidad(j, NumIntensity, 1, point, Nothing)
          ' Nodes outside the scenario grid read as 0 and add nothing. So do nodes with a
          ' non-positive central value.
          If rand.Central > 0 Then
            rand.Dispersion = Me.GetIntensidad(j, NumIntensity, 2, point, Nothing)
            For momento As Integer = 1 To NumIntensityPoints
              currentIntensity = newMaxZ.IntensityLevel(momento)
              ' Weighted by scenario frequency, so the sum at each level is an annual exceedance
              ' rate from all scenarios.
              zs(ix, iy, momento) = zs(ix, iy, momento) + rand.ProbEx(currentIntensity) * Me.Frequency(j)
            Next ' del ciclo for del momento...
          End If
        Next ' del ciclo for del punto
      Next
    Next

    Dim Retorno As Integer
    Dim maps(0 To NumReturnP) As ModGRN
    ' Maps are indexed like ReturnPeriod. Entry 0 and entries for non-positive periods stay
    ' Nothing.
    For Retorno = 1 To NumReturnP
      If ReturnPeriod(Retorno) > 0 Then

        maps(Retorno) = New ModGRN(4, ComputationGrid.Nlo, ComputationGrid.Nla, ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf, 0, 0)
        Zmin = 1.0E+20
        Zmax = -1.0E+20
        For ix As Integer = 1 To ComputationGrid.Nlo
          For iy As Integer = 1 To ComputationGrid.Nla
            For momento As Integer = 1 To NumIntensityPoints
              pointCurve(momento) = zs(ix, iy, momento)
              ' Log levels are rebuilt for every node, even though they don't change between
              ' nodes.
              iterateCurve(momento) = System.Math.Log(newMaxZ.IntensityLevel(momento))
            Next ' del ciclo for del momento...
            ' The target rate is 1/T. For example, T = 1000 years asks for the intensity whose
            ' accumulated rate is 0.001.
            currentIntensity = AInterpola(iterateCurve, pointCurve, NumIntensityPoints, 1 / ReturnPeriod(Retorno), intPos)
            maps(Retorno).SetZValue(ix, iy, currentIntensity)
            Zmin = Math.Min(Zmin, currentIntensity)
            Zmax = Math.Max(Zmax, currentIntensity)
          Next ' ciclo del iy
        Next ' ciclo del ix
        maps(Retorno).SetZlo(Zmin)
        maps(Retorno).SetZhi(Zmax)
      Else
        maps(Retorno) = Nothing
      End If
    Next
    Return maps
  End Function



  ''' <summary>
  ''' Creates or overwrites the file for writing and writes the fixed header. Scenario data appended
  ''' later follows this header.
  ''' </summary>
  Private Sub WriteBase(ByVal Archivo As String)
    mvarFile = Archivo
    mvarFs = New IO.FileStream(Archivo, IO.FileMode.Create, IO.FileAccess.Write)
    Dim binaryWriter As System.IO.BinaryWriter = New System.IO.BinaryWriter(mvarFs)

    ' The type and random-distribution codes are written as Int32 and the hazard type and mode as
    ' Int16. These are followed by the three counts as Int32.
    binaryWriter.Write(CInt(mvarVariableType))
    binaryWriter.Write(CShort(mvarHazardType))
    binaryWriter.Write(CShort(mvarModo))
    binaryWriter.Write(CInt(mvarRandomType))
    binaryWriter.Write(mvarNumIntensities)
    binaryWriter.Write(mvarNumScenarios)
    binaryWriter.Write(mvarNumMoments)

    Dim j As Integer
    Dim k As Integer
    Dim nombreEnBytes() As Byte

    ' Each scenario entry is an 8-byte frequency followed by a 40-byte name field.
    For j = 1 To mvarNumScenarios
      binaryWriter.Write(mvarFrequency(j))
      ' A new buffer per name starts all zeros, which pads short names with zero bytes.
      ReDim nombreEnBytes(NumBytesNombre - 1)
      For k = 1 To Math.Min(NumBytesNombre, mvarScenarioName(j).Length)
        nombreEnBytes(k - 1) = CByte(Asc(mvarScenarioName(j).Chars(k - 1)))
      Next
      binaryWriter.Write(nombreEnBytes)
    Next 'j
  End Sub

  ''' <summary>
  ''' Copies a 1-based two-dimensional array of parameters. Row and column 0 of the source are not
  ''' copied.
  ''' </summary>
  Private Sub FillParametros(ByVal newParametros(,) As Double)
    Dim NumInt As Integer = VBUtils.UBound(newParametros, 1)
    Dim NumPar As Integer = VBUtils.UBound(newParametros, 2)
    ReDim Parametros(0 To NumInt, 0 To NumPar)

    Dim i As Integer
    Dim q As Integer

    For i = 1 To NumInt
      For q = 1 To NumPar
        Parametros(i, q) = newParametros(i, q)
      Next q
    Next i
  End Sub
  ''' <summary>
  ''' Maps Z to a color on a ramp from white through light blue, green, yellow and orange to red,
  ''' with alpha 200. Note the argument order: Zmax comes before Zmin.
  ''' </summary>
  Private Function SacaColor(ByVal Z As Double, ByVal Zmax As Double, _
  ByVal Zmin As Double) As System.Drawing.Color
    'Saca el color para el valor Z dada la escala que asigne Zmin a blanco
    'hasta Zmax a rojo
    'modelado sobre el método mostrado por Hunter y Goodchild rainbow
    Dim NumPos As Integer
    Dim z_normalizada As Double
    Dim pendienteR As Double
    Dim pendienteG As Double
    Dim pendienteB As Double
    Dim i As Integer
    Dim ventana As Byte = 200 'ventana de transparencia

    'Initialización de los colores en el sistema RGB (1 a 255)
    Dim C(6, 3) As Integer
    C(1, 1) = 255 : C(1, 2) = 255 : C(1, 3) = 255 'blanco
    C(2, 1) = 0 : C(2, 2) = 200 : C(2, 3) = 200 'azul claro
    C(3, 1) = 0 : C(3, 2) = 128 : C(3, 3) = 64 'verde
    C(4, 1) = 255 : C(4, 2) = 255 : C(4, 3) = 0 'amarillo
    C(5, 1) = 255 : C(5, 2) = 128 : C(5, 3) = 0 'anaranjado
    C(6, 1) = 255 : C(6, 2) = 0 : C(6, 3) = 0 'rojo

    'inicialización de los valores de z en el sistema "normalizado"
    Dim zLim(6) As Double
    zLim(1) = 0.0 'blanco
    zLim(2) = 0.1 'azul claro
    zLim(3) = 0.3 'verde
    zLim(4) = 0.6 'amarillo
    zLim(5) = 0.8 'anaranjado
    zLim(6) = 1.0 'rojo

    NumPos = 5

    ' A flat or inverted range puts every value at the white end, and values outside the range are
    ' clamped to its ends.
    If Zmax > Zmin Then
      z_normalizada = (Z - Zmin) / (Zmax - Zmin)
    Else
      z_normalizada = 0.0
    End If
    If z_normalizada < 0.0 Then z_normalizada = 0.0
    If z_normalizada > 1.0 Then z_normalizada = 1.0

    ' Finds the first stop at or above the normalized value. Zero stops at i = 2, so i - 1 is
    ' always a valid stop.
    For i = 2 To NumPos + 1
      If z_normalizada <= zLim(i) Then Exit For
    Next

    ' The color is interpolated linearly within the segment. For example, 0.45 falls between green
    ' (0,128,64) at 0.3 and yellow (255,255,0) at 0.6, halfway along, and gives about
    ' (128,192,32).
    pendienteR = (C(i, 1) - C(i - 1, 1)) / (zLim(i) - zLim(i - 1))
    pendienteG = (C(i, 2) - C(i - 1, 2)) / (zLim(i) - zLim(i - 1))
    pendienteB = (C(i, 3) - C(i - 1, 3)) / (zLim(i) - zLim(i - 1))

    Dim ColorNuevo As Color = Color.FromArgb( _
          ventana, _
          CByte(C(i - 1, 1) + pendienteR * (z_normalizada - zLim(i - 1))), _
          CByte(C(i - 1, 2) + pendienteG * (z_normalizada - zLim(i - 1))), _
          CByte(C(i - 1, 3) + pendienteB * (z_normalizada - zLim(i - 1))))

    Return ColorNuevo
  End Function

  ''' <summary>
  ''' Draws the loaded scenario's grid pixel by pixel into the chart bitmap. Pixels whose logical
  ''' position falls outside the grid keep their color.
  ''' </summary>
  Private Sub DibujaSismoParametrico(ByVal g As GraficaWELTEZO, _
                       ByVal numIntensity As Integer, _
                       ByVal numMoment As Integer)
    Dim z As Double, i As Integer, j As Integer
    Dim pto As PointType = New PointType
    Dim cl As Color
    Dim min As Double, max As Double
    ' Uses the current scenario, so one must already be loaded.
    Dim cabeza As GridHeader = CurrentScenarioGridHeader(numIntensity, numMoment)
    'Para sismos parametricos, no se gurda rango en la cabeza.
    If mvarModo = TipoAME.Parametrico Then
      ' For parametric grids the range is scanned from the node values. min and max start at 0, so
      ' the range always includes 0.
      For i = 1 To cabeza.Nx
        For j = 1 To cabeza.Ny
          z = GetIntensidadIJ(mvarCurrentScenario, numIntensity, numMoment, i, j)
          min = Math.Min(z, min)
          max = Math.Max(z, max)
        Next
      Next
    Else
      min = cabeza.Zlo
      max = cabeza.Zhi
    End If

    ' A bitmap matching the pixel size is created only if the chart has none yet.
    If g.BM Is Nothing Then g.BM = New Bitmap(g.EscalaPixels.Width, g.EscalaPixels.Height)

    For i = 0 To g.EscalaPixels.Width - 1
      For j = 0 To g.EscalaPixels.Height - 1
        pto.x = g.PixToLogX(i)
        pto.y = g.PixToLogY(j)
        ' Each pixel is converted to logical coordinates and colored only when it lies inside the
        ' grid header's extent.
        If cabeza.InsideGrid(pto) Then
          z = GetIntensidad(mvarCurrentScenario, numIntensity, numMoment, pto, Nothing)
          cl = SacaColor(z, max, min)
          g.BM.SetPixel(i, j, cl)
        End If
      Next
    Next
  End Sub

  'Archivos tipo amenaza paramétrica
  Private Sub WriteModelos()
    ' Writes the model count and then, for each model, its built-in type, four parameters, the two
    ' coefficients and its name without the path. A table follows only for models that are not
    ' built in.
    Dim binaryWriter As System.IO.BinaryWriter = New System.IO.BinaryWriter(mvarFs)

    Dim i As Integer = VBUtils.UBound(mvarAtMod)
    Dim j As Integer
    Dim k As Integer

    ' The count goes first so the reader knows how many models follow.
    binaryWriter.Write(i)
    For j = 1 To i
      binaryWriter.Write(CInt(mvarAtMod(j).TipoBuiltIn))
      For k = 0 To 3
        binaryWriter.Write(mvarAtMod(j).Parametros(k))
      Next k
      binaryWriter.Write(mvarAtMod(j).WAmaxBI)
      binaryWriter.Write(mvarAtMod(j).CoefUnidades)
      binaryWriter.Write(QuitaPath(mvarAtMod(j).NombreModelo))
      ' A built-in type of zero marks a model that brings its own table, and only those models
      ' have a table written here.
      If CBool(mvarAtMod(j).TipoBuiltIn) = False Then
        mvarAtMod(j).WriteTablaBinaria(binaryWriter)
      End If
    Next j

  End Sub
  ''' <summary>
  ''' Reads the models written by WriteModelos into mvarAtMod. It collects table-reading problems
  ''' and any exception message into the returned list, so an empty list means success.
  ''' </summary>
  Private Function LeeModelos() As ArrayList
    'En caso de no encontrar modelo de GRN, regresa un ArrayList con los errores
    Dim errores As New ArrayList
    'Declare un arreglo con los dos primeros periodos en 1 a 1000
    Try
      ' Only index 1 is filled, with a range from 1 to 1000. It is passed to every table read
      ' below.
      Dim CalibOrdBidum(1) As Ordenadas
      CalibOrdBidum(1).Llena(1, 1000, 0.3, "nada")

      Dim binaryReader As System.IO.BinaryReader = New System.IO.BinaryReader(mvarFs)

      Dim j As Integer
      Dim k As Integer
      Dim ii As Integer
      Dim alg As Integer

      ' The count written by WriteModelos sizes mvarAtMod, and index 0 is unused.
      alg = binaryReader.ReadInt32
      ReDim mvarAtMod(alg)
      For j = 1 To alg
        mvarAtMod(j) = Nothing
        mvarAtMod(j).Initialize(0, 0, 0)
        mvarAtMod(j).TipoBuiltIn = binaryReader.ReadInt32()
        For k = 0 To 3
          mvarAtMod(j).Parametros(k) = binaryReader.ReadDouble()
        Next k
        mvarAtMod(j).WAmaxBI = binaryReader.ReadDouble
        mvarAtMod(j).CoefUnidades = binaryReader.ReadDouble
        Dim nombre As String = binaryReader.ReadString
        mvarAtMod(j).NombreModelo = nombre

        ' Problems reported for one model are added to the list, and the loop goes on to the next
        ' model.
        Dim listbadtables As ArrayList = mvarAtMod(j).LlenaTablaAtenuacionBinaria(binaryReader, CalibOrdBidum)
        If listbadtables.Count > 0 Then
          For ii = 0 To listbadtables.Count - 1
            errores.Add(listbadtables(ii))
          Next
        End If
      Next
      Return errores
    Catch ex As System.Exception
      ' Any read failure ends the loop and comes back as a message in the list instead of an
      ' exception.
      errores.Add(ex.Message)
      Return errores
    End Try
  End Function
  ''' <summary>
  ''' Writes the periods from index 1 as doubles. The header's intensity count tells a reader how
  ''' many there are.
  ''' </summary>
  Private Sub WritePeriodos()
    Dim binaryWriter As System.IO.BinaryWriter = New System.IO.BinaryWriter(mvarFs)
    Dim i As Integer

    For i = 1 To VBUtils.UBound(mvarPeriodo)
      binaryWriter.Write(CDbl(mvarPeriodo(i)))
    Next i

  End Sub
  ''' <summary>
  ''' Returns False only for a parametric file whose hazard is not an earthquake. Every other mode
  ''' and hazard combination passes.
  ''' </summary>
  Private Function AMECoherente() As Boolean
    Select Case mvarModo
      Case TipoAME.Parametrico
        If Not mvarHazardType = TipoAmenaza.Sismo Then Return False
      Case TipoAME.Lineal
      Case TipoAME.Normal
    End Select
    Return True
  End Function

End Class
