Imports System.IO
Imports Crisis.Geometry
Imports WELTEZO.FileTypes

''' <summary>
''' Representa un escenario de movimiento del terreno representado por un patrón de
''' puntos discretos, que pueden o no estar regularmente espaciados.
''' La información puede ser parcial para agilizar los cálculos, si bien permite
''' obtener el conjunto completo de puntos explícitamente a través del correspondiente
''' método.
''' </summary>
<Serializable> Public Class EscenarioDisperso

    Private mvarFrequency As Double = 0.0

    Private mvarNombre As String = ""

    Dim mvarR0 As Double = 0.0

    ''' <summary>
    ''' Cabecera de una hipotética grid regular que nos sirva como referencia para
    ''' dimensionar una capa con los puntos del modelo disperso
    ''' </summary>
    Private mvarGridHeader As GridHeader


    ''' <summary>
    ''' Mínimo valor de intensidad en cada punto de la GridHeader
    ''' </summary>
    Private mvarZmin(,) As Double

    ''' <summary>
    ''' Máximo valor de intensidad en cada punto de la GridHeader
    ''' </summary>
    Private mvarZmax(,) As Double

    ''' <summary>
    ''' Los puntos de cálculo
    ''' </summary>
    Private mvarPuntos As New List(Of PuntoDisperso)

    Public Sub New(ByVal Frecuencia As Double, ByVal Nombre As String, ByVal Puntos As List(Of PuntoDisperso), ByVal R0 As Double, ByVal Nx As Short, ByVal Ny As Short)
        mvarFrequency = Frecuencia
        mvarNombre = Nombre
        mvarR0 = R0

        ' With an empty list, mvarGridHeader, mvarZmin and mvarZmax stay Nothing, so members
        ' that read them need a non-empty scenario.
        If Puntos.Count > 0 Then
            ' Arrays are used from index 1 and index 0 is left unused, so UBound gives the
            ' count. The first point's shape sets NumInt and NumMom, so every point needs a Z
            ' at least that large.
            Dim NumInt As Integer = UBound(Puntos(0).Z, 1)
            Dim NumMom As Integer = UBound(Puntos(0).Z, 2)
            Dim NumPuntos As Integer = Puntos.Count
            ReDim mvarZmin(NumInt, NumMom)
            ReDim mvarZmax(NumInt, NumMom)

            For cont1 As Integer = 1 To NumInt
                For cont2 As Integer = 1 To NumMom
                    ' Seeded with ±1e20 so that the first point replaces both bounds.
                    mvarZmin(cont1, cont2) = 1.0E+20
                    mvarZmax(cont1, cont2) = -1.0E+20
                Next
            Next

            Dim BoundBox As BoundingBox = BoundingBox.Null()
            ' The list is rebuilt, so later changes to the caller's list do not affect it, but
            ' the PuntoDisperso objects themselves are shared.
            mvarPuntos = New List(Of PuntoDisperso)
            For Each Punto As PuntoDisperso In Puntos
                For NumInt1 As Integer = 1 To NumInt
                    For NumMom1 As Integer = 1 To NumMom
                        BoundBox.JoinWith(Punto.ToPointType(NumInt1, NumMom1))
                        mvarZmin(NumInt1, NumMom1) = Math.Min(Punto.Z(NumInt1, NumMom1), mvarZmin(NumInt1, NumMom1))
                        mvarZmax(NumInt1, NumMom1) = Math.Max(Punto.Z(NumInt1, NumMom1), mvarZmax(NumInt1, NumMom1))
                    Next
                Next
                mvarPuntos.Add(Punto)
            Next

            mvarGridHeader = New GridHeader(Nx, Ny,
                                            BoundBox.Xmin, BoundBox.Xmax,
                                            BoundBox.Ymin, BoundBox.Ymax,
                                            0, 0)
        End If

    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' La frecuencia del escenario
    ''' </summary>
    ReadOnly Property Frecuencia As Double
        Get
            Return mvarFrequency
        End Get
    End Property


    ''' <summary>
    ''' El nombre del escenario
    ''' </summary>
    ReadOnly Property Nombre As String
        Get
            Return mvarNombre
        End Get
    End Property


    ''' <summary>
    ''' Devuelve una GridHeader adecuada para que los puntos se puedan escribir como
    ''' una capa regular
    ''' </summary>
    Default ReadOnly Property GridHeader(ByVal numInt As Integer, ByVal numMom As Integer) As GridHeader
        Get
            ' The stored header is built with 0, 0 as Z limits. The range for the requested
            ' intensity and moment is applied here to the SuperClon result.
            Dim GH As GridHeader = mvarGridHeader.SuperClon
            GH.SetZhi(mvarZmax(numInt, numMom))
            GH.SetZlo(mvarZmin(numInt, numMom))
            Return GH
        End Get
    End Property


    ''' <summary>
    ''' Devuelve los puntos del modelo.
    ''' </summary>
    ReadOnly Property Puntos(NumIntensity As Integer, NumMoment As Integer) As List(Of PointType)
        Get
            Dim res As New List(Of PointType)
            For Each p As PuntoDisperso In mvarPuntos
                Dim pt As New PointType(p.X, p.Y, p.Z(NumIntensity, NumMoment))
                res.Add(pt)
            Next
            Return res
        End Get
    End Property


    ''' <summary>
    ''' Devuelve el número de intensidades.
    ''' </summary>
    ReadOnly Property NumIntensities As Integer
        Get
            ' Both counts come from the first point. With no points they are 0, so a scenario
            ' read with zero points writes back zero counts and no Zmin/Zmax values.
            If mvarPuntos.Count > 0 Then
                Return UBound(mvarPuntos(0).Z, 1)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Devuelve el número de momentos.
    ''' </summary>
    ReadOnly Property NumMoments As Integer
        Get
            If mvarPuntos.Count > 0 Then
                Return UBound(mvarPuntos(0).Z, 2)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Devuelve el número de puntos.
    ''' </summary>
    ReadOnly Property NumPuntos As Integer
        Get
            Return mvarPuntos.Count
        End Get
    End Property


    ''' <summary>
    ''' Interpola el valor de intensidad en un punto por el inverso del cuadrado de la distancia
    ''' </summary>
    Public Function Interpola(ByVal P As PointType, ByVal NumInt As Integer, ByVal NumMoment As Integer) As Double

        Dim R02 As Double = mvarR0 * mvarR0
        Dim c As Double = 0.0
        Dim d As Double = 0.0
        Dim d2 As Double = 0.0
        Dim Quad As Byte = 0

        Dim W As Double = 0.0
        Dim d2i As Double = 0.0
        Dim Suma As Double = 0.0
        Dim Cont(4) As Integer

        For Each pt As PuntoDisperso In mvarPuntos
            c = pt.X - P.x
            d = pt.Y - P.y
            d2 = c * c + d * d
            If d2 <= R02 Then
                ' The 1e-12 term avoids division by zero when a point coincides with P, and
                ' such a point then takes almost all the weight. Example: values 10 at
                ' distance 2 and 20 at distance 4 get weights 0.25 and 0.0625, so the result
                ' is (2.5 + 1.25) / 0.3125 = 12.
                d2i = 1 / (d2 + 0.000000000001)
                Suma += d2i * pt.Z(NumInt, NumMoment)
                W += d2i
                Quad = Cuadrante(c, d)
                Cont(Quad) += 1
            End If
        Next

        ' A value is returned only when points within R0 surround P in all four quadrants.
        ' Otherwise the result is 0, including when no point lies within R0.
        Dim OK As Boolean = (W > 0 And Cont(1) > 0 And Cont(2) > 0 And Cont(3) > 0 And Cont(4) > 0)
        If OK Then
            Return Suma / W
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Escribe el escenario en un fichero binario.
    ''' </summary>
    Public Sub WriteBinary(ByVal bw As BinaryWriter)

        ' Field order and types must match ReadBinary exactly, since the file carries no field
        ' tags.
        bw.Write(NumIntensities)
        bw.Write(NumMoments)
        bw.Write(NumPuntos)
        bw.Write(Frecuencia)
        bw.Write(Nombre)
        bw.Write(mvarR0)

        With mvarGridHeader
            bw.Write(.Nx) 'NumeroColumnas
            bw.Write(.Ny) 'numeroFilas
            bw.Write(.Xlo) 'Xlo
            bw.Write(.Xhi) 'Xhi
            bw.Write(.Ylo) 'Ylo
            bw.Write(.Yhi) 'Yhi
        End With

        ' The Zmin/Zmax pairs are interleaved per intensity and moment, with intensity as the
        ' outer loop, as ReadBinary expects.
        For NumInt1 As Integer = 1 To NumIntensities
            For NumMom1 As Integer = 1 To NumMoments
                bw.Write(CDbl(mvarZmin(NumInt1, NumMom1)))
                bw.Write(CDbl(mvarZmax(NumInt1, NumMom1)))
            Next
        Next

        For Each p As PuntoDisperso In mvarPuntos
            p.WriteBinary(bw)
        Next

    End Sub

    ''' <summary>
    ''' Lee el escenario en un fichero binario.
    ''' </summary>
    Public Shared Function ReadBinary(ByVal br As BinaryReader, Optional ByVal fullScenario As Boolean = True) As EscenarioDisperso

        Dim disperso As New EscenarioDisperso

        Dim NumInt As Integer = br.ReadInt32 'numeroIntensidades
        Dim NumMoments As Integer = br.ReadInt32 'numeroMomentos
        Dim npt As Integer = br.ReadInt32 'numeroPuntos
        Dim Frecuencia As Double = br.ReadDouble 'Frecuencia
        Dim Nombre As String = br.ReadString

        Dim r0 As Double = br.ReadDouble

        disperso.mvarFrequency = Frecuencia
        disperso.mvarNombre = Nombre
        disperso.mvarR0 = r0

        ' Nx and Ny are read as 16-bit values, so WriteBinary must write them as Short.
        Dim nc As Short = br.ReadInt16
        Dim nr As Short = br.ReadInt16
        Dim x1 As Double = br.ReadDouble
        Dim x2 As Double = br.ReadDouble
        Dim y1 As Double = br.ReadDouble
        Dim y2 As Double = br.ReadDouble
        disperso.mvarGridHeader = New GridHeader(nc, nr, x1, x2, y1, y2, 0, 0)

        ' This runs before any ReDim, so bad counts are rejected before arrays are sized from
        ' them. On a non-seekable stream only the sign check applies.
        ComprobarDimensiones(br, NumInt, NumMoments, npt)

        ReDim disperso.mvarZmax(NumInt, NumMoments)
        ReDim disperso.mvarZmin(NumInt, NumMoments)

        For NumInt1 = 1 To NumInt
            For NumMom1 = 1 To NumMoments
                disperso.mvarZmin(NumInt1, NumMom1) = br.ReadDouble
                disperso.mvarZmax(NumInt1, NumMom1) = br.ReadDouble
            Next
        Next

        disperso.mvarPuntos = New List(Of PuntoDisperso)
        For i As Integer = 1 To npt
            Dim punto As New PuntoDisperso(NumInt, NumMoments)
            ' Without fullScenario the points are placeholders at (0, 0) with zero
            ' intensities. Their bytes are left unread, so the stream stays at the start of
            ' the point block, while NumPuntos still reports the stored count.
            If fullScenario Then punto = PuntoDisperso.ReadBinary(br, NumInt, NumMoments)
            disperso.mvarPuntos.Add(punto)
        Next

        Return disperso

    End Function

    ''' <summary>
    ''' Comprueba que las dimensiones leídas son coherentes con los datos disponibles en el fichero.
    ''' </summary>
    Private Shared Sub ComprobarDimensiones(ByVal br As BinaryReader, ByVal NumInt As Integer, ByVal NumMoments As Integer, ByVal npt As Integer)
        If NumInt < 0 OrElse NumMoments < 0 OrElse npt < 0 Then
            Throw New InvalidDataException()
        End If
        Dim s As Stream = br.BaseStream
        If s.CanSeek Then
            Dim valores As Double = CDbl(NumInt) * CDbl(NumMoments)
            ' Bytes still needed: 16 per intensity/moment for the Zmin/Zmax pair, plus 16 per
            ' point for X and Y and 8 per value. For example, 2 intensities, 3 moments and 100
            ' points give 6*16 + 100*(16+48) = 6496. Working in Double keeps large counts from
            ' overflowing Int32.
            Dim requeridos As Double = valores * 16.0 + CDbl(npt) * (16.0 + valores * 8.0)
            If requeridos > CDbl(s.Length - s.Position) Then
                Throw New EndOfStreamException()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Points on an axis fall to the non-positive side: DifX = 0 counts as left and DifY = 0 as
    ''' below. A point coinciding with P is therefore counted in quadrant 3.
    ''' </summary>
    Private Shared Function Cuadrante(ByVal Difx As Double, ByVal DifY As Double) As Byte
        Dim IndQ As Byte = 0
        If Difx > 0.0 Then
            If DifY > 0.0 Then
                Return 1
            Else
                Return 4
            End If
        Else
            If DifY > 0.0 Then
                Return 2
            Else
                Return 3
            End If
        End If
    End Function
End Class


''' <summary>
''' Representa un punto de calculo de un escenario representado mediante puntos dispersos
''' </summary>
<Serializable> Public Class PuntoDisperso
    ''' <summary>
    ''' La posición del punto
    ''' </summary>
    Public X, Y As Double
    ''' <summary>
    ''' La intensidad imputable al punto, para cada tipo de intensidad y cada momento
    ''' </summary>
    Public Z(,) As Double

    Public Sub New()
        X = 0.0
        Y = 0.0
        ' Z(0, 0) means no intensities or moments, since indices start at 1.
        ReDim Z(0, 0)
    End Sub

    Public Sub New(ByVal numInt As Integer, ByVal NumMom As Integer)
        X = 0.0
        Y = 0.0
        ReDim Z(numInt, NumMom)
    End Sub


    Public Function ToPointType(ByVal Numint As Integer, ByVal NumMom As Integer) As PointType
        Dim pto As New PointType(X, Y, Z(Numint, NumMom))
        Return pto
    End Function

    Public Sub WriteBinary(ByVal bw As BinaryWriter)
        bw.Write(X)
        bw.Write(Y)
        ' No counts are written, so the reader must be given NumInt and NumMom.
        Dim numInt As Integer = UBound(Z, 1)
        For NumInt1 = 1 To numInt
            Dim numMoments As Integer = UBound(Z, 2)
            For NumMom1 = 1 To numMoments
                bw.Write(Z(NumInt1, NumMom1))
            Next
        Next
    End Sub

    Public Shared Function ReadBinary(ByVal br As BinaryReader, ByVal NumInt As Integer, ByVal NumMom As Integer) As PuntoDisperso
        Dim punto As New PuntoDisperso
        ReDim punto.Z(NumInt, NumMom)
        punto.X = br.ReadDouble
        punto.Y = br.ReadDouble
        Dim numInt1 As Integer = UBound(punto.Z, 1)
        For NumInt2 = 1 To numInt1
            Dim numMom1 As Integer = UBound(punto.Z, 2)
            For NumMom2 = 1 To numMom1
                punto.Z(NumInt2, NumMom2) = br.ReadDouble
            Next
        Next
        Return punto
    End Function

End Class
