' Represents a named polygon with an integer attribute, keeping its vertices in a 1-based array
' whose slot 0 is unused, so Nver is the array's upper bound. Editing methods resize and refill
' that array; geometric methods walk vertices 1 to Nver and close the ring by pairing the last
' vertex with the first. Polygons load from a binary file with a position table, or from a text
' file, into 1-based arrays that InsideArrayOfPolygons searches and OrdenaPorAtributo sorts.
Option Strict On
<System.CLSCompliant(True)>
<System.Serializable()>
Partial Public Class Poligono
    '   Class for polygons
    Private mvarNombrePol As String
    Private mvarAtributo As Integer
    Private mvarVertice() As PointType
    Sub New(ByVal NumVertices As Integer)
        mvarNombrePol = ""
        mvarAtributo = 0
        ' Makes NumVertices + 1 slots so that indices 1..NumVertices are valid; New Poligono(0)
        ' gives an empty polygon with Nver = 0.
        ReDim mvarVertice(NumVertices)
        Dim J As Integer
        For J = 0 To NumVertices
            mvarVertice(J) = New PointType
        Next J
    End Sub
    Sub New(ByVal originalPol As Poligono)
        IgualaCon(originalPol)
    End Sub
    Public Sub Clear()
        mvarNombrePol = ""
        mvarAtributo = 0
        ReDim mvarVertice(0)
    End Sub
    Default Public ReadOnly Property Vertice(ByVal index As Integer) As PointType
        Get
            ' Indices outside 1..Nver, including 0, return Nothing instead of throwing.
            If index > 0 And index <= Nver Then
                Return mvarVertice(index)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property Nver() As Integer
        '   Number of vertices
        Get
            If mvarVertice Is Nothing Then
                Return 0
            Else
                Return UBound(mvarVertice)
            End If
        End Get
    End Property
    Public ReadOnly Property NombrePol() As String
        Get
            Return mvarNombrePol
        End Get
    End Property
    Public ReadOnly Property Atributo() As Integer
        Get
            Return mvarAtributo
        End Get
    End Property
    ''' <summary>
    ''' Computes the area-weighted centroid from shoelace sums over consecutive vertex pairs;
    ''' returns Nothing when the signed area is zero, as with collinear points or fewer than three
    ''' vertices.
    ''' </summary>
    Public ReadOnly Property Centroide() As PointType
        Get
            Dim K As Integer
            Dim Kmas1 As Integer
            Dim Nver As Integer = Me.Nver
            Dim dx1 As Double, dy1 As Double
            Dim dx2 As Double, dy2 As Double
            Dim Areatotal As Double
            Dim SumX As Double = 0.0#
            Dim SumY As Double = 0.0#
            Dim P As New PointType
            Dim At As Double
            Dim XX(Nver) As Double
            Dim YY(Nver) As Double
            '   Relative coordinates to first vertix
            For K = 1 To Nver
                XX(K) = mvarVertice(K).x - mvarVertice(1).x
                YY(K) = mvarVertice(K).y - mvarVertice(1).y
            Next K
            '   Whole area
            For K = 1 To Nver
                Kmas1 = K + 1
                If Kmas1 > Nver Then Kmas1 = 1
                dx1 = XX(K) : dy1 = YY(K)
                dx2 = XX(Kmas1) : dy2 = YY(Kmas1)
                ' At is the cross product of consecutive relative positions; the area term sums to
                ' the same signed area as half the sum of At.
                At = dx1 * dy2 - dx2 * dy1
                Areatotal += (dy2 - dy1) * (dx2 + dx1) / 2
                SumX += (dx1 + dx2) * At
                SumY += (dy1 + dy2) * At
            Next K
            '   Return value
            If Areatotal = 0.0# Then
                Return Nothing
            Else
                ' For the unit square (0,0),(1,0),(1,1),(0,1), Areatotal = 1 and SumX = SumY = 3,
                ' giving (0.5, 0.5); reversing the winding negates both the sums and the area, so
                ' the point is unchanged.
                P.x = SumX / Areatotal / 6.0# + mvarVertice(1).x
                P.y = SumY / Areatotal / 6.0# + mvarVertice(1).y
                P.z = 0.0#
                Return P
            End If
        End Get
    End Property
    Public Function AreaXYOfBounds() As Double
        '   Area of best-fit rectangle with axes parallel to X and Y
        Dim Pmin As New PointType
        Dim Pmax As New PointType
        '   Gets bounds
        GetBounds(Pmax, Pmin, True)
        '   The area is the product of delta X and delta Y
        Return Math.Abs(((Pmax.x - Pmin.x) * (Pmax.y - Pmin.y)))
    End Function
    Public Sub Nombra(ByVal Name As String)
        mvarNombrePol = Name
    End Sub
    ''' <summary>
    ''' Stores a copy of P; the array grows only when index is past Nver, so an index inside the
    ''' range replaces an existing vertex.
    ''' </summary>
    Public Sub AddVertice(ByVal index As Integer, ByVal P As PointType)
        Dim Nv As Integer = Me.Nver
        If index > Nv Then ReDim Preserve mvarVertice(index)
        mvarVertice(index) = New PointType(P)
    End Sub
    Public Sub RemoveVertice(ByVal Index As Integer)
        Dim Nv As Integer = Me.Nver
        Dim K As Integer
        ' For Nver = 4 and Index = 2, slots 2 and 3 take the values of slots 3 and 4, and the last
        ' slot is then dropped.
        For K = Index To Nv - 1
            mvarVertice(K).IgualaCon(mvarVertice(K + 1))
        Next K
        ReDim Preserve mvarVertice(Nv - 1)
    End Sub
    Public Sub InsertVertice(ByVal index As Integer, ByVal newPoint As PointType)
        Dim K As Integer
        Dim Nv As Integer = Me.Nver
        ' Enlarges vertices array
        ReDim Preserve mvarVertice(Nv + 1)
        ' The new last slot needs an object before IgualaCon can copy into it during the shift.
        mvarVertice(Nv + 1) = New PointType
        ' Shift
        For K = Nv To index Step -1
            mvarVertice(K + 1).IgualaCon(mvarVertice(K))
        Next K
        ' Inserts new point
        mvarVertice(index) = New PointType(newPoint)
    End Sub
    Public Sub PonAtributo(ByVal K As Integer)
        mvarAtributo = K
    End Sub
    ''' <summary>
    ''' Ray casting: counts edge crossings of a ray from the site toward +x, and an odd count means
    ''' inside.
    ''' </summary>
    Public Function InsidePol(ByVal Sitio As PointType) As Boolean
        '   Determine whether a site is inside the polygon
        Dim nv As Integer = Me.Nver
        If nv < 3 Then Return False
        Dim I As Integer, J As Integer, Jmas1 As Integer, nc As Integer
        Dim x0 As Double
        Dim x(nv - 1) As Double, y(nv - 1) As Double
        nc = 0
        ' Shifts the vertices so that the site is the origin, storing them 0-based so that the
        ' previous index can wrap with Mod.
        For J = 0 To nv - 1
            Jmas1 = J + 1
            x(J) = mvarVertice(Jmas1).x - Sitio.x
            y(J) = mvarVertice(Jmas1).y - Sitio.y
        Next J
        For J = 0 To nv - 1
            I = (J + nv - 1) Mod nv
            ' The half-open test counts an edge only when it straddles Y = 0, so a vertex on the
            ' ray is counted once and horizontal edges are skipped.
            If (y(J) > 0.0# And y(I) <= 0.0#) Or (y(I) > 0.0# And y(J) <= 0.0#) Then
                ' x0 is where the edge meets Y = 0, found by linear interpolation; only crossings
                ' to the right of the site count.
                x0 = (x(J) * y(I) - x(I) * y(J)) / (y(I) - y(J))
                If x0 > 0 Then
                    nc = nc + 1
                End If
            End If
        Next J
        ' For the unit square and the site (0.5, 0.5), only the right edge crosses, at x0 = 0.5,
        ' so nc = 1 and the site is inside.
        Return (nc Mod 2) = 1
    End Function
    ''' <summary>
    ''' Returns -1 when there are no slots beyond 0, 0 when no polygon contains the site, and
    ''' otherwise the index of the first polygon that does, or its attribute.
    ''' </summary>
    Public Shared Function InsideArrayOfPolygons(ByVal Sitio As PointType, ByVal Polis() As Poligono, Optional ByVal DevuelveAtributo As Boolean = False) As Integer
        Dim Npols As Integer = UBound(Polis)
        If Npols <= 0 Then Return -1
        '   Searches from 1 to Npols
        Dim J As Integer
        For J = 1 To Npols
            If Polis(J).InsidePol(Sitio) Then
                Return CInt(IIf(DevuelveAtributo, Polis(J).Atributo, J))
            End If
        Next J
        Return 0
    End Function
    Public Function InsideArchivoPoligonos(ByVal Archivo As String, ByVal Sitio As PointType, Optional ByVal DevuelveAtributo As Boolean = False) As Integer
        Dim Polis() As Poligono
        '   Reads all polygons in file
        Polis = LeeVariosPoligonos2D(Archivo)
        Return InsideArrayOfPolygons(Sitio, Polis, DevuelveAtributo)
    End Function
    ''' <summary>
    ''' Binary layout: an Int32 count, a table of Int32 record positions, then records of an Int32
    ''' vertex count, 20 name characters, an Int32 attribute, four Singles of bounds and Single x, y
    ''' pairs; returns the vertex count, or 0 when Kpol is out of range.
    ''' </summary>
    Public Function LeeUnPoligono2D(ByVal Archivo As String, ByVal Kpol As Integer) As Integer
        Dim J As Integer
        Dim respuesta As Integer
        Dim nombre(19) As Char
        '   Open file
        Dim fsp As System.IO.FileStream = New System.IO.FileStream(Archivo, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
        Dim drp As System.IO.BinaryReader = New System.IO.BinaryReader(fsp)
        Try
            Dim Npols As Integer = drp.ReadInt32()
            Dim ptrpols(Npols) As Integer
            ' The range check comes before Clear, so an invalid Kpol leaves the polygon unchanged.
            If Kpol <= 0 Or Kpol > Npols Then
                fsp.Close()
                fsp.Dispose()
                drp.Close()
                Return 0
            End If
            Me.Clear()
            Dim xmin As Single, xmax As Single, ymax As Single, ymin As Single
            For J = 1 To Npols
                ptrpols(J) = drp.ReadInt32
            Next J
            ' Stored positions count from 1.
            fsp.Position = ptrpols(Kpol) - 1
            respuesta = drp.ReadInt32()
            mvarNombrePol = ""
            nombre = drp.ReadChars(20)
            For J = 0 To 19
                mvarNombrePol = mvarNombrePol + nombre(J)
            Next J
            mvarAtributo = drp.ReadInt32
            xmin = drp.ReadSingle
            xmax = drp.ReadSingle
            ymax = drp.ReadSingle
            ymin = drp.ReadSingle
            ReDim mvarVertice(respuesta)
            For J = 1 To respuesta
                ' Arguments are evaluated left to right, so the first Single read is x and the
                ' second is y.
                mvarVertice(J) = New PointType(drp.ReadSingle, drp.ReadSingle, 0)
            Next J
            fsp.Close()
            drp.Close()
            fsp.Dispose()
            Return respuesta
        Finally
            ' Runs on every exit, including exceptions from a short file, so the exclusively
            ' opened file is released.
            fsp.Close()
        End Try
    End Function
    Public Shared Function LeeVariosPoligonos2D(ByVal Archivo As String) As Poligono()
        Dim Npols As Integer
        '   Open file
        Dim fsp As System.IO.FileStream = New System.IO.FileStream(Archivo, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
        Dim drp As System.IO.BinaryReader = New System.IO.BinaryReader(fsp)
        Try
            Npols = drp.ReadInt32
        Finally
            ' The file must be closed here because each LeeUnPoligono2D call reopens it with
            ' FileShare.None.
            fsp.Close()
        End Try
        drp.Close()
        Dim J As Integer
        Dim Polis(Npols) As Poligono
        For J = 1 To Npols
            Polis(J) = New Poligono(0)
            Polis(J).LeeUnPoligono2D(Archivo, J)
        Next J
        Return Polis
    End Function
    ''' <summary>
    ''' Reads repeated text records until end of file: a name, an attribute, a vertex count, then
    ''' that many x, y pairs; returns the polygon count.
    ''' </summary>
    Private Function LeeBNA(ByVal Archivo As String, ByRef Polis() As Poligono) As Integer
        Dim UnidadLibre As Integer = FreeFile()
        Dim I As Integer, NumVert As Integer, Npol As Integer
        Dim textoAtributo As String = ""
        Dim NombrePol As String = ""
        ReDim Polis(0)
        FileOpen(UnidadLibre, Archivo, OpenMode.Input)
        Try
            Npol = 0
            Do While Not EOF(UnidadLibre)
                Npol = Npol + 1
                Input(UnidadLibre, NombrePol)
                Input(UnidadLibre, textoAtributo)
                Input(UnidadLibre, NumVert)
                ReDim Preserve Polis(Npol)
                Polis(Npol) = New Poligono(0)
                ReDim Polis(Npol).mvarVertice(NumVert)
                Polis(Npol).mvarNombrePol = NombrePol
                ' CInt throws on non-numeric attribute text; Finally still closes the file.
                Polis(Npol).PonAtributo(CInt(textoAtributo))
                Dim xmin As Single = 1.0E+20, xmax As Single = -1.0E+20
                Dim ymin As Single = 1.0E+20, ymax As Single = -1.0E+20
                For I = 1 To NumVert
                    Dim x As Single, y As Single
                    Input(UnidadLibre, x)
                    Input(UnidadLibre, y)
                    Polis(Npol).mvarVertice(I) = New PointType(x, y, 0)
                Next I
            Loop
        Finally
            FileClose(UnidadLibre)
        End Try
        Return Npol
    End Function
    Public Function InternalCosineAtVertex(ByVal index As Integer) As Double
        '   Function InternalCosineAtVertex(index)
        '
        '   Description
        '     Computes the cosine of the internal angle at a given vertex
        '
        '   Parameters
        '     index (I) The index of the vertex where cosine is computed
        '
        '   Returns
        '     A double equal to the cosine of the internal angle at the vertex
        '
        '   Algorithm
        '     cos(a) = (u1 dot u2)/||u1||/||u2||
        If index <= 0 Or index > Nver Then Throw New InvalidCastException("At attempt has been made to compute cosine at an unexistant vertex")
        Dim ipred As Integer = index - 1
        If ipred = 0 Then ipred = Nver
        Dim iposte As Integer = index + 1
        If iposte > Nver Then iposte = 1
        Dim u1 As New PointType(mvarVertice(ipred) - mvarVertice(index))
        Dim u2 As New PointType(mvarVertice(iposte) - mvarVertice(index))
        ' At a square corner (0,0) with neighbours (0,1) and (1,0), the dot product is 0, so the
        ' cosine is 0.
        Return u1.Dot(u2) / u1.Magnitud / u2.Magnitud
    End Function
    Public Function NormalVectorAtVertex(ByVal index As Integer) As PointType
        '   Function NormalVectorAtVertex(index)
        '
        '   Description
        '     Returns the Normal to the polygon at a given vertex
        '
        '   Parameters
        '     index (I) The index of the vertex where normal vector is computed
        '
        '   Returns
        '     A PointType with the unit normal vector at the vertex, computed
        '     from the preceding and posterior vertices
        '
        '   Algorithm
        '     u(n) = u1(n) x u2(n)/||u1(n) x u2(n)||
        If index <= 0 Or index > Nver Then Throw New InvalidCastException("At attempt has been made to compute normal vector at an unexistant vertex")
        Dim ipred As Integer = index - 1
        If ipred = 0 Then ipred = Nver
        Dim iposte As Integer = index + 1
        If iposte > Nver Then iposte = 1
        Dim d1 As New PointType(mvarVertice(ipred) - mvarVertice(index))
        Dim d2 As New PointType(mvarVertice(iposte) - mvarVertice(index))
        ' Swapping the two edges flips the cross product, so the normal's direction follows the
        ' vertex winding.
        Return (d1 & d2).Normaliza
    End Function
    Public Sub PonSentido(ByVal Sentido As TipoSentido)
        '   Sub PonSentido(Sentido)
        '
        '   Description
        '     Forces polygon to be clockwise or counterclockwise
        '
        '   Parameters
        '     Sentido (I) A value of type TipoSentido, either ClockWise or CounterClockWise
        '
        '   Algorithm
        '     Polygons are clockwise when the area computed according to the following expression is positive
        '
        '      Area = sum(i = 1,...,Nver) (y(ip1)-y(i))*(x(ip1)+x(i))/2
        '
        '      ip1 = i+1 mod Nver
        Dim Nver As Integer = Me.Nver
        Dim I As Integer, ip1 As Integer
        Dim Area As Double = Me.Area
        Dim Areaterm As Double
        Dim AreaFromVertexes As Double = 0.0#
        ' For (0,0),(1,0),(1,1),(0,1) this sum is +1.
        For I = 1 To Nver
            ip1 = I + 1
            If ip1 > Nver Then ip1 = 1
            Areaterm = (mvarVertice(ip1).y - mvarVertice(I).y) * (mvarVertice(ip1).x + mvarVertice(I).x) / 2
            AreaFromVertexes += Areaterm
        Next I
        '   Check sign
        If AreaFromVertexes * Sentido > 0.0# Then
            '   Sentido (-1, 1) = (counterclockwise, clockwise)
            Dim newPol As New Poligono(Nver)
            ' The order is reversed when the sum has the same sign as Sentido, so the +1 square is
            ' reversed for ClockWise and kept for CounterClockWise.
            newPol.IgualaCon(Me)
            For I = 1 To Nver
                ip1 = Nver - I + 1
                mvarVertice(I).IgualaCon(newPol.mvarVertice(ip1))
            Next I
        End If
    End Sub
    ''' <summary>
    ''' Removes each vertex equal to its successor; the last vertex is never compared with the
    ''' first.
    ''' </summary>
    Public Sub QuitaDuplicados(Optional ByVal incluyeZ As Boolean = True)
        Dim I As Integer
        If Nver <= 1 Then Exit Sub
        I = 1
        Do
            If incluyeZ Then
                If mvarVertice(I) = mvarVertice(I + 1) Then
                    Me.RemoveVertice(I)
                    ' Stepping back re-checks the same position, so A, A, A, B becomes A, B.
                    I = I - 1
                End If
            Else
                If mvarVertice(I).x = mvarVertice(I + 1).x And _
                   mvarVertice(I).y = mvarVertice(I + 1).y Then
                    Me.RemoveVertice(I)
                    I = I - 1
                End If
            End If
            I = I + 1
        Loop Until I > Nver - 1
    End Sub
    ''' <summary>
    ''' Without LimpiaPrimero, the bounds extend the values already in Pmax and Pmin, so several
    ''' polygons can be merged; with it they start from ±1E+20, which stay when there are no
    ''' vertices.
    ''' </summary>
    Public Sub GetBounds(ByRef Pmax As PointType, ByRef Pmin As PointType, Optional ByVal LimpiaPrimero As Boolean = False)
        '   Routine Function GetBounds(Pmax, Pmin)
        '
        '   Description
        '        Returns extreme coordinates of the polygon as the max and min of
        '        every vertex coordinates
        '
        '   Parameters
        '        Pmax (O) PointType that returns the maximum coordinates
        '        Pmin (O) PointType that returns the minimum coordinates
        Dim I As Integer
        Dim Nver As Integer = Me.Nver
        If LimpiaPrimero Then
            Pmax.IgualaCon(New PointType(-1.0E+20, -1.0E+20, -1.0E+20))
            Pmin.IgualaCon(New PointType(1.0E+20, 1.0E+20, 1.0E+20))
        End If
        If Nver <= 0 Then Exit Sub
        For I = 1 To Nver
            Pmax.x = System.Math.Max(Pmax.x, Me.mvarVertice(I).x)
            Pmax.y = System.Math.Max(Pmax.y, Me.mvarVertice(I).y)
            Pmax.z = System.Math.Max(Pmax.z, Me.mvarVertice(I).z)
            Pmin.x = System.Math.Min(Pmin.x, Me.mvarVertice(I).x)
            Pmin.y = System.Math.Min(Pmin.y, Me.mvarVertice(I).y)
            Pmin.z = System.Math.Min(Pmin.z, Me.mvarVertice(I).z)
        Next I
    End Sub
    Public Shared Sub OrdenaPorAtributo(ByRef Polis() As Poligono)
        If Polis Is Nothing Then Exit Sub
        Dim Npols As Integer = UBound(Polis)
        '   If no pol has been defined, exit
        If Npols <= 1 Then Exit Sub
        '   Forms array of attributes
        Dim Atributos(Npols) As Integer
        Dim I As Integer
        For I = 1 To Npols
            Atributos(I) = Polis(I).Atributo
        Next I
        ' Slot 0 stays first as long as every attribute exceeds this key; Array.Sort is not
        ' stable, so equal attributes may reorder.
        Atributos(0) = -100000
        ' Sorts
        System.Array.Sort(Atributos, Polis)
    End Sub
    ''' <summary>
    ''' Maps triangles found in a plane back to 3D: column J of ixy3 holds three column indices into
    ''' xy, whose rows hold that plane's coordinates.
    ''' </summary>
    Private Function AcomodaTriangulos(ByVal Plan As Short, ByVal xy(,) As Double, ByVal ixy3(,) As Short) As Triangulo()
        Dim J As Integer
        Dim Ntot As Integer = Nver - 2
        Dim Z(Ntot) As Triangulo
        Dim v1 As New PointType, v2 As New PointType, v3 As New PointType
        For J = 1 To Ntot
            Select Case Plan
                Case 1
                    v1.x = xy(1, ixy3(1, J))
                    v1.y = xy(2, ixy3(1, J))
                    v1.z = xy(3, ixy3(1, J))
                    v2.x = xy(1, ixy3(2, J))
                    v2.y = xy(2, ixy3(2, J))
                    v2.z = xy(3, ixy3(2, J))
                    v3.x = xy(1, ixy3(3, J))
                    v3.y = xy(2, ixy3(3, J))
                    v3.z = xy(3, ixy3(3, J))
                ' Plane 2 stores the rows as x, z, y and plane 3 as y, z, x.
                Case 2
                    v1.x = xy(1, ixy3(1, J))
                    v1.z = xy(2, ixy3(1, J))
                    v1.y = xy(3, ixy3(1, J))
                    v2.x = xy(1, ixy3(2, J))
                    v2.z = xy(2, ixy3(2, J))
                    v2.y = xy(3, ixy3(2, J))
                    v3.x = xy(1, ixy3(3, J))
                    v3.z = xy(2, ixy3(3, J))
                    v3.y = xy(3, ixy3(3, J))
                Case 3
                    v1.y = xy(1, ixy3(1, J))
                    v1.z = xy(2, ixy3(1, J))
                    v1.x = xy(3, ixy3(1, J))
                    v2.y = xy(1, ixy3(2, J))
                    v2.z = xy(2, ixy3(2, J))
                    v2.x = xy(3, ixy3(2, J))
                    v3.y = xy(1, ixy3(3, J))
                    v3.z = xy(2, ixy3(3, J))
                    v3.x = xy(3, ixy3(3, J))
            End Select
            Z(J) = New Triangulo
            Z(J) = Triangulo.LlenaConVertices(v1, v2, v3)
        Next J
        Return Z
    End Function
    ''' <summary>
    ''' errMsg is cleared at once, so it must not be Nothing; on success it is left empty.
    ''' </summary>
    Public Function Triangulate(ByRef errMsg As ArrayList) As Triangulo()
        '   Routine Function Triangulate(errMsg)
        '
        '   Description
        '      Triangulates a polygon
        '
        '   Parameters
        '      errMsg (O) An ArrayList object that contains error messages, if present
        '
        '   Returns
        '      An array with the triangulation instance
        Dim np As Short
        Dim Z() As Triangulo
        Dim errMsgInst As String
        errMsg.Clear()
        ' CShort throws OverflowException above 32767 vertices.
        np = CShort(Nver)
        If np < 3 Then
            errMsg.Add("Polygon has too few vertex")
            Return Nothing
        End If
        '   We try triangulating in the three planes 1 (x,y),2 (x,z) and 3 (y,z)
        errMsgInst = ""
        Z = TriangulateInPlane(1, errMsgInst)
        If Not IsNothing(Z) Then
            errMsg.Clear()
            Return Z
        End If
        '   If it fails, we try the next plane
        errMsg.Add("In plane XY: " & errMsgInst)
        Z = TriangulateInPlane(2, errMsgInst)
        If Not IsNothing(Z) Then
            errMsg.Clear()
            Return Z
        End If
        errMsg.Add("In plane XZ: " & errMsgInst)
        Z = TriangulateInPlane(3, errMsgInst)
        If Not IsNothing(Z) Then
            errMsg.Clear()
            Return Z
        End If
        errMsg.Add("In plane YZ: " & errMsgInst)
        Return Nothing
    End Function
End Class
