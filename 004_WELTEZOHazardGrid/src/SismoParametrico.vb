Imports WELTEZO.FileTypes
Imports Crisis.GeneralFunctions
Imports Crisis.GeneralFunctions.Enumerations
Imports Crisis.Geometry
Imports Crisis.GeneralClasses.Clases
Imports Crisis.Attenuation.Attenuation
Imports System.IO
Imports WELTEZO.RandomFunctions

''' <summary>
''' One parametric earthquake: grid header, fault focus, origin, magnitude, source type, K1, K2,
''' and site polygons, each with an Imo index into the attenuation model array. Polygon and Imo
''' arrays are 1-based, and slot 0 of mvarImo holds the global Imo used outside every polygon.
''' </summary>
Public Class SismoParametrico
    '------------------------------------
    'Información que se guarda por sismo
    'Grdcabeza
    'Focos
    'Centro
    'Magnitud
    'Tipo de Atenuación
    'K1, K2
    'Imo
    'Polígonos
    '----------------------------------
    Private mvarCabeza As GridHeader
    Private mvarFoco As ParamJB
    Private mvarOrigen As PointType
    Private mvarMagnitud As Double
    Private mvarTipoFuente As TipoSource
    Private mvarK1 As Double
    Private mvarK2 As Double
    Private mvarImo() As Int32
    Private mvarPolate() As Poligono

    ''' <summary>
    ''' newsp must already have its polygons and Imo loaded. After the parameterless constructor
    ''' both arrays are Nothing and their Length cannot be read.
    ''' </summary>
    Public Sub IgualaCon(ByVal newsp As SismoParametrico)
        Me.mvarCabeza = newsp.mvarCabeza.SuperClon
        Me.mvarFoco.IgualaCon(newsp.mvarFoco)
        Me.mvarOrigen.IgualaCon(newsp.mvarOrigen)
        Me.mvarMagnitud = newsp.mvarMagnitud
        Me.mvarTipoFuente = newsp.mvarTipoFuente
        Me.mvarK1 = newsp.mvarK1
        Me.mvarK2 = newsp.mvarK2
        Dim um As Integer = newsp.mvarImo.Length - 1
        ReDim Me.mvarImo(um)
        Dim k As Integer
        For k = 0 To um
            Me.mvarImo(k) = newsp.mvarImo(k)
        Next k
        Dim num As Integer = newsp.mvarPolate.Length - 1
        ReDim Me.mvarPolate(num)
        Dim j As Integer
        Dim i As Integer
        ' Starts at 1 because slot 0 of the polygon array holds no polygon, and it stays
        ' Nothing in the copy too.
        For j = 1 To num
            Me.mvarPolate(j) = New Poligono(0)
            Dim v As Integer = newsp.mvarPolate(j).Nver
            For i = 1 To v
                Me.mvarPolate(j).AddVertice(i, newsp.mvarPolate(j).Vertice(i))
            Next i
        Next j
    End Sub

    Public Sub New()
        Me.mvarCabeza = New GridHeader()
        Me.mvarFoco = New ParamJB()
        Me.mvarOrigen = New PointType()
        Me.mvarMagnitud = 0.0F
        Me.mvarTipoFuente = TipoSource.sinDefinir
        Me.mvarK1 = 0.0F
        Me.mvarK2 = 0.0F

    End Sub

    ''' <summary>
    ''' Polygons and Imo stay Nothing here, so NumPolate returns 0 until Lee loads them.
    ''' </summary>
    Public Sub New(ByVal grdHeader As GridHeader,
                   ByVal foco As ParamJB,
                   ByVal newOrigen As PointType,
                   ByVal newAttMod As ModeloAtenuacion,
                   ByVal newMag As Double,
                   ByVal newTipo As TipoSource,
                   ByVal newK1 As Double, ByVal newK2 As Double)
        '----Establece las características principales:
        'dejamos fuera los focos (polígonos) y las IMO (podrían depender de las coordenadas del polígono)
        'pero sí añade el ente sismogénico -cuyas coordenadas son absolutas y crea el foco paramétrico.
        'Dejamos fuera los polígonos y las Imo.
        'los datos que completa serán: el origen, el foco, la magnitud, 
        'el tipo y los coeficientes K
        Me.mvarCabeza = New GridHeader
        Me.mvarCabeza = grdHeader.SuperClon

        Me.mvarFoco = New Crisis.GeneralClasses.Clases.ParamJB
        Me.mvarFoco.IgualaCon(foco)

        Me.mvarOrigen = New Crisis.Geometry.PointType(newOrigen)

        Me.mvarMagnitud = newMag
        Me.mvarTipoFuente = newTipo
        Me.mvarK1 = newK1
        Me.mvarK2 = newK2
    End Sub

    Public Sub Close()

    End Sub

    ''' <summary>
    ''' Reads one earthquake in the exact field order that Write produces, so a change to one
    ''' method must be mirrored in the other. The reader is not disposed, so fs stays open for
    ''' the caller.
    ''' </summary>
    Public Sub Lee(ByVal fs As FileStream)

        Dim bw As New BinaryReader(fs)

        'Grid Cabeza
        Dim centro As New Crisis.Geometry.PointType    'Coordenas
        Dim vertice1 As New Crisis.Geometry.PointType    'Coordenadas
        Dim vertice2 As New Crisis.Geometry.PointType    'Coordenas
        Dim vertice3 As New Crisis.Geometry.PointType    'Coordenadas
        Dim trianguloFoco As New Crisis.Geometry.Triangulo
        'hay que leer los triángulos
        mvarCabeza = GridHeader.Read(fs)

        ' Consumes the size field that Write stores after the header, which keeps the
        ' following fields aligned.
        Dim tamañoRegistro As Integer = bw.ReadInt32()
        mvarMagnitud = bw.ReadDouble()

        centro.x = bw.ReadDouble()
        centro.y = bw.ReadDouble()
        centro.z = bw.ReadDouble()
        vertice1.x = bw.ReadDouble()
        vertice1.y = bw.ReadDouble()
        vertice1.z = bw.ReadDouble()
        vertice2.x = bw.ReadDouble()
        vertice2.y = bw.ReadDouble()
        vertice2.z = bw.ReadDouble()
        vertice3.x = bw.ReadDouble()
        vertice3.y = bw.ReadDouble()
        vertice3.z = bw.ReadDouble()

        ' The first point matches the Centro that Write stores, and the next three are used as
        ' the triangle vertices.
        trianguloFoco = Crisis.Geometry.Triangulo.LlenaConVertices(vertice1, vertice2, vertice3)
        mvarFoco = New Crisis.GeneralClasses.Clases.ParamJB(trianguloFoco, centro, 0.0, 0.0, 1.0, 1.0)

        'el origen del grid
        mvarOrigen.x = bw.ReadDouble()
        mvarOrigen.y = bw.ReadDouble()
        mvarOrigen.z = bw.ReadDouble()

        ' Read as four bytes, so TipoFuente must be written as a 32-bit value to keep the
        ' following fields aligned.
        mvarTipoFuente = bw.ReadInt32()

        mvarK1 = bw.ReadDouble()
        mvarK2 = bw.ReadDouble()


        Dim numver As Int32
        Dim xV As Double
        Dim yV As Double

        Dim Imo0 As Int32 = bw.ReadInt32()
        ' A count larger than the remaining bytes can hold is rejected before allocating. For
        ' example, 80 bytes left allow at most 10 polygons.
        Dim numPoli As Int32 = bw.ReadInt32()
        'cada polígono ocupa al menos 8 bytes (número de vértices e imo)
        If numPoli < 0 OrElse numPoli > (fs.Length - fs.Position) \ 8 Then
            Throw New InvalidDataException("Número de polígonos no válido: " & numPoli.ToString())
        End If

        ' This gives numPoli + 1 slots. Index 0 is unused for polygons and holds the global
        ' Imo below.
        ReDim mvarPolate(numPoli)

        ReDim mvarImo(numPoli)
        mvarImo(0) = Imo0

        For i As Integer = 1 To numPoli
            numver = bw.ReadInt32()
            'cada vértice ocupa 16 bytes (x, y)
            If numver < 0 OrElse numver > (fs.Length - fs.Position) \ 16 Then
                ' For example, 160 bytes left allow at most 10 vertices.
                Throw New InvalidDataException("Número de vértices no válido: " & numver.ToString())
            End If
            mvarPolate(i) = New Crisis.Geometry.Poligono(numver)

            ' Vertices are 1-based, and z is not stored, so it comes back as 0.
            For iver As Integer = 1 To numver
                xV = bw.ReadDouble()
                yV = bw.ReadDouble()
                mvarPolate(i).AddVertice(iver, New PointType(xV, yV, 0.0))

            Next
            mvarImo(i) = bw.ReadInt32()
        Next i

    End Sub


    ''' <summary>
    ''' Writes the version id, grid header and total size, then the same fields that Lee reads,
    ''' in the same order. The writer is not disposed, so the caller keeps ownership of fs.
    ''' </summary>
    Public Sub Write(ByVal fs As FileStream)
        Dim bw As New BinaryWriter(fs)

        'Versión
        bw.Write(ModGRN.getID(VersionesGRNSoportadas.Surfer6Binario))
        'Cabecera Grid
        bw.Write(mvarCabeza.Nx)
        bw.Write(mvarCabeza.Ny)
        bw.Write(mvarCabeza.Xlo)
        bw.Write(mvarCabeza.Xhi)
        bw.Write(mvarCabeza.Ylo)
        bw.Write(mvarCabeza.Yhi)
        bw.Write(mvarCabeza.Zlo)
        bw.Write(mvarCabeza.Zhi)

        ' Total record size. Each polygon adds 4 bytes for its count, 16 per vertex and 4 for
        ' its Imo, so a 5-vertex polygon adds 88 bytes.
        Dim offSetU As Int32 = ModGRN.Surfer6HeaderLength()
        offSetU += 4    'Numero de Foco
        offSetU += 8    'Magnitud
        offSetU += 24   'Foco
        offSetU += 18 * 4 'GridTriangulo
        offSetU += 24   'Centro
        offSetU += 4    'Terminador (sobra)
        offSetU += 16   'Tipo de Fuente y Constantes
        offSetU += 4    'Imos
        offSetU += 4    'Numer de Polígonos
        Dim np As Int32 = NumPolate
        Dim nv As Int32

        For np = 1 To np
            offSetU += 4
            nv = Me.NumVertices(np)
            For nv = 1 To nv
                offSetU += 16   'x,y punto duplicado
            Next nv
            offSetU += 4    'número de imo
        Next

        'el tamaño total
        bw.Write(offSetU)

        bw.Write(mvarMagnitud)

        'Coordenadas de Foco
        bw.Write(mvarFoco.Centro.x)
        bw.Write(mvarFoco.Centro.y)
        bw.Write(mvarFoco.Centro.z)

        'GridTriangulo
        For i As Integer = 1 To 3
            bw.Write(mvarFoco.VectorUnitario(i).x)
            bw.Write(mvarFoco.VectorUnitario(i).y)
            bw.Write(mvarFoco.VectorUnitario(i).z)
        Next

        'El origen de coordenadas
        bw.Write(mvarOrigen.x)
        bw.Write(mvarOrigen.y)
        bw.Write(mvarOrigen.z)


        bw.Write(mvarTipoFuente)

        bw.Write(mvarK1)
        bw.Write(mvarK2)
        'Imo & niveles
        bw.Write(mvarImo(0))
        bw.Write(Me.NumPolate)


        For ip As Integer = 1 To Me.NumPolate
            bw.Write(Me.NumVertices(ip))
            For iv As Integer = 1 To Me.NumVertices(ip)
                bw.Write(mvarPolate(ip).Vertice(iv).x)
                bw.Write(mvarPolate(ip).Vertice(iv).y)
            Next
            bw.Write(mvarImo(ip))
        Next ip

    End Sub
    ''' <summary>
    ''' Gets the current event Intensity value at a given location posicion at a given intensity of type (numint).
    ''' </summary>
    ''' <param name="posicion">The X,Y location</param>
    ''' <param name="numint">The intensity Type from 0 to maxTypes.</param>
    ''' <param name="nummoment">1 for the central value, 2 for the dispersion.</param>
    ''' <returns>
    ''' The central value or the dispersion of the lognormal intensity, depending on nummoment.
    ''' Zero if the position is outside the grid.
    ''' </returns>
    Public Function GetIntensidad(ByVal posicion As PointType,
                                  ByVal numint As Integer,
                                  ByVal nummoment As Integer,
                                  ByVal Atmod() As ModeloAtenuacion,
                                  ByVal Periodos() As Double) As Double

        'KILOMETROS: Hay que sacar las coordenadas Kilometricas usando el Origen
        Dim posKilometrica As New PointType  'porque para sacar distancia R usamos kilometros
        Dim distR As Double
        Dim prof As Double
        Dim imoSitio As Integer

        ' Sites outside the grid skip all computation and return 0.
        If mvarCabeza.InsideGrid(posicion) Then
            '--Lo normalizamos en kilometros
            posKilometrica = New PointType(posicion.KiloNormaliza(mvarOrigen))
            ' A positive result selects that polygon's Imo, and otherwise the global Imo(0)
            ' applies.
            Dim numPoligono As Integer = Poligono.InsideArrayOfPolygons(posicion, mvarPolate, False)
            If numPoligono > 0 Then
                imoSitio = mvarImo(numPoligono)
            Else
                imoSitio = mvarImo(0)    'Valor Global
            End If
            '----hay que calcular la distancia respecto del plano de falla
            distR = mvarFoco.SacaRDCalaca(mvarTipoFuente, mvarK1, mvarK2, Atmod(imoSitio).TipoDis, posKilometrica, mvarMagnitud, TipoDistancia.Sin_definir, True)
            prof = mvarFoco.SacaProf(posKilometrica)
            'ËSTE PERIODO YA ESTA EN NATURALES AL LLEGAR ACÁ

            Dim var As VariableAleatoria = (Atmod(imoSitio).Calaca(Periodos(numint), mvarMagnitud, distR, prof))

            ' Forced to lognormal, so Central and Dispersion are returned as lognormal
            ' parameters.
            var.Tipo = RandomFunctions.TipoDistribucion.Lognormal

            Select Case nummoment
                Case 1
                    Return var.Central

                Case 2
                    Return var.Dispersion

                Case Else
                    'no está programado el caso de momentos mayores
                    Throw New Exception("No hay momentos mayores a 2 en sismo paramétrico")
            End Select

        End If

        Return 0.0
    End Function
    Public ReadOnly Property Encabezado() As WELTEZO.FileTypes.GridHeader
        Get
            Return mvarCabeza
        End Get
    End Property

    ''' <summary>
    ''' UBound equals the polygon count because slot 0 holds no polygon. For example, 4 polygons
    ''' give UBound 4.
    ''' </summary>
    Public ReadOnly Property NumPolate() As Integer
        Get
            'si está colgado de otra cosa no hay datos
            If mvarPolate Is Nothing Then
                Return 0
            Else
                Return UBound(mvarPolate)
            End If
        End Get
    End Property

    Default Public ReadOnly Property NumVertices(ByVal polygonIndex As Integer) As Integer
        Get
            'si está colgado de otra cosa no hay datos
            If (Me.NumPolate <= 0 Or polygonIndex > NumPolate) Then
                Return 0
            Else
                Return mvarPolate(polygonIndex).Nver
            End If
        End Get
    End Property

    'Magnitud Global del Sismo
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
    Public ReadOnly Property TipoFuente() As TipoSource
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

    ''' <summary>
    ''' Index 0 is the global Imo, and indices 1 to NumPolate belong to the polygons.
    ''' </summary>
    Public ReadOnly Property Imo(ByVal index As Integer) As Int32
        Get
            Return mvarImo(index)
        End Get
    End Property

    Public Shared ReadOnly Property LongitudEnBytes(ByVal numIntensities As Integer) As Long
        ' all parameter sismo paramétrico
        Get
            ' A fixed 40 + 240 bytes plus 8 per intensity. For example, 5 intensities give 320
            ' bytes.
            Dim lon As Long = 40 + 10 * 24 + numIntensities * 2 * 4
            Return lon
        End Get
    End Property

End Class
