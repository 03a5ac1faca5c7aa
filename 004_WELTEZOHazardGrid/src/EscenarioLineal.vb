Imports System.IO
Imports System.Drawing
Imports Crisis.Geometry
Imports Crisis.Graph2
Imports WELTEZO.FileTypes

''' <summary>
''' Un escenario de un AMELineal: valores en nodos dispuestos por secciones (NumPuntosPorSeccion
''' nodos seguidos forman una sección), para cada intensidad y momento. Entre dos secciones
''' vecinas cada par de nodos consecutivos forma un cuadrilátero partido en dos triángulos, y
''' la intensidad en un punto se interpola linealmente en el triángulo que lo contiene.
''' Registro en archivo: nombre, frecuencia, una cabecera de malla por intensidad y momento
''' (caja de los nodos y rango de valores; Nx nodos por sección, Ny secciones), número de nodos,
''' nodos por sección, X e Y de los nodos y los valores de cada intensidad y momento.
''' Los arreglos van desde 1.
''' </summary>
Public Class EscenarioLineal
    Private mvarName As String = ""
    Private mvarFrecuencia As Double = 0
    Private mvarNumIntensities As Integer
    Private mvarNumMoments As Integer
    Private mvarNumPuntosPorSeccion As Integer = 1
    Private mvarX() As Double
    Private mvarY() As Double
    Private mvarValores(,,) As Double
    Private mvarCabezas(,) As GridHeader

    Public Sub New(ByVal nInt As Integer, ByVal nMom As Integer)
        mvarNumIntensities = nInt
        mvarNumMoments = nMom
        Close()
    End Sub

    ''' <summary>
    ''' Crea el escenario con los nodos x(1..n), y(1..n) y los valores (nodo, intensidad, momento).
    ''' </summary>
    Public Sub New(ByVal x() As Double, ByVal y() As Double, ByVal valores(,,) As Double,
                   ByVal numPuntosPorSeccion As Integer, ByVal frecuencia As Double, ByVal nombre As String)
        mvarName = nombre
        mvarFrecuencia = frecuencia
        mvarNumPuntosPorSeccion = numPuntosPorSeccion
        mvarNumIntensities = VBUtils.UBound(valores, 2)
        mvarNumMoments = VBUtils.UBound(valores, 3)
        mvarX = CType(x.Clone, Double())
        mvarY = CType(y.Clone, Double())
        mvarValores = CType(valores.Clone, Double(,,))
        GeneraCabezas()
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return mvarName
        End Get
    End Property

    Public ReadOnly Property Frecuencia() As Double
        Get
            Return mvarFrecuencia
        End Get
    End Property

    Public ReadOnly Property NumPuntos() As Integer
        Get
            Return VBUtils.UBound(mvarX)
        End Get
    End Property

    Public ReadOnly Property NumPuntosPorSeccion() As Integer
        Get
            Return mvarNumPuntosPorSeccion
        End Get
    End Property

    Public ReadOnly Property ArregloX() As Double()
        Get
            Return mvarX
        End Get
    End Property

    Public ReadOnly Property ArregloY() As Double()
        Get
            Return mvarY
        End Get
    End Property

    ''' <summary>
    ''' Valor en el nodo para la intensidad y el momento.
    ''' </summary>
    Default Public ReadOnly Property Valor(ByVal nodo As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer) As Double
        Get
            Return mvarValores(nodo, numIntensity, numMoment)
        End Get
    End Property

    Public Function CurrentScenarioHeader(ByVal numIntensity As Integer, ByVal numMoment As Integer) As GridHeader
        Return mvarCabezas(numIntensity, numMoment)
    End Function

    Public Sub Close()
        ReDim mvarX(0)
        ReDim mvarY(0)
        ReDim mvarValores(0, mvarNumIntensities, mvarNumMoments)
        ReDim mvarCabezas(mvarNumIntensities, mvarNumMoments)
        For i As Integer = 1 To mvarNumIntensities
            For m As Integer = 1 To mvarNumMoments
                mvarCabezas(i, m) = New GridHeader
            Next
        Next
    End Sub

    ''' <summary>
    ''' Interpolación lineal en el triángulo que contiene el punto; NaN fuera de todos.
    ''' </summary>
    Public Function GetZValueTriangular(ByVal p As PointType, ByVal numIntensity As Integer, ByVal numMoment As Integer) As Double
        Dim nPer As Integer = Math.Max(mvarNumPuntosPorSeccion, 1)
        Dim nSec As Integer = NumPuntos \ nPer
        For s As Integer = 0 To nSec - 2
            For k As Integer = 1 To nPer - 1
                Dim a As Integer = s * nPer + k
                Dim b As Integer = a + 1
                Dim c As Integer = a + nPer
                Dim d As Integer = c + 1
                Dim z As Double = InterpolaEnTriangulo(p, a, b, c, numIntensity, numMoment)
                If Double.IsNaN(z) Then z = InterpolaEnTriangulo(p, b, d, c, numIntensity, numMoment)
                If Not Double.IsNaN(z) Then Return z
            Next
        Next
        Return Double.NaN
    End Function

    Private Function InterpolaEnTriangulo(ByVal p As PointType, ByVal n1 As Integer, ByVal n2 As Integer, ByVal n3 As Integer,
                                          ByVal numIntensity As Integer, ByVal numMoment As Integer) As Double
        Dim det As Double = (mvarY(n2) - mvarY(n3)) * (mvarX(n1) - mvarX(n3)) + (mvarX(n3) - mvarX(n2)) * (mvarY(n1) - mvarY(n3))
        If det = 0 Then Return Double.NaN
        Dim l1 As Double = ((mvarY(n2) - mvarY(n3)) * (p.x - mvarX(n3)) + (mvarX(n3) - mvarX(n2)) * (p.y - mvarY(n3))) / det
        Dim l2 As Double = ((mvarY(n3) - mvarY(n1)) * (p.x - mvarX(n3)) + (mvarX(n1) - mvarX(n3)) * (p.y - mvarY(n3))) / det
        Dim l3 As Double = 1 - l1 - l2
        Const tol As Double = -0.000000001
        If l1 < tol Or l2 < tol Or l3 < tol Then Return Double.NaN
        Return l1 * mvarValores(n1, numIntensity, numMoment) + l2 * mvarValores(n2, numIntensity, numMoment) + l3 * mvarValores(n3, numIntensity, numMoment)
    End Function

    Public Sub Write(ByVal fs As FileStream)
        Dim bw As New BinaryWriter(fs)
        bw.Write(mvarName)
        bw.Write(mvarFrecuencia)
        For i As Integer = 1 To mvarNumIntensities
            For m As Integer = 1 To mvarNumMoments
                mvarCabezas(i, m).WriteBinary(fs)
            Next
        Next
        bw.Write(NumPuntos)
        bw.Write(mvarNumPuntosPorSeccion)
        For n As Integer = 1 To NumPuntos
            bw.Write(mvarX(n))
            bw.Write(mvarY(n))
        Next
        For i As Integer = 1 To mvarNumIntensities
            For m As Integer = 1 To mvarNumMoments
                For n As Integer = 1 To NumPuntos
                    bw.Write(mvarValores(n, i, m))
                Next
            Next
        Next
    End Sub

    Public Sub Read(ByVal fs As FileStream, ByVal nInt As Integer, ByVal nMom As Integer)
        mvarNumIntensities = nInt
        mvarNumMoments = nMom
        Dim br As New BinaryReader(fs)
        Dim nPuntos As Integer = LeeCabeza(fs, br)
        ReDim mvarX(nPuntos)
        ReDim mvarY(nPuntos)
        ReDim mvarValores(nPuntos, nInt, nMom)
        For n As Integer = 1 To nPuntos
            mvarX(n) = br.ReadDouble
            mvarY(n) = br.ReadDouble
        Next
        For i As Integer = 1 To nInt
            For m As Integer = 1 To nMom
                For n As Integer = 1 To nPuntos
                    mvarValores(n, i, m) = br.ReadDouble
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Lee nombre, frecuencia y cabeceras del registro que empieza en la posición actual y
    ''' devuelve la longitud de todo el registro. Deja el flujo tras las cabeceras.
    ''' </summary>
    Public Function GetLengthNextScenario(ByVal fs As FileStream) As Long
        Dim inicio As Long = fs.Position
        Dim nPuntos As Integer = LeeCabeza(fs, New BinaryReader(fs))
        Return fs.Position - inicio + CLng(nPuntos) * 8 * (2 + mvarNumIntensities * mvarNumMoments)
    End Function

    Private Function LeeCabeza(ByVal fs As FileStream, ByVal br As BinaryReader) As Integer
        mvarName = br.ReadString
        mvarFrecuencia = br.ReadDouble
        ReDim mvarCabezas(mvarNumIntensities, mvarNumMoments)
        For i As Integer = 1 To mvarNumIntensities
            For m As Integer = 1 To mvarNumMoments
                mvarCabezas(i, m) = GridHeader.Read(fs)
            Next
        Next
        Dim nPuntos As Integer = br.ReadInt32
        mvarNumPuntosPorSeccion = br.ReadInt32
        Return nPuntos
    End Function

    Private Sub GeneraCabezas()
        Dim xlo As Double = Double.MaxValue, xhi As Double = Double.MinValue
        Dim ylo As Double = Double.MaxValue, yhi As Double = Double.MinValue
        For n As Integer = 1 To NumPuntos
            xlo = Math.Min(xlo, mvarX(n)) : xhi = Math.Max(xhi, mvarX(n))
            ylo = Math.Min(ylo, mvarY(n)) : yhi = Math.Max(yhi, mvarY(n))
        Next
        Dim nPer As Integer = Math.Max(mvarNumPuntosPorSeccion, 1)
        ReDim mvarCabezas(mvarNumIntensities, mvarNumMoments)
        For i As Integer = 1 To mvarNumIntensities
            For m As Integer = 1 To mvarNumMoments
                Dim zlo As Double = Double.MaxValue, zhi As Double = Double.MinValue
                For n As Integer = 1 To NumPuntos
                    zlo = Math.Min(zlo, mvarValores(n, i, m)) : zhi = Math.Max(zhi, mvarValores(n, i, m))
                Next
                mvarCabezas(i, m) = New GridHeader(CShort(nPer), CShort(NumPuntos \ nPer), xlo, xhi, ylo, yhi, zlo, zhi)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Pinta cada píxel dentro de la red de triángulos con el color de su intensidad.
    ''' </summary>
    Public Sub DrawBitMap(ByRef g As GraficaWELTEZO, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As ColorStructure)
        If g.BM Is Nothing Then g.BM = New Bitmap(g.EscalaPixels.Width, g.EscalaPixels.Height)
        Dim cabeza As GridHeader = mvarCabezas(numIntensity, numMoment)
        Dim p As New PointType
        For i As Integer = 0 To g.EscalaPixels.Width - 1
            For j As Integer = 0 To g.EscalaPixels.Height - 1
                p.x = g.PixToLogX(i)
                p.y = g.PixToLogY(j)
                Dim z As Double = GetZValueTriangular(p, numIntensity, numMoment)
                If Not Double.IsNaN(z) Then g.BM.SetPixel(i, j, ce.GetColor(z, cabeza.Zhi, cabeza.Zlo))
            Next
        Next
    End Sub
End Class
