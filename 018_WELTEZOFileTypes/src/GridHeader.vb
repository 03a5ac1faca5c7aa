Imports Crisis.Geometry
Imports System.IO ' FileStream, BinaryReader, BinaryWriter, StreamReader, StreamWriter
Imports WELTEZO.CopiaProfunda ' para poder copiar en profundidad un objeto (por serialización)
Imports System.Drawing


''' <summary>
''' Identifications section of a Surfer grid file.
''' </summary>
<Serializable, System.CLSCompliant(True)> Public Class GridHeader

#Region "Declaraciones"

    ''' <summary>
    ''' Length of the GRIDHEADER section (when reading, in bytes)
    ''' </summary>
    Private mvarGHsize As Long = 0

    ''' <summary>
    ''' Version of the file associated to this grid header.
    ''' </summary>
    Friend mvarVersion As VersionesGRNSoportadas = VersionesGRNSoportadas.Surfer6Binario

    ''' <summary>
    ''' Número de puntos en dirección X.
    ''' </summary>
    Private mvarNx As Short = 0

    ''' <summary>
    ''' Número de puntos en dirección Y.
    ''' </summary>
    Private mvarNy As Short = 0

    ''' <summary>
    ''' Mínima dimensión en direccion X.
    ''' </summary>
    Private mvarXlo As Double = 0

    ''' <summary>
    ''' Máxima dimensión en dirección X.
    ''' </summary>
    Private mvarXhi As Double = 0

    ''' <summary>
    ''' Mínima dimensión en direccion Y.
    ''' </summary>
    Private mvarYlo As Double = 0

    ''' <summary>
    ''' Máxima dimensión en dirección Y.
    ''' </summary>
    Private mvarYhi As Double = 0

    ''' <summary>
    ''' Mínima dimensión en dirección Z (altura).
    ''' </summary>
    Private mvarZlo As Double = 10 ^ 20

    ''' <summary>
    ''' Valor máximo en dirección Z (altura).
    ''' </summary>
    Private mvarZhi As Double = -10 ^ 20

    ''' <summary>
    ''' Indica si los datos miden 4 o 8 bytes
    ''' </summary>
    Friend mvarSizeSurfer7 As Enumeraciones.TipoVariable = Enumeraciones.TipoVariable.TipoVacio

#End Region

#Region "Constructores"

    Public Sub New()
    End Sub

    Public Sub New(ByVal newNx As Short, ByVal newNy As Short, ByVal Box As BoundingBox)
        mvarNx = newNx
        mvarNy = newNy
        mvarXlo = Box.Xmin
        mvarXhi = Box.Xmax
        mvarYlo = Box.Ymin
        mvarYhi = Box.Ymax
        ' The Z range starts inverted so that any real height is below Zlo and above Zhi.
        mvarZlo = 10 ^ 20
        mvarZhi = -10 ^ 20
    End Sub

    Public Sub New(ByVal newNx As Short, ByVal newNy As Short, _
                   ByVal newXlo As Double, ByVal newXhi As Double, ByVal newYlo As Double, ByVal newYhi As Double, _
                   ByVal newZlo As Double, ByVal newZhi As Double)
        mvarNx = newNx
        mvarNy = newNy
        mvarXlo = newXlo
        mvarXhi = newXhi
        mvarYlo = newYlo
        mvarYhi = newYhi
        mvarZlo = newZlo
        mvarZhi = newZhi
    End Sub

    Public Sub New(ByVal Xmax As Double, ByVal Xmin As Double, ByVal Ymax As Double, ByVal Ymin As Double, ByVal Delta As Double)
        mvarNx = Int((Xmax - Xmin) / Delta) + 1
        mvarNy = Int((Ymax - Ymin) / Delta) + 1
        mvarXlo = Xmin
        mvarXhi = Xlo + Delta * (Nx - 1)
        mvarYlo = Ymin
        mvarYhi = Ylo + Delta * (Ny - 1)
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' Length of the GRIDHEADER section (in bytes)
    ''' </summary>
    Public ReadOnly Property HeaderLength() As Long
        Get
            Return mvarGHsize
        End Get
    End Property

    Public ReadOnly Property Version() As VersionesGRNSoportadas
        Get
            Return mvarVersion
        End Get
    End Property

    Public ReadOnly Property Dx() As Double
        Get
            ' Spacing between nodes, which needs Nx > 1. For example, Xlo = 0, Xhi = 1000 and Nx =
            ' 101 give 10.
            Return (mvarXhi - mvarXlo) / (mvarNx - 1)
        End Get
    End Property

    Public ReadOnly Property Dy() As Double
        Get
            Return (mvarYhi - mvarYlo) / (mvarNy - 1)
        End Get
    End Property

    Public ReadOnly Property Xlo() As Double
        Get
            Return mvarXlo
        End Get
    End Property

    Public ReadOnly Property Xhi() As Double
        Get
            Return mvarXhi
        End Get
    End Property

    Public ReadOnly Property Ylo() As Double
        Get
            Return mvarYlo
        End Get
    End Property

    Public ReadOnly Property Yhi() As Double
        Get
            Return mvarYhi
        End Get
    End Property

    Public ReadOnly Property Nx() As Short
        Get
            Return mvarNx
        End Get
    End Property

    Public ReadOnly Property Ny() As Short
        Get
            Return mvarNy
        End Get
    End Property

    Public ReadOnly Property Zlo() As Double
        Get
            Return mvarZlo
        End Get
    End Property

    Public ReadOnly Property Zhi() As Double
        Get
            Return mvarZhi
        End Get
    End Property

    Public ReadOnly Property Ancho() As Double
        Get
            Return Math.Abs(Xhi - Xlo)
        End Get
    End Property

    Public ReadOnly Property Alto() As Double
        Get
            Return Math.Abs(Yhi - Ylo)
        End Get
    End Property

    Public ReadOnly Property AnchoEnMetros() As Double
        Get
            ' The X span is measured along the centre row, at the mid Y.
            Dim Ycentro As Double = (Ylo + Yhi) / 2
            Dim p1 As New PointType(mvarXlo, Ycentro, 0)
            Dim p2 As New PointType(mvarXhi, Ycentro, 0)
            Return CDbl(p2.KiloNormaliza(p1).x * 1000)
        End Get
    End Property

    Public ReadOnly Property AltoEnMetros() As Double
        Get
            ' Both Y limits are placed in the x slot, and the x component of the result is used.
            Dim p1 As New PointType(mvarYlo, 0, 0)
            Dim p2 As New PointType(mvarYhi, 0, 0)
            Return CDbl(p2.KiloNormaliza(p1).x * 1000)
        End Get
    End Property

    Public ReadOnly Property MidPoint() As PointType
        Get
            Return New PointType((Xhi + Xlo) / 2, (Yhi + Ylo) / 2, 0)
        End Get
    End Property

#End Region

#Region "Métodos Comunes"

    ''' <summary>
    ''' Lee la cabecera del fichero.
    ''' </summary>
    ''' <param name="fs">FileStream del archivo. Tipo: System.IO.FileStream. Paso por referencia.</param>
    ''' <returns>Objeto de la clase GridHeader</returns>
    Public Shared Function Read(ByRef fs As FileStream) As GridHeader

        Dim PosicionFileStream As Long = fs.Position

        Dim br As New BinaryReader(fs)
        Dim version As VersionesGRNSoportadas = ModGRN.getVersion(br.ReadBytes(4)) ' Protocolo no documentado, pero ILWIS intercambia 2 bytes (de momento)
        ' Only 4 bytes are peeked to pick the layout. The position is restored so that each reader
        ' starts at the beginning of the header, and ReadSurfer6Binario reads the id again.
        fs.Position = PosicionFileStream

        Dim resultado As New GridHeader

        Select Case version
            Case VersionesGRNSoportadas.Surfer6Binario, VersionesGRNSoportadas.GRNByte, VersionesGRNSoportadas.GRNShort, VersionesGRNSoportadas.GRNInteger, _
                VersionesGRNSoportadas.GRNDouble, VersionesGRNSoportadas.GRNLong
                resultado.ReadSurfer6Binario(fs)
                ' Header length is the number of bytes consumed by the binary readers. The text
                ' layouts report 0.
                resultado.mvarGHsize = fs.Position - PosicionFileStream

            Case VersionesGRNSoportadas.Surfer7Binario
                resultado.ReadSurfer7Binario(fs)
                resultado.mvarGHsize = fs.Position - PosicionFileStream

            Case VersionesGRNSoportadas.Colombia
                resultado.ReadColombia(fs)
                resultado.mvarGHsize = 0

            Case VersionesGRNSoportadas.Surfer6ASCII
                resultado.ReadSurfer6ASCII(fs)
                resultado.mvarGHsize = 0

            Case Else
                ' An unrecognised layout returns Nothing, so callers must check for it.
                resultado = Nothing

        End Select

        Return resultado

    End Function

    ''' <summary>
    ''' Writes the GRIDHEADER section on a binary file.
    ''' </summary>
    ''' <param name="fs">FileStream</param>
    Public Sub WriteBinary(ByVal fs As FileStream)
        Dim br As New BinaryWriter(fs)
        ' The write order is the id, Nx and Ny as Int16, then six doubles, matching
        ' ReadSurfer6Binario.
        br.Write(ModGRN.getID(mvarVersion))
        br.Write(Nx)
        br.Write(Ny)
        br.Write(Xlo)
        br.Write(Xhi)
        br.Write(Ylo)
        br.Write(Yhi)
        br.Write(Zlo)
        br.Write(Zhi)
    End Sub

    ''' <summary>
    ''' Writes the GRIDHEADER section on an ASCII file.
    ''' </summary>
    ''' <param name="sr">StreamWriter. Paso por referencia.</param>
    Public Sub WriteASCII(ByRef sr As StreamWriter)
        ' The text layout is the id line, then counts, X, Y and Z pairs separated by three spaces.
        sr.WriteLine("DSAA")
        sr.WriteLine(Nx.ToString + "   " + Ny.ToString)
        sr.WriteLine(Xlo.ToString(Globalization.CultureInfo.InvariantCulture) + "   " + Xhi.ToString(Globalization.CultureInfo.InvariantCulture))
        sr.WriteLine(Ylo.ToString(Globalization.CultureInfo.InvariantCulture) + "   " + Yhi.ToString(Globalization.CultureInfo.InvariantCulture))
        sr.WriteLine(Zlo.ToString(Globalization.CultureInfo.InvariantCulture) + "   " + Zhi.ToString(Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' Writes the Zhi.
    ''' </summary>
    ''' <param name="newZhi">Double. Maximum height in the grid.</param>
    Public Sub SetZhi(ByVal newZhi As Double)
        mvarZhi = newZhi
    End Sub

    ''' <summary>
    ''' Writes the Zlo.
    ''' </summary>
    ''' <param name="newZlo">Double. Minimum height in the grid.</param>
    Public Sub SetZlo(ByVal newZlo As Double)
        mvarZlo = newZlo
    End Sub

    ''' <summary>
    ''' Crea una réplica del objeto.
    ''' </summary>
    ''' <returns>GridHeader.</returns>
    Public Function SuperClon() As GridHeader
        ' The deep copy is made by serialization, which is why the class is marked Serializable.
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Of GridHeader)(Me)
    End Function

    Public Function SacaIndices(ByVal Punto As PointType, ByVal Metodo As TipoInterpolacion) As Point
        Dim S_x As Double, S_y As Double
        Dim SISx As Integer, SISy As Integer
        Dim resultado As Point

        ' Punto del mallado que coincide con el punto (x,y)
        S_x = (Punto.x - Xlo) / Dx + 1
        S_y = (Punto.y - Ylo) / Dy + 1

        ' For any other method, both indices stay 0.
        Select Case Metodo
            Case TipoInterpolacion.LowerBounds, TipoInterpolacion.BiCuadratic
                ' The index is floored (3.5 becomes 3). It is clamped to [1, N-1] so that the
                ' index + 1 neighbour stays inside the grid.
                SISx = Int(S_x)
                SISy = Int(S_y)

                ' Ajustamos los límites
                SISx = Math.Max(SISx, 1)
                SISx = Math.Min(SISx, Nx - 1)

                SISy = Math.Max(SISy, 1)
                SISy = Math.Min(SISy, Ny - 1)

            Case TipoInterpolacion.Closest

                ' Implicit Integer conversion rounds half to even, so 3.5 becomes 4 and 2.5
                ' becomes 2. The result is clamped to [1, N].
                SISx = S_x
                SISy = S_y

                ' Ajustamos los limites
                SISx = Math.Max(SISx, 1)
                SISx = Math.Min(SISx, Nx)

                SISy = Math.Max(SISy, 1)
                SISy = Math.Min(SISy, Ny)

        End Select

        resultado.X = SISx
        resultado.Y = SISy

        Return resultado

    End Function

    Public Function GetCoordinates(ByVal ICol As Integer, ByVal JRow As Integer) As PointType
        Dim resultado As New PointType(0, 0, 0)
        ' This is the inverse of SacaIndices and is 1-based, so ICol = 1 gives Xlo.
        resultado.x = mvarXlo + Dx * (ICol - 1)
        resultado.y = mvarYlo + Dy * (JRow - 1)
        Return resultado
    End Function

    Public Function InsideX(X As Double) As Boolean
        ' The product is positive only when X lies beyond both limits on the same side. Limits
        ' count as inside, and this works whichever of Xlo or Xhi is larger.
        If (X - Me.mvarXlo) * (X - Me.mvarXhi) > 0 Then
            Return False
        End If
        InsideX = True
    End Function

    Public Function InsideY(Y As Double) As Boolean
        If (Y - Me.mvarYlo) * (Y - Me.mvarYhi) > 0 Then
            Return False
        End If
        InsideY = True
    End Function

    Public Function InsideGrid(ByVal Coordinates As PointType) As Boolean
        If Me.InsideX(Coordinates.x) = False Then Return False
        If Me.InsideY(Coordinates.y) = False Then Return False
        Return True
    End Function

#Region "Transformaciones"
    Public Function ToBoundingBox() As BoundingBox
        Return New BoundingBox(mvarXlo, mvarXhi, mvarYlo, mvarYhi)
    End Function
#End Region

#End Region

#Region "Métodos Privados"

    ''' <summary>
    ''' Leer la cabecera de un archivo Surfer 6 ASCII.
    ''' </summary>
    ''' <param name="fs">FileStream del archivo a leer. Tipo: System.IO.FileStream. Paso por referencia.</param>
    Private Sub ReadSurfer6ASCII(ByRef fs As FileStream)
        ' StreamReader reads ahead in buffered blocks, so fs.Position after this does not mark the
        ' end of the header.
        Dim st As New StreamReader(fs)
        Dim tokens As String()

        ' Indentificación
        tokens = st.ReadLine.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)

        ' Número de puntos
        tokens = st.ReadLine.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        mvarNx = Short.Parse(tokens(0))
        mvarNy = Short.Parse(tokens(1))

        ' Coordenadas X
        tokens = st.ReadLine.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        mvarXlo = Double.Parse(tokens(0), Globalization.CultureInfo.InvariantCulture)
        mvarXhi = Double.Parse(tokens(1), Globalization.CultureInfo.InvariantCulture)

        ' Coordenadas Y
        tokens = st.ReadLine.Split(New Char() {" "c, ControlChars.Tab, ","c}, StringSplitOptions.RemoveEmptyEntries)
        mvarYlo = Double.Parse(tokens(0), Globalization.CultureInfo.InvariantCulture)
        mvarYhi = Double.Parse(tokens(1), Globalization.CultureInfo.InvariantCulture)

        ' Coordenadas Z
        tokens = st.ReadLine.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        mvarZlo = Double.Parse(tokens(0), Globalization.CultureInfo.InvariantCulture)
        mvarZhi = Double.Parse(tokens(1), Globalization.CultureInfo.InvariantCulture)

        mvarVersion = VersionesGRNSoportadas.Surfer6ASCII

    End Sub

    Private Sub ReadColombia(ByVal fs As FileStream)

        ' Indentificación
        mvarVersion = VersionesGRNSoportadas.Colombia
        Dim st As New StreamReader(fs)

        ' Número de puntos
        Dim Linea As String = st.ReadLine
        Dim tokens As String() = Linea.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' Each line is a label followed by its value, so the value is the second token.
        mvarNx = Short.Parse(tokens(1))

        Linea = st.ReadLine
        tokens = Linea.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        mvarNy = Short.Parse(tokens(1))

        ' Coordenadas X
        Linea = st.ReadLine
        tokens = Linea.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        mvarXlo = Double.Parse(tokens(1))

        ' Coordenadas Y
        Linea = st.ReadLine
        tokens = Linea.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        mvarYlo = Double.Parse(tokens(1))

        ' Resolucion espacial
        Linea = st.ReadLine
        tokens = Linea.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim Resolucion As Double = Double.Parse(tokens(1))
        ' For example, Xlo = 0, Nx = 100 and Resolucion = 30 give Xhi = 3000.
        mvarXhi = Me.mvarXlo + Me.mvarNx * Resolucion
        mvarYhi = Me.mvarYlo + Me.mvarNy * Resolucion

        ' restos
        Linea = st.ReadLine
    End Sub

    Private Sub ReadSurfer7Binario(ByVal fs As FileStream)
        Dim br As New BinaryReader(fs)
        Dim One As Integer = br.ReadInt32 ' Puede ser un tag o un data size
        Dim Two As Integer = br.ReadInt32 ' Puede ser un tag o un data size
        Dim Version As Integer = br.ReadInt32 ' Version (uint32: 1, uint32: 0)

        ' The first Int32 must be the file tag and the version must be 1, otherwise reading stops
        ' with an exception.
        If One <> 1112691524 Then Throw New InvalidCastException("Archivo Surfer 7 con formato incorrecto. ID_Tag_1 = " & One)
        If Version <> 1 Then Throw New Exception("Formato Surfer 7 no soportado: Versión = " & Version)

        Dim ok As Boolean
        ok = False

        Dim sizeGridHeader As Integer
        Dim posicionData As Long
        Dim sizeVariable As Integer

        Do

            ' Saltamos por saltos debido a inconsistencias de versiones de Surfer 7.

            Dim TipoEstructura As Integer = br.ReadInt32

            Select Case TipoEstructura

                ' Rows (Ny) come before columns (Nx) in this struct, the reverse of the Surfer 6
                ' layout.
                Case 1145655879 ' GridStruct
                    sizeGridHeader = br.ReadInt32
                    mvarNy = br.ReadInt32
                    mvarNx = br.ReadInt32
                    mvarXlo = br.ReadDouble
                    mvarYlo = br.ReadDouble
                    Dim SpacingX As Double = br.ReadDouble
                    Dim SpacingY As Double = br.ReadDouble
                    ' Extents are rebuilt from the node spacing. For example, Xlo = 0, Nx = 101
                    ' and SpacingX = 10 give Xhi = 1000.
                    mvarXhi = mvarXlo + (mvarNx - 1) * SpacingX
                    mvarYhi = mvarYlo + (mvarNy - 1) * SpacingY
                    mvarZlo = br.ReadDouble
                    mvarZhi = br.ReadDouble
                    ' The two remaining doubles are read only to keep the stream aligned with the
                    ' next tag.
                    br.ReadDouble()
                    br.ReadDouble()

                Case 1096040772 ' VariableStruct
                    sizeVariable = br.ReadInt32
                    ' The start of the data is remembered so that the stream can be rewound there
                    ' at the end. Read then counts everything up to this point as the header
                    ' length.
                    posicionData = fs.Position

                    ' Si aún no hay GridHeader, saltamos los datos
                    If sizeGridHeader = 0 Then
                        ' If the data comes before the grid struct, it is skipped so the search
                        ' can go on past it.
                        br.ReadBytes(sizeVariable)
                    End If

                Case Else
                    'Si desconocemos la estructura encontrada, saltamos ese tamaño
                    Dim sizeJump As Integer = br.ReadInt32
                    br.ReadBytes(sizeJump)

            End Select

            ' The loop ends only once both a grid struct and a data struct have been read, in
            ' either order.
            ok = sizeVariable <> 0 And sizeGridHeader <> 0

        Loop Until ok

        ' Bytes per node. For example, Nx = 100, Ny = 50 and sizeVariable = 40000 give 8, which
        ' means Double; 20000 gives 4, which means Single. CInt widens the product so that grids
        ' above 32767 nodes do not overflow Short.
        Dim cantidadNodos As Integer = (sizeVariable / (CInt(mvarNx) * mvarNy))

        mvarSizeSurfer7 = Enumeraciones.TipoVariable.TipoSingle
        If cantidadNodos = 8 Then
            mvarSizeSurfer7 = Enumeraciones.TipoVariable.TipoDouble
        End If

        mvarVersion = VersionesGRNSoportadas.Surfer7Binario

        ' restablecemos el puntero a los datos
        fs.Position = posicionData

    End Sub

    Private Sub ReadSurfer6Binario(ByVal fs As FileStream)
        Dim br As New BinaryReader(fs)
        mvarVersion = ModGRN.getVersion(br.ReadBytes(4)) ' Protocolo no documentado, pero ILWIS intercambia 2 bytes (de momento)
        mvarNx = br.ReadInt16
        mvarNy = br.ReadInt16
        mvarXlo = br.ReadDouble
        mvarXhi = br.ReadDouble
        mvarYlo = br.ReadDouble
        mvarYhi = br.ReadDouble
        mvarZlo = br.ReadDouble
        mvarZhi = br.ReadDouble
    End Sub

#End Region
End Class
