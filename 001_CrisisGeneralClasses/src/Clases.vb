' Models seismic sources and the sites where hazard is computed, and loads and draws the maps and
' site lists that go with them. RegionSismo keeps a source's vertices and splits them into
' triangles (Tri) and normalized copies (TriKN), which drive its area, distance and focus
' searches. It also holds Poisson or characteristic seismicity and the polygons that pick an
' attenuation model, and integrates exceedance rates at a site in GetPoissonRates. Triangula must
' run after the vertices and source type are set, and the Mu and Beta concentrations must be
' filled, before areas, distances, drawings or rates mean anything. MallaCalculo describes a grid
' or a list of computation sites, and its grid axes also serve as magnitude and distance bins for
' disaggregation. Mapita and Lista read outlines and sites from shapefiles or ASCII files, ParamJB
' carries one focus with its local unit vectors and cached distances, and the structures hold
' seismicity parameters and result arrays.
Imports WELTEZO.FileTypes
Imports Crisis.Geometry
Imports Crisis.GeneralFunctions
Imports Crisis.Attenuation
Imports WELTEZO.RandomFunctions
Imports Crisis.Graph
Imports Crisis.Math
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO
Imports System.Drawing.Drawing2D


<System.CLSCompliant(True)> Public Module Clases

    ''' <summary>
    ''' A seismic source of area, line or point type. Loops over its arrays start at index 1.
    ''' Triangula fills Nver−2 triangles for an area, Nver−1 degenerate triangles (segments) for a
    ''' line and Nver collapsed triangles for points, and ComputeArea, SacaPosDistFocalMinima and
    ''' the drawing code loop over exactly those counts.
    ''' </summary>
    Public Class RegionSismo

        ''' <summary>
        ''' Source outline as a 1-based polygon; its Nver sets the loop bounds for triangles, area,
        ''' drawing and shapefile export.
        ''' </summary>
        Public Vertices As Poligono
        Public Tri() As Triangulo
        ''' <summary>
        ''' Copies of Tri passed through KiloNormalizaTriangulo with vertex 1 as reference; area,
        ''' length and nearest-point searches read these rather than Tri, so both arrays must be
        ''' refreshed together.
        ''' </summary>
        Public TriKN() As Triangulo
        ''' <summary>
        ''' Poisson parameters read when Model is Poisson; GetPoissonRates reads Lambda0 and M0 from
        ''' here whatever Model holds.
        ''' </summary>
        Public DatPoiss As SismicidadPoisson
        Public DatCarac As SismicidadCaracteristica
        ''' <summary>
        ''' Attenuation model index for each PolAte polygon, in parallel with PolAte; Imo(0) is the
        ''' fallback used by GetPreferredModel when the site lies in no polygon.
        ''' </summary>
        Public Imo() As Short
        Public PolAte() As Poligono
        ''' <summary>
        ''' Shared multiplier used in both MomentRate formulas of the seismicity structures.
        ''' </summary>
        Public Shared CteC As Double = 1.1220184543019652E+16
        ''' <summary>
        ''' Equal to 1.5·ln(10), so exp(CteD·M) equals 10^(1.5·M); it appears as the exponent rate
        ''' in the moment-rate integrals.
        ''' </summary>
        Public Shared CteD As Double = 1.5 * System.Math.Log(10)
        ''' <summary>
        ''' These shared limits are not checked inside this class.
        ''' </summary>
        Public Shared Max_Focos As Short = 8000
        Public Shared Max_Vertices As Short = 2000
        Public Shared Max_RegEspAt As Short = 20

        Private mvarNombreReg As String = ""
        Private mvarTipoFuente As Enumerations.TipoSource = 0
        Private mvarModel As Enumerations.TipoProceso = Enumerations.TipoProceso.Poisson
        Private mvarActiva As Boolean = False
        ''' <summary>
        ''' K1 and K2 give the rupture size R0 = K1·exp(K2·M) in ParamJB's RJB and RRup distances;
        ''' GetPoissonRates passes them through for every focus and magnitude.
        ''' </summary>
        Private mvarRrup_K1 As Double = 0.005642
        Private mvarRrup_K2 As Double = 1.1513
        ''' <summary>
        ''' Concentrations of the maximum magnitude; SacaConcentracionesMu refills them, and NumMu
        ''' and the default property Mu read them from index 1.
        ''' </summary>
        Private mvarMu(0) As ProbabilityConcentration
        ''' <summary>
        ''' Concentrations of beta; SacaConcentracionesBeta refills them and Nbeta and Beta read
        ''' them from index 1.
        ''' </summary>
        Private mvarBeta(0) As ProbabilityConcentration
        ''' <summary>
        ''' Cache written by ComputeArea; the Area property recomputes it on every read.
        ''' </summary>
        Private mvarArea As Double
        ''' <summary>
        ''' Plain UI flag; Iguala does not copy it.
        ''' </summary>
        Public Seleccionada As Boolean

        '----------------------------------------------------------------------
        'Inicializa la región
        '----------------------------------------------------------------------
        Public Sub New(ByVal Nver As Integer, ByVal Nate As Short)

            ' Builds a region for Nver vertices and Nate attenuation polygons. Negative counts are
            ' clamped to 0, arrays run from 0 to the count, and every slot gets its own object so
            ' later Iguala calls on Tri, TriKN and PolAte never meet Nothing.
            Dim i As Integer
            Dim Temp As Integer

            ' Example: Nver = −3 becomes 0, giving a Poligono(0) and one-slot Tri and TriKN
            ' arrays.
            Temp = System.Math.Max(0, Nver)
            Vertices = New Poligono(Temp)
            ReDim Tri(Temp), TriKN(Temp)
            For i = 0 To Temp
                Tri(i) = New Triangulo
                TriKN(i) = New Triangulo
            Next

            ' DatCarac and DatPoiss are structures, so assigning Nothing resets every field to
            ' zero.
            DatCarac = Nothing
            DatPoiss = Nothing

            ' Slot 0 always exists, so PolAte(0) and Imo(0) are present even with Nate = 0, which
            ' GetPreferredModel relies on as its default.
            Temp = System.Math.Max(0, CInt(Nate))
            ReDim PolAte(Temp)

            For i = 0 To Temp
                PolAte(i) = New Poligono(0)
            Next

            ReDim Imo(Temp)
            For i = 0 To Temp
                Imo(i) = 0
            Next

        End Sub
        '----------------------------------------------------------------------

        '----------------------------------------------------------------------
        Public Function Triangula() As ArrayList
            ' Rebuilds Tri and TriKN from Vertices according to TipoFuente and returns the
            ' warnings of the area triangulation; an empty list means success, which
            ' DibujoTriangulación checks through Count. The area is recomputed at the end so Area
            ' matches the new triangles.
            Dim Arr_Warn As New ArrayList
            Dim OTri() As Triangulo
            Dim k As Integer
            Dim Nv1 As Integer

            Select Case TipoFuente
                Case Enumerations.TipoSource.Area
                    ' For an area source the polygon's own Triangulate splits it; on failure it
                    ' returns Nothing and the warnings, leaving Tri, TriKN and the cached area as
                    ' they were.
                    OTri = Vertices.Triangulate(Arr_Warn)
                    If OTri Is Nothing Then Return Arr_Warn
                    ' A polygon with n vertices gives n−2 triangles, e.g. 5 vertices fill Tri(1)
                    ' to Tri(3); Iguala copies into the existing objects instead of replacing
                    ' them.
                    Nv1 = Vertices.Nver - 2
                    For k = 1 To Nv1
                        Tri(k).Iguala(OTri(k))
                        ' Each normalized copy uses vertex 1 of the outline as reference, so all
                        ' TriKN share one origin.
                        TriKN(k) = Tri(k).KiloNormalizaTriangulo(Vertices.Vertice(1))
                    Next

                Case Enumerations.TipoSource.Line
                    ' A line with n vertices gives n−1 segments, each stored as a triangle whose
                    ' third vertex repeats the second, e.g. 4 vertices give segments 1–2, 2–3 and
                    ' 3–4.
                    Nv1 = Vertices.Nver - 1
                    For k = 1 To Nv1
                        Tri(k) = Triangulo.LlenaConVertices(Vertices.Vertice(k), Vertices.Vertice(k + 1), Vertices.Vertice(k + 1))
                        TriKN(k) = Tri(k).KiloNormalizaTriangulo(Vertices.Vertice(1))
                    Next

                Case Enumerations.TipoSource.Point
                    ' Each point source vertex becomes a triangle with all three vertices at that
                    ' point.
                    Nv1 = Vertices.Nver
                    For k = 1 To Nv1
                        Tri(k) = Triangulo.LlenaConVertices(Vertices.Vertice(k), Vertices.Vertice(k), Vertices.Vertice(k))
                        TriKN(k) = Tri(k).KiloNormalizaTriangulo(Vertices.Vertice(1))
                    Next
            End Select

            ' ComputeArea reads TriKN, so it has to follow the loops above.
            ComputeArea()
            Triangula = Arr_Warn

        End Function                        'Triangula
        '----------------------------------------------------------------------
        Public Sub ComputeArea()
            ' Sums a size measure from TriKN into mvarArea: triangle areas for an area source,
            ' segment lengths between vertices 1 and 2 of each TriKN for a line, and the vertex
            ' count for points. Any other source type yields 0.
            Dim Sarea As Double = 0
            Dim k As Integer = 0
            Dim Nv As Integer = Vertices.Nver

            Select Case mvarTipoFuente

                Case Enumerations.TipoSource.Area
                    For k = 1 To Nv - 2
                        ' The False argument is passed straight to Triangulo.Area for every
                        ' triangle.
                        Sarea = Sarea + TriKN(k).Area(False)
                    Next

                Case Enumerations.TipoSource.Line
                    For k = 1 To Nv - 1
                        ' Example: a line whose normalized vertices are (0,0,0), (3,4,0) and
                        ' (3,10,0) gets 5 + 6 = 11.
                        Sarea = Sarea + (TriKN(k).Vertice(1) - TriKN(k).Vertice(2)).Magnitud
                    Next

                Case Enumerations.TipoSource.Point
                    ' For point sources the "area" is just the number of points, so per-area rates
                    ' in GetDBFRecord become per-point rates.
                    Sarea = Nv

            End Select

            mvarArea = Sarea

        End Sub
        '-------------------------------------------------------------------------
        Public Property Model() As Enumerations.TipoProceso

            Get
                Model = mvarModel
            End Get

            Set(ByVal Value As Enumerations.TipoProceso)
                mvarModel = Value
            End Set

        End Property
        '-------------------------------------------------------------------------
        Public Property TipoFuente() As Enumerations.TipoSource

            Get
                TipoFuente = mvarTipoFuente
            End Get

            Set(ByVal Value As Enumerations.TipoSource)
                mvarTipoFuente = Value
            End Set

        End Property
        '-------------------------------------------------------------------------
        Public ReadOnly Property Area() As Double
            Get
                ' Recomputed on every read from the current TriKN, so reading it before Triangula
                ' has run returns a value built from the empty triangles made by the constructor.
                ComputeArea()
                Return mvarArea
            End Get
        End Property
        '----------------------------------------------------------------------
        '                    SISMICIDAD TRUNCADA
        '----------------------------------------------------------------------
        Default Public ReadOnly Property Mu(ByVal index As Integer) As ProbabilityConcentration
            Get
                ' Default property: Me(k) in GetPoissonRates reads the k-th Mu concentration;
                ' valid indices run from 1 to NumMu.
                Mu = mvarMu(index)
            End Get
        End Property
        ''' <summary>
        ''' Returns the upper bound, not the element count, so with only slot 0 allocated it is 0
        ''' and every 1 To NumMu loop is skipped.
        ''' </summary>
        Public ReadOnly Property NumMu() As Integer
            Get
                If mvarMu Is Nothing Then
                    NumMu = 0
                Else
                    NumMu = UBound(mvarMu)
                End If
            End Get
        End Property

        ''' <summary>
        ''' First moment of the Mu concentrations, computed by MomentosDeConcentraciones with order
        ''' 1.
        ''' </summary>
        Public ReadOnly Property EMuTrunc() As Double
            Get
                EMuTrunc = ProbabilityConcentration.MomentosDeConcentraciones(mvarMu, 1)
            End Get
        End Property
        '----------------------------------------------------------------------
        Public ReadOnly Property Beta(ByVal index As Integer) As ProbabilityConcentration
            Get
                ' Valid indices run from 1 to Nbeta, as used by the Pool loop in GetPoissonRates.
                Beta = mvarBeta(index)
            End Get
        End Property
        ''' <summary>
        ''' Upper bound of mvarBeta, i.e. the number of concentrations beyond the unused slot 0.
        ''' </summary>
        Public ReadOnly Property Nbeta() As Integer
            Get
                If mvarBeta Is Nothing Then
                    Nbeta = 0
                Else
                    Nbeta = UBound(mvarBeta)
                End If
            End Get
        End Property
        '-------------------------------------------------------------------------
        Public Property Rrup_K1() As Double
            Get
                Rrup_K1 = mvarRrup_K1
            End Get
            Set(ByVal Value As Double)
                mvarRrup_K1 = Value
            End Set
        End Property

        Public Property Rrup_K2() As Double
            Get
                Rrup_K2 = mvarRrup_K2
            End Get
            Set(ByVal Value As Double)
                mvarRrup_K2 = Value
            End Set
        End Property
        '-------------------------------------------------------------------------
        Public ReadOnly Property Npolate() As Short
            Get
                ' Upper index of PolAte, i.e. the number of attenuation polygons besides slot 0.
                If PolAte Is Nothing Then
                    Npolate = 0
                Else
                    Npolate = UBound(PolAte)
                End If
            End Get
        End Property

        Public Property Activa() As Boolean
            Get
                Activa = mvarActiva
            End Get
            Set(ByVal Value As Boolean)
                mvarActiva = Value
            End Set
        End Property

        Public Property NombreReg() As String
            Get
                NombreReg = mvarNombreReg
            End Get
            Set(ByVal Value As String)
                mvarNombreReg = Value
            End Set
        End Property
        '-------------------------------------------------------------------------
        Public Sub RedimVertices(ByVal newNv As Short)
            ' Resizes for newNv vertices. Vertices is replaced by a fresh Poligono, so earlier
            ' coordinates are dropped and must be set again, while Tri and TriKN keep their
            ' existing entries and only the new slots above the old count get new triangles.
            Dim oldNv As Integer = Vertices.Nver
            Dim i As Integer

            Vertices = New Poligono(newNv)
            ReDim Preserve Tri(newNv)
            ReDim Preserve TriKN(newNv)
            ' When shrinking, ReDim Preserve has already cut the tail, so nothing else is needed.
            If newNv > oldNv Then
                For i = oldNv + 1 To newNv
                    Tri(i) = New Triangulo
                    TriKN(i) = New Triangulo
                Next
            End If

        End Sub

        Public Sub RedimPoligonos(ByVal newnpolate As Short)
            ' The old count must be read before ReDim Preserve changes the bound that Npolate
            ' reports.
            Dim Nvieja As Integer = Npolate
            Dim i As Integer

            ReDim Preserve PolAte(newnpolate)
            If newnpolate > Nvieja Then
                For i = Nvieja + 1 To newnpolate
                    PolAte(i) = New Poligono(0)
                Next
            End If

            ' Imo keeps its existing entries; new entries get the Short default 0.
            ReDim Preserve Imo(newnpolate)

        End Sub
        '----------------------------------------------------------------------


        Public Sub Iguala(ByVal R As RegionSismo)

            ' Deep copy of R into this region: new polygon and triangle objects are created and
            ' filled with Iguala or IgualaCon. Tri and TriKN are copied from index 1, PolAte and
            ' Imo from index 0, so slot 0 of the triangle arrays stays Nothing after the ReDim.
            ' Seleccionada and the cached area are not copied, the area being recomputed on read.
            Dim Nv As Integer = R.Vertices.Nver
            Dim Nate As Integer = R.Npolate
            Dim i As Integer

            mvarNombreReg = R.mvarNombreReg
            mvarTipoFuente = R.mvarTipoFuente
            Vertices = New Poligono(Nv)
            Vertices.IgualaCon(R.Vertices)
            ' ReDim discards every previous triangle object, which is why each slot is rebuilt
            ' with New before copying.
            ReDim Tri(Nv), TriKN(Nv)

            For i = 1 To Nv
                Tri(i) = New Triangulo
                Tri(i).Iguala(R.Tri(i))
                TriKN(i) = New Triangulo
                TriKN(i).Iguala(R.TriKN(i))
            Next

            mvarModel = R.mvarModel
            ' DatPoiss and DatCarac are structures; Iguala copies their fields one by one.
            DatPoiss.Iguala(R.DatPoiss)
            DatCarac.Iguala(R.DatCarac)
            mvarActiva = R.mvarActiva
            ReDim PolAte(Nate)
            ReDim Imo(Nate)

            ' R.PolAte and R.Imo are indexed up to R.Npolate, so both arrays of R must span
            ' 0..Nate.
            For i = 0 To Nate
                PolAte(i) = New Poligono(0)
                PolAte(i).IgualaCon(R.PolAte(i))
                Imo(i) = R.Imo(i)
            Next

            mvarRrup_K1 = R.mvarRrup_K1
            mvarRrup_K2 = R.mvarRrup_K2

            ' Mu and Beta are copied element by element after resizing to R's upper bounds.
            ReDim mvarMu(R.NumMu)
            For i = 0 To R.NumMu
                mvarMu(i) = R.mvarMu(i)
            Next

            ReDim mvarBeta(R.Nbeta)
            For i = 0 To R.Nbeta
                mvarBeta(i) = R.mvarBeta(i)
            Next

        End Sub
        '----------------------------------------------------------------------
        Public Function SacaPosDistFocalMinima(ByVal P As Crisis.Geometry.PointType) As ParamJB

            ' Finds the point of the source nearest to P, with P in the same normalized frame as
            ' TriKN. It returns a ParamJB whose unit vectors come from the nearest triangle or
            ' segment, whose centre is that nearest point, whose epicentral and focal distances
            ' are measured from P, and whose weight is 1.
            Dim D As Double
            Dim minD As Double = 1.0E+20
            Dim proy_Min As New PointType
            Dim proy_Tri As New PointType
            Dim Ntri As Integer
            Dim i As Integer
            Dim P2 As New PointType
            Dim DistEpi As Double
            Dim Vectores As New Triangulo

            Select Case mvarTipoFuente
                Case Enumerations.TipoSource.Area

                    ' For an area source each normalized triangle reports its minimum distance and
                    ' projection; the first triangle with the smallest distance wins because the
                    ' test is strict.
                    minD = 1.0E+20
                    For i = 1 To Vertices.Nver - 2
                        D = TriKN(i).MinDistToSite(P, proy_Tri)
                        If D < minD Then
                            minD = D
                            Ntri = i
                            proy_Min.IgualaCon(proy_Tri)
                        End If
                    Next

                    ' Ntri starts at 0, so TriKN(0) is used when no triangle comes under 1e20.
                    Vectores = TriKN(Ntri).SacaVectoresUnitarios()

                Case Enumerations.TipoSource.Line

                    minD = 1.0E+20
                    For i = 1 To Vertices.Nver - 1
                        ' For a line each segment runs between vertices 1 and 2 of its normalized
                        ' degenerate triangle.
                        D = P.MinDistToSegment(New Segmento(TriKN(i).Vertice(1), TriKN(i).Vertice(2)), proy_Tri)
                        If D < minD Then
                            minD = D
                            proy_Min.IgualaCon(proy_Tri)
                            Ntri = i
                        End If
                    Next
                    Vectores = TriKN(Ntri).SacaVectoresSegmento()

                Case Enumerations.TipoSource.Point

                    ' Point sources need no projection: the nearest vertex is itself the focus,
                    ' and the result gets a default Triangulo as its vectors.
                    For i = 1 To Vertices.Nver
                        D = (P - TriKN(i).Vertice(1)).Magnitud
                        If D < minD Then
                            minD = D
                            proy_Min.IgualaCon(TriKN(i).Vertice(1))
                        End If
                    Next

                    Vectores = New Triangulo

            End Select

            ' P2 keeps the projection's x and y with P's own z, so DistEpi is purely horizontal.
            ' Example: P = (3,4,0) and projection (0,0,10) give DistEpi = 5 while minD = √125 ≈
            ' 11.18.
            P2 = New PointType(proy_Min.x, proy_Min.y, P.z)
            DistEpi = (P2 - P).Magnitud

            ' Arguments map to vectors, centre, REpi, RFoc, RDes = 0 and weight 1.
            Return New ParamJB(Vectores, proy_Min, DistEpi, minD, 0, 1)

        End Function
        '----------------------------------------------------------------------

        Private Sub AcomodaTriangulos(ByVal Plan As Short, ByVal xy(,) As Double, ByVal ixy3(,) As Short)

            '-------------------------------------------------------------------------------
            '                  Formación de los triángulos
            '-------------------------------------------------------------------------------
            Dim Nt1 As Integer = Vertices.Nver - 2
            ' Rebuilds Tri(1..Nver−2) from mesh coordinates xy(1..3, node) and connectivity
            ' ixy3(1..3, triangle). Plan 1 copies xy rows as x, y, z; plan 2 reads row 1 as x, row
            ' 2 negated as z and row 3 as y; plan 3 reads row 1 as y, row 2 negated as z and row 3
            ' as x. Any other Plan leaves P1 to P3 with the values of the previous triangle.
            Dim i As Integer
            Dim P1 As New PointType
            Dim P2 As New PointType
            Dim P3 As New PointType

            For i = 1 To Nt1

                Select Case Plan

                    Case 1
                        P1.x = xy(1, ixy3(1, i))
                        P1.y = xy(2, ixy3(1, i))
                        P1.z = xy(3, ixy3(1, i))
                        P2.x = xy(1, ixy3(2, i))
                        P2.y = xy(2, ixy3(2, i))
                        P2.z = xy(3, ixy3(2, i))
                        P3.x = xy(1, ixy3(3, i))
                        P3.y = xy(2, ixy3(3, i))
                        P3.z = xy(3, ixy3(3, i))

                    Case 2
                        P1.x = xy(1, ixy3(1, i))
                        P1.z = -xy(2, ixy3(1, i))
                        P1.y = xy(3, ixy3(1, i))
                        P2.x = xy(1, ixy3(2, i))
                        P2.z = -xy(2, ixy3(2, i))
                        P2.y = xy(3, ixy3(2, i))
                        P3.x = xy(1, ixy3(3, i))
                        P3.z = -xy(2, ixy3(3, i))
                        P3.y = xy(3, ixy3(3, i))

                    Case 3
                        P1.y = xy(1, ixy3(1, i))
                        P1.z = -xy(2, ixy3(1, i))
                        P1.x = xy(3, ixy3(1, i))
                        P2.y = xy(1, ixy3(2, i))
                        P2.z = -xy(2, ixy3(2, i))
                        P2.x = xy(3, ixy3(2, i))
                        P3.y = xy(1, ixy3(3, i))
                        P3.z = -xy(2, ixy3(3, i))
                        P3.x = xy(3, ixy3(3, i))

                End Select

                ' The same three PointType objects are passed for every triangle, so each pass
                ' overwrites them before the call.
                Tri(i) = Triangulo.LlenaConVertices(P1, P2, P3)

            Next 'For i=1 To Nt1
            '-------------------------------------------------------------------------------

        End Sub
        '----------------------------------------------------------------------
        '      PROCEDIMIENTO ORIGINAL PARA TRIANGULAR
        '      ANTES SE USABA EL MISMO CON UN TRIANGULO UNICO
        '----------------------------------------------------------------------
        Private Function NumeracionBien() As Boolean

            ' Checks the vertex numbering before the plane mesher runs. It returns False for fewer
            ' than three vertices or a negative signed sum, and otherwise runs a per-corner test
            ' on circumscribed circles. It returns True only when at least one corner was tested
            ' and none failed.
            Dim x1 As Double
            Dim x3 As Double
            Dim y1 As Double
            Dim y3 As Double
            Dim xc As Double
            Dim yc As Double
            Dim r As Double
            Dim Bien As Boolean
            Dim Area As Double
            Dim Nv As Integer = Vertices.Nver
            Dim i As Integer
            Dim j As Integer
            Dim k As Integer
            Dim xji As Double
            Dim xki As Double
            Dim yji As Double
            Dim yki As Double
            Dim XaxA As Double
            Dim Cos As Double
            Dim Sen As Double
            Dim XQ As Double
            Dim YQ As Double
            Dim xa2 As Double
            Dim xa3 As Double
            Dim ya2 As Double
            Dim ya3 As Double
            Dim RaTV1 As Double
            Dim piba1 As Double
            Dim Determinante As Double

            ' A polygon needs at least three vertices to form any triangle.
            If Nv < 3 Then Return False
            Bien = False
            Area = 0
            ' Accumulates (y_j − y_i)(x_j + x_i)/2 around the loop, since y1 and x3 belong to
            ' vertex j and x1 and y3 to vertex i. Example: (0,0), (1,0), (1,1), (0,1) sum to +1
            ' and continue; the same square listed in reverse sums to −1 and is rejected.
            For i = 1 To Vertices.Nver
                j = i + 1
                If j > Vertices.Nver Then j = 1
                x1 = Vertices.Vertice(i).x
                y3 = Vertices.Vertice(i).y
                x3 = Vertices.Vertice(j).x
                y1 = Vertices.Vertice(j).y
                Area = Area + (y1 - y3) * (x3 + x1) * 0.5
            Next

            'Si Area<0 los vertices del área están dados en dirección contraria a 
            'las manecillas del reloj, es necesario invertir el orden de los puntos
            If Area < 0 Then Return False

            '------------------------------------------------------------------------
            '          Test de los circulos circunscritos
            '------------------------------------------------------------------------
            For i = 1 To Nv

                ' Each vertex i is tested with its next two neighbours j and k, wrapping past Nv
                ' back to 1.
                j = i + 1
                If j > Nv Then j = 1

                k = j + 1
                If k > Nv Then k = 1

                Circum(Vertices.Vertice(i).x, Vertices.Vertice(i).y, Vertices.Vertice(j).x, Vertices.Vertice(j).y, _
                            Vertices.Vertice(k).x, Vertices.Vertice(k).y, xc, yc, r)

                ' Triples whose circumscribed radius is not positive or reaches 1e14 are skipped
                ' entirely and count neither as a pass nor as a failure.
                If r > 0 And r < 100000000000000.0# Then

                    xji = Vertices.Vertice(i).x - Vertices.Vertice(j).x
                    xki = Vertices.Vertice(k).x - Vertices.Vertice(j).x
                    yji = Vertices.Vertice(i).y - Vertices.Vertice(j).y
                    yki = Vertices.Vertice(k).y - Vertices.Vertice(j).y
                    ' Z component of (v_i − v_j) × (v_k − v_j); only corners with a negative value
                    ' go through the angle test.
                    Determinante = xji * yki - xki * yji

                    If Determinante < 0 Then

                        '+------------------------------------------------------------------------
                        '+     Coordenadas relativas al centro del círculo circunscrito
                        '+------------------------------------------------------------------------
                        xji = Vertices.Vertice(i).x - xc
                        ' Coordinates are taken relative to the circle's centre so that the three
                        ' vertices lie on one circle around the origin.
                        xki = Vertices.Vertice(j).x - xc
                        xa3 = Vertices.Vertice(k).x - xc
                        yji = Vertices.Vertice(i).y - yc
                        yki = Vertices.Vertice(j).y - yc
                        ya3 = Vertices.Vertice(k).y - yc
                        ' The frame is rotated by vertex i's angle, so the angles of j and k below
                        ' are measured from vertex i.
                        XaxA = Crisis.Math.Math.Atn2(xji, yji)
                        Sen = System.Math.Sin(XaxA)
                        Cos = System.Math.Cos(XaxA)
                        '------------------------------------------------------------------------
                        XQ = Cos * xki + Sen * yki
                        xa2 = Cos * xa3 + Sen * ya3
                        YQ = -Sen * xki + Cos * yki
                        ya2 = -Sen * xa3 + Cos * ya3
                        RaTV1 = Crisis.Math.Math.Atn2(XQ, YQ)
                        piba1 = Crisis.Math.Math.Atn2(xa2, ya2)

                        ' Vertex j must come before vertex k in the rotated angle; otherwise the
                        ' whole numbering is rejected at once.
                        If RaTV1 < piba1 Then
                            Bien = True

                        Else
                            '+------------------------------------------------------------------------
                            '+     TRIANGULO INVALIDO
                            '+------------------------------------------------------------------------
                            Return False
                        End If

                    End If
                End If
            Next
            '------------------------------------------------------------------------
            Return Bien
            '------------------------------------------------------------------------

        End Function 'NumeracionBien
        '----------------------------------------------------------------------
        '      PROCEDIMIENTO ORIGINAL PARA TRIANGULAR
        '      ANTES SE USABA EL MISMO CON UN TRIANGULO UNICO
        '----------------------------------------------------------------------
        Private Function SePuedeEnPlano(ByRef IPLANO As Short) As Boolean

            ' Tells whether the outline projected onto plane IPLANO can be meshed: 1 keeps (x, y),
            ' 2 uses (x, −z), 3 uses (y, −z). It fails on a zero-length edge or on a collinear
            ' triple that turns back. The checks run on a copy, so this region's vertices are not
            ' changed.
            Dim NUEVOX As Double
            Dim NUEVOY As Double
            Dim i As Integer
            Dim j As Integer
            Dim k As Integer
            Dim z As Double, zdpzvo As Double
            Dim y1 As Double
            Dim y3 As Double
            Dim x1 As Double
            Dim x3 As Double
            Dim n1 As Double
            Dim n2 As Double
            Dim n3 As Double
            Dim dv As Double
            Dim dpzv As Double
            Dim magnitudNormal As Double
            Dim xj As Double
            Dim yj As Double
            Dim xk As Double
            Dim yk As Double
            Dim ds As Double
            Dim dpzs As Double
            Dim pi As Double
            Dim pipz As Double

            'Revisa si los vértices proyectados en el plano IPLANO
            'permiten hacer la triangulación
            '----------------------------------------------------------------------------

            SePuedeEnPlano = False

            ' Aux.Iguala needs an Aux sized like this region, hence the vertex and polygon counts
            ' passed to the constructor.
            Dim Aux As New RegionSismo(Vertices.Nver, Npolate)
            Aux.Iguala(Me)

            For i = 1 To Vertices.Nver

                Select Case IPLANO

                    Case 1
                        NUEVOX = Aux.Vertices.Vertice(i).x
                        NUEVOY = Aux.Vertices.Vertice(i).y

                    Case 2
                        NUEVOX = Aux.Vertices.Vertice(i).x
                        NUEVOY = -Aux.Vertices.Vertice(i).z

                    Case 3
                        NUEVOX = Aux.Vertices.Vertice(i).y
                        NUEVOY = -Aux.Vertices.Vertice(i).z

                End Select

                ' Each projected vertex is stored in the copy with z = 0.
                Aux.Vertices.AddVertice(i, New PointType(NUEVOX, NUEVOY, 0))

            Next
            '-------------------------------------------------------------------------------
            For i = 1 To Aux.Vertices.Nver

                ' The same cyclic i, j, k triples as NumeracionBien are examined, wrapping to 1.
                j = i + 1
                If j > Aux.Vertices.Nver Then j = 1
                k = j + 1
                If k > Aux.Vertices.Nver Then k = 1

                x1 = Aux.Vertices.Vertice(i).x - Aux.Vertices.Vertice(j).x
                y1 = Aux.Vertices.Vertice(i).y - Aux.Vertices.Vertice(j).y
                z = Aux.Vertices.Vertice(i).z - Aux.Vertices.Vertice(j).z
                dv = System.Math.Sqrt(x1 ^ 2 + y1 ^ 2 + z ^ 2)

                x3 = Aux.Vertices.Vertice(k).x - Aux.Vertices.Vertice(j).x
                y3 = Aux.Vertices.Vertice(k).y - Aux.Vertices.Vertice(j).y
                zdpzvo = Aux.Vertices.Vertice(k).z - Aux.Vertices.Vertice(j).z
                dpzv = System.Math.Sqrt(x3 ^ 2 + y3 ^ 2 + zdpzvo ^ 2)

                ' A repeated consecutive vertex makes an edge of zero length and rejects the
                ' plane.
                If dpzv = 0 Or dv = 0 Then
                    SePuedeEnPlano = False
                    GoTo salto
                End If
                ' Components of the normal (v_i − v_j) × (v_k − v_j). With every projected z equal
                ' to 0, n1 and n2 vanish, so a non-zero normal points straight along the
                ' projection axis.
                n2 = y1 * zdpzvo - y3 * z
                n1 = -(x1 * zdpzvo - x3 * z)
                n3 = x1 * y3 - x3 * y1
                magnitudNormal = System.Math.Sqrt(n2 ^ 2 + n1 ^ 2 + n3 ^ 2)

                If magnitudNormal = 0 Then
                    'Puntos colineales
                    xj = Aux.Vertices.Vertice(j).x - Aux.Vertices.Vertice(i).x
                    ' Collinear triple: vectors i→j and i→k are compared by angle and length.
                    yj = Aux.Vertices.Vertice(j).y - Aux.Vertices.Vertice(i).y
                    xk = Aux.Vertices.Vertice(k).x - Aux.Vertices.Vertice(i).x
                    yk = Aux.Vertices.Vertice(k).y - Aux.Vertices.Vertice(i).y

                    ds = System.Math.Sqrt(xj * xj + yj * yj)
                    dpzs = System.Math.Sqrt(xk * xk + yk * yk)
                    pi = Crisis.Math.Math.Atn2(xj, yj)
                    pipz = Crisis.Math.Math.Atn2(xk, yk)

                    ' Different angles mean k lies on the opposite side of i from j.
                    If Not pi = pipz Then
                        SePuedeEnPlano = False
                        GoTo salto
                    End If
                    ' k must lie strictly beyond j. Example: i = (0,0), j = (1,0), k = (2,0) pass
                    ' (2 > 1); k = (0.5,0) fails because 0.5 ≤ 1.
                    If dpzs <= ds Then
                        SePuedeEnPlano = False
                        GoTo salto
                    End If
                Else
                    n1 = n1 / magnitudNormal
                    n2 = n2 / magnitudNormal
                    n3 = n3 / magnitudNormal
                    ' A unit normal with a z component under 1e-5 means the triple is seen edge-on
                    ' in this plane, which rejects it.
                    If System.Math.Abs(n3) < 0.00001 Then
                        SePuedeEnPlano = False
                        GoTo salto
                    End If
                End If
            Next
            SePuedeEnPlano = True

' The label exits with whatever value was last assigned, False for every early jump.
salto:
            Exit Function
        End Function  'SePuedeEnPlano
        '----------------------------------------------------------------------
        '      PROCEDIMIENTO ORIGINAL PARA TRIANGULAR
        '      ANTES SE USABA EL MISMO CON UN TRIANGULO UNICO
        '----------------------------------------------------------------------
        Private Function TriangulacionOld(ByRef Plan As Short, ByRef Orden(,) As Boolean) As Boolean

            ' Tries the three coordinate planes in order: the one with TipoCoor.LatitudY0, then
            ' LongitudX0, then ProfundidadZ0. The first plane that passes both SePuedeEnPlano and
            ' NumeracionBien is meshed by Deldivide and turned into Tri by AcomodaTriangulos. Plan
            ' returns the chosen plane, or Ninguno when all three fail.
            Dim i As Integer
            Dim ii As Short
            Dim Nver_T As Short = Vertices.Nver
            ' xy and ixy3 are 1-based by node and triangle; row 0 and column 0 are not filled.
            Dim xy(3, Nver_T) As Double
            Dim ixy3(3, Nver_T) As Short
            Dim siste(Nver_T) As Short
            Dim IPlano As Short
            Dim Aux As New RegionSismo(Nver_T, Npolate)
            ' Aux is a separate copy, so the coordinate swaps below feed NumeracionBien without
            ' touching this region's vertices.
            Aux.Iguala(Me)

            ' Orden(p,1) records whether plane p passed the projection test and Orden(p,2) whether
            ' its numbering passed, so the caller's array must reach at least (3,2).
            Plan = Enumerations.TipoCoor.Ninguno
            IPlano = Enumerations.TipoCoor.LatitudY0
            If SePuedeEnPlano(IPlano) Then
                '----------------------------------------------------------------------
                '          Llenar la malla de la triangulación
                '----------------------------------------------------------------------
                Orden(1, 1) = True
                ' siste keeps each node's original number for the mesher.
                For ii = 1 To Nver_T
                    xy(1, ii) = Vertices.Vertice(ii).x
                    xy(2, ii) = Vertices.Vertice(ii).y
                    xy(3, ii) = Vertices.Vertice(ii).z
                    'Numeración original de los Vertices en la malla
                    siste(ii) = ii
                Next
                ' For the first plane Aux still holds the original coordinates, which
                ' NumeracionBien reads as x and y.
                If Aux.NumeracionBien Then
                    '----------------------------------------------------------------------
                    '     si la Numeración de los Vertices de la fuente es la correcta
                    '     empezar el proceso de triangulación
                    '----------------------------------------------------------------------
                    Deldivide(Nver_T, siste, xy, i, ixy3)
                    TriangulacionOld = True
                    Orden(1, 2) = True
                    Plan = Enumerations.TipoCoor.LatitudY0
                    AcomodaTriangulos(Plan, xy, ixy3)
                    ' Jumps past the remaining planes once one has been meshed.
                    GoTo salto

                End If
                Orden(1, 2) = False

            End If
            '----------------------------------------------------------------------
            '       plano X Z
            '----------------------------------------------------------------------
            IPlano = Enumerations.TipoCoor.LongitudX0
            If SePuedeEnPlano(IPlano) Then
                Orden(2, 1) = True
                For ii = 1 To Nver_T
                    xy(1, ii) = Vertices.Vertice(ii).x
                    xy(2, ii) = Vertices.Vertice(ii).z
                    xy(3, ii) = Vertices.Vertice(ii).y
                    ' Aux vertices are rewritten as (x, z, y) so that NumeracionBien, which reads
                    ' only x and y, sees the x–z projection.
                    Aux.Vertices.AddVertice(ii, New PointType(Vertices.Vertice(ii).x, Vertices.Vertice(ii).z, Vertices.Vertice(ii).y))
                    siste(ii) = ii
                Next
                If Aux.NumeracionBien Then
                    Deldivide(Nver_T, siste, xy, i, ixy3)
                    TriangulacionOld = True
                    Orden(2, 2) = True
                    Plan = Enumerations.TipoCoor.LongitudX0
                    AcomodaTriangulos(Plan, xy, ixy3)
                    GoTo salto
                End If

                Orden(2, 2) = False
            End If
            '###############################################################################
            '                        Plano Y,Z
            '###############################################################################
            IPlano = Enumerations.TipoCoor.ProfundidadZ0
            If SePuedeEnPlano(IPlano) Then
                Orden(3, 1) = True
                For ii = 1 To Nver_T
                    xy(1, ii) = Vertices.Vertice(ii).y
                    xy(2, ii) = Vertices.Vertice(ii).z
                    xy(3, ii) = Vertices.Vertice(ii).x
                    ' Here Aux becomes (y, z, x) for the y–z projection, overwriting the swap made
                    ' for the previous plane.
                    Aux.Vertices.AddVertice(ii, New PointType(Vertices.Vertice(ii).y, Vertices.Vertice(ii).z, Vertices.Vertice(ii).x))
                    siste(ii) = ii
                Next

                If Aux.NumeracionBien Then
                    Deldivide(Nver_T, siste, xy, i, ixy3)
                    TriangulacionOld = True
                    Orden(3, 2) = True
                    Plan = Enumerations.TipoCoor.ProfundidadZ0
                    AcomodaTriangulos(Plan, xy, ixy3)
                    GoTo salto
                End If

                Orden(3, 2) = False
            End If
            '#######################################################################

            TriangulacionOld = False
            ' No plane worked, so Plan is set to Ninguno.
            Plan = Enumerations.TipoCoor.Ninguno
salto:
            Exit Function
        End Function 'TriangulacionOLD
        '----------------------------------------------------------------------

        Public Function GetPreferredModel(ByVal SitioActual As PointType) As Integer

            ' InsideArrayOfPolygons gives the index of the attenuation polygon containing the
            ' site; a negative result falls back to the model in Imo(0).
            Dim NAtenuacion As Integer = Poligono.InsideArrayOfPolygons(SitioActual, PolAte, False)
            If NAtenuacion >= 0 Then
                Return Imo(NAtenuacion)
            Else
                Return Imo(0)
            End If

        End Function
        '----------------------------------------------------------------------

        Public Function GetPoissonRates(ByVal SitioActualKN As Crisis.Geometry.PointType, ByVal Ord() As Crisis.Attenuation.Attenuation.Ordenadas, ByVal ModAt As Crisis.Attenuation.Attenuation.ModeloAtenuacion, ByVal Epis As SubRecursiva, ByVal Neps As Integer, _
                                                                        ByVal MallaDes As MallaCalculo, ByVal FileEps As Short, ByVal FileDes As Short) As HazardResults

            ' Integrates annual exceedance rates for this source at a site, in the same normalized
            ' frame as the foci. For each ordinate it sums over foci, beta and Mu concentrations,
            ' and a magnitude grid integrated by Simpson's rule. The result holds mean rates with
            ' and without epsilon truncation, their variance, and optional magnitude–distance
            ' disaggregation.
            Dim Pool As Integer
            Dim iT As Integer
            Dim io As Integer
            Dim IEpsilon As Integer
            Dim ia As Integer
            Dim ifo As Integer
            Dim ik As Integer

            Dim MRec As Double
            Dim DM As Double
            Dim IL As Double
            Dim PesoDes As Double
            Dim aGMRot As Double
            Dim SVARX As Double
            Dim SV As Double
            Dim MeanM1 As Double
            Dim Distup As Double

            ' Indexed (intensity level, epsilon): column 0 has no epsilon truncation, columns
            ' 1..Neps follow the truncated variants. Both arrays are cleared at the start of each
            ' ordinate.
            Dim OutFocRecursiva(Crisis.Attenuation.Attenuation.Ordenadas.NA, Neps) As Double
            Dim SVARSR(Crisis.Attenuation.Attenuation.Ordenadas.NA) As Double
            Dim NFoc As Integer = Epis.NumFocos
            Dim Epi As Double
            ' Per-magnitude work arrays sized by HazardModel.NM, used from index 1.
            Dim DistRec(HazardModel.NM) As Double
            Dim VarAt(HazardModel.NM) As VariableAleatoria
            Dim Pesos(HazardModel.NM) As Double
            Dim SVAR2(HazardModel.NM) As Double
            Dim PesosEps(HazardModel.NM, Neps) As Double
            Dim Epsilon As Double
            Dim XX As Double
            Dim YY As Double
            Dim Rama1 As Integer

            ' Each element of Ord is one ordinate (period plus intensity levels); the
            ' HazardResults uses MallaDes.Nla as the magnitude-bin count and MallaDes.Nlo as the
            ' distance-bin count.
            Dim Nt As Integer = UBound(Ord)
            Dim HaR As New HazardResults(Crisis.Attenuation.Attenuation.Ordenadas.NA, Nt, Neps, MallaDes.Nla, MallaDes.Nlo)
            ' Every accumulated sum is multiplied by Lambda0 at the end, so the sums carry no rate
            ' of their own.
            Dim NuPl As Double = DatPoiss.Lambda0
            Dim M0Ref As Double = DatPoiss.M0

            For iT = 1 To Nt
                Array.Clear(OutFocRecursiva, 0, OutFocRecursiva.Length)
                Array.Clear(SVARSR, 0, SVARSR.Length)
                For ifo = 1 To NFoc
                    ' The depth separation between focus and site is what the attenuation model
                    ' receives as its depth argument.
                    Epi = Epis.Focos(ifo).SacaProf(SitioActualKN)
                    For Pool = 1 To Nbeta
                        For ik = 1 To NumMu
                            ' The magnitude range from M0 to the current Mu concentration is cut
                            ' into NM−1 steps. Example: M0 = 4, Mu = 8, NM = 9 gives DM = 0.5 and
                            ' magnitudes 4, 4.5, …, 8.
                            DM = (Me(ik).Value - M0Ref) / (HazardModel.NM - 1)

                            For ia = 1 To HazardModel.NM
                                MRec = M0Ref + (ia - 1) * DM
                                ' Distance follows the attenuation model's distance type, and Rfoc
                                ' is passed as the disaggregation type, so each focus's
                                ' DistDesagrega becomes its focal distance.
                                DistRec(ia) = Epis.Focos(ifo).SacaRDCalaca(TipoFuente, Rrup_K1, Rrup_K2, ModAt.TipoDis, SitioActualKN, MRec, Enumerations.TipoDistancia.Rfoc, False)
                                ' One random variable per magnitude, built from the period,
                                ' magnitude, distance and depth and then reused for every
                                ' intensity level.
                                VarAt(ia) = ModAt.Calaca(Ord(iT).T, MRec, DistRec(ia), Epi)
                            Next ia

                            For io = 1 To Crisis.Attenuation.Attenuation.Ordenadas.NA
                                IL = Ord(iT).IntensityLevel(io)
                                For ia = 1 To HazardModel.NM
                                    MRec = M0Ref + (ia - 1) * DM
                                    ' The factor PM returns for this magnitude under the current
                                    ' beta and Mu concentrations multiplies the exceedance
                                    ' probability to form the integrand.
                                    Distup = Crisis.Math.Math.PM(MRec, M0Ref, Beta(Pool).Value, Me(ik).Value)
                                    MeanM1 = VarAt(ia).ProbEx(IL)
                                    Pesos(ia) = MeanM1 * Distup
                                    ' Squared exceedance probability times the same factor,
                                    ' integrated later to give the variance term.
                                    SVAR2(ia) = Pesos(ia) * MeanM1

                                    ' With epsilon output on, the same magnitude is re-evaluated
                                    ' with the variable truncated above at
                                    ' Central·exp(ε·Dispersion), where ε = 1, 1.5, 2, … (e.g. Neps
                                    ' = 3 gives 1, 1.5 and 2).
                                    If FileEps = 1 Then
                                        Dim VarAtModelo As VariableAleatoria = VarAt(ia)
                                        For IEpsilon = 1 To Neps
                                            Epsilon = 1 + (IEpsilon - 1) * 0.5
                                            VarAt(ia).Truncada = True
                                            VarAt(ia).Xmin = 0
                                            VarAt(ia).Xmax = VarAt(ia).Central * System.Math.Exp(Epsilon * VarAt(ia).Dispersion)
                                            MeanM1 = VarAt(ia).ProbEx(IL)
                                            PesosEps(ia, IEpsilon) = MeanM1 * Distup
                                        Next IEpsilon
                                        VarAt(ia) = VarAtModelo
                                    End If

                                Next ia

                                ' Simpson's rule over the NM magnitude points spaced DM apart
                                ' gives the integrals behind the rate and the variance.
                                SV = Crisis.Math.Math.SimpsonTercioVector(Pesos, HazardModel.NM, DM)
                                SVARX = Crisis.Math.Math.SimpsonTercioVector(SVAR2, HazardModel.NM, DM)

                                ' Each contribution is weighted by the beta concentration, the Mu
                                ' concentration and the focus weight, so the three weight sets
                                ' combine by product.
                                OutFocRecursiva(io, 0) = OutFocRecursiva(io, 0) + (SV * Beta(Pool).Weight * Me(ik).Weight * Epis.Focos(ifo).Peso)   'Sin Error Epistemico
                                SVARSR(io) = SVARSR(io) + (SVARX * Beta(Pool).Weight * Me(ik).Weight * Epis.Focos(ifo).Peso)   'La variabilidad

                                If FileEps = 1 Then
                                    For IEpsilon = 1 To Neps
                                        ' SimpsonTercioMatriz integrates column IEpsilon of
                                        ' PesosEps over the same magnitude grid.
                                        SV = Crisis.Math.Math.SimpsonTercioMatriz(PesosEps, IEpsilon, HazardModel.NM, DM)
                                        SVARX = Crisis.Math.Math.SimpsonTercioVector(SVAR2, HazardModel.NM, DM)
                                        OutFocRecursiva(io, IEpsilon) = OutFocRecursiva(io, IEpsilon) + (SV * Beta(Pool).Weight * Me(ik).Weight * Epis.Focos(ifo).Peso)
                                    Next IEpsilon
                                End If

                                If FileDes = 1 Then ' Desagregación
                                    ' Distance bin from the focus's disaggregation distance on
                                    ' MallaDes's longitude axis, clamped to 1..NrDes. Example: Loi
                                    ' = 0, Dlo = 10, distance 35 give Int(3.5) + 1 = 4.
                                    Rama1 = CInt(Int((Epis.Focos(ifo).DistDesagrega - MallaDes.Loi) / MallaDes.Dlo) + 1)
                                    If Rama1 > HazardModel.NrDes Then Rama1 = HazardModel.NrDes
                                    If Rama1 < 1 Then Rama1 = 1
                                    ' Unlike the main sums, disaggregation weights include Lambda0
                                    ' directly, so Desagrega holds rates.
                                    PesoDes = Beta(Pool).Weight * Me(ik).Weight * Epis.Focos(ifo).Peso * NuPl
                                    For ia = 1 To HazardModel.NmDes - 1
                                        ' The latitude axis of MallaDes holds the magnitude bin
                                        ' edges; bin ia spans Latitud(ia) to Latitud(ia+1).
                                        XX = MallaDes.Latitud(ia)  ' Mag Min
                                        YY = MallaDes.Latitud(ia + 1)  ' Mag Max
                                        ' The last bin's upper edge is raised to the top of the
                                        ' integration range so magnitudes above the grid still
                                        ' land somewhere.
                                        If ia = HazardModel.NmDes - 1 Then
                                            MRec = M0Ref + (HazardModel.NM - 1) * DM
                                            If YY < MRec Then YY = MRec
                                        End If
                                        aGMRot = Crisis.Math.Math.CalContriV(XX, YY, Pesos, M0Ref, DM, HazardModel.NM)
                                        ' CalContriV integrates the integrand between XX and YY;
                                        ' negative results are clamped to zero before
                                        ' accumulating.
                                        HaR.Desagrega(iT, ia, Rama1, io) = HaR.Desagrega(iT, ia, Rama1, io) + System.Math.Max(0.0, aGMRot) * PesoDes
                                    Next ia 'Next Bin of Magnitude
                                End If '(FileDes = 1) Then ' Desagregación

                            Next io 'next ordenada
                        Next ik ' Next Mu
                    Next Pool ' Next Beta
                Next ifo ' Next foco

                ' Rates are the weighted sums times Lambda0, the variance the variance sum times
                ' Lambda0 squared.
                For io = 1 To Crisis.Attenuation.Attenuation.Ordenadas.NA
                    For IEpsilon = 0 To Neps
                        HaR.AnuEsp(io, iT, IEpsilon) = OutFocRecursiva(io, IEpsilon) * NuPl
                    Next IEpsilon
                    HaR.AnuVar(io, iT) = (SVARSR(io) * NuPl * NuPl)
                Next io
            Next 'iT

            Return HaR

        End Function
        '----------------------------------------------------------------------
        Public Sub DibujoTriangulación(ByRef Pictured As PictureBox, ByVal G_Pictured As Graficas.GRAPH_MOS, ByVal Plan As Short, ByRef Lcolor As System.Drawing.Color)

            ' Draws the triangulation of an area source in the view given by Plan (1: x–y, 2: x
            ' against −z, 3: y against −z). Other source types return at once. Triangula runs
            ' first, so drawing also refreshes Tri, TriKN and the cached area.
            Dim erroresTriangulacion As ArrayList
            Dim Coorh(3) As Double
            Dim Coorv(3) As Double
            Dim Negro As System.Drawing.Color
            Dim i As Integer
            Dim Seps As Triangulo
            Dim Mensaje As String

            If mvarTipoFuente <> Enumerations.TipoSource.Area Then Exit Sub
            erroresTriangulacion = Triangula()

            ' Triangles are drawn only when triangulation produced no warnings.
            If Not erroresTriangulacion.Count > 0 Then

                For i = 1 To Vertices.Nver - 2

                    Select Case Plan
                        Case 1
                            Coorh(1) = Tri(i).Vertice(1).x
                            Coorh(2) = Tri(i).Vertice(2).x
                            Coorh(3) = Tri(i).Vertice(3).x
                            Coorv(1) = Tri(i).Vertice(1).y
                            Coorv(2) = Tri(i).Vertice(2).y
                            Coorv(3) = Tri(i).Vertice(3).y

                        Case 2
                            Coorh(1) = Tri(i).Vertice(1).x
                            Coorh(2) = Tri(i).Vertice(2).x
                            Coorh(3) = Tri(i).Vertice(3).x
                            Coorv(1) = -Tri(i).Vertice(1).z
                            Coorv(2) = -Tri(i).Vertice(2).z
                            Coorv(3) = -Tri(i).Vertice(3).z

                        Case 3
                            Coorh(1) = Tri(i).Vertice(1).y
                            Coorh(2) = Tri(i).Vertice(2).y
                            Coorh(3) = Tri(i).Vertice(3).y
                            Coorv(1) = -Tri(i).Vertice(1).z
                            Coorv(2) = -Tri(i).Vertice(2).z
                            Coorv(3) = -Tri(i).Vertice(3).z

                    End Select

                    ' Slenderness is judged on a copy normalized to the triangle's own first
                    ' vertex, so the test does not depend on where the triangle sits.
                    Seps = Tri(i).KiloNormalizaTriangulo(Tri(i).Vertice(1))

                    ' Triangles that IsSlender flags with 15 are drawn in DarkOliveGreen instead
                    ' of the caller's colour.
                    If Seps.IsSlender(15) Then
                        Negro = System.Drawing.Color.DarkOliveGreen
                    Else
                        Negro = Lcolor
                    End If

                    G_Pictured.PolyArreglo(Pictured, Coorh, Coorv, 3, Negro, System.Drawing.Color.Black, 1, False, False)

                Next i

            Else
                ' On failure the message box appears only for Plan 1, so drawing other views stays
                ' silent.
                If Plan = 1 Then
                    Mensaje = "Impossible to triangulate source " & NombreReg & vbCrLf
                    For i = 1 To erroresTriangulacion.Count
                        Mensaje = Mensaje & erroresTriangulacion(i - 1).ToString() & vbCrLf
                    Next
                    MsgBox(Mensaje, MsgBoxStyle.Exclamation, "Error")
                End If
            End If

        End Sub
        '----------------------------------------------------------------------
        Public Sub DibujaRegion(ByRef Caja As PictureBox, ByRef G_Caja As Graficas.GRAPH_MOS, ByRef PLANO As Short, ByVal PintoCirculos As Boolean, ByVal IndTriang As Boolean, ByRef Ncolor As Color, _
                                ByVal FuenteActiva As Color, ByVal Fuente As Color)

            ' Projects the outline into the chosen view and draws it by source type: a polygon for
            ' areas (with vertex 1 and 2 markers and optional triangles), a polyline for lines,
            ' and small circles for points.
            Dim nv2 As Integer = Vertices.Nver
            Dim i As Integer
            ' Index 0 of CoorH and CoorV is unused; points start at 1 as in Vertices.
            Dim CoorH(nv2) As Double
            Dim CoorV(nv2) As Double

            ' With no vertices nothing is drawn.
            If nv2 = 0 Then Exit Sub
            Select Case PLANO

                ' Vertical axes for side views are −z, so depth increases downward on screen.
                Case Enumerations.TipoCoor.LatitudY0
                    For i = 1 To nv2
                        CoorH(i) = Vertices.Vertice(i).x
                        CoorV(i) = Vertices.Vertice(i).y
                    Next

                Case Enumerations.TipoCoor.LongitudX0
                    For i = 1 To nv2
                        CoorH(i) = Vertices.Vertice(i).x
                        CoorV(i) = -Vertices.Vertice(i).z
                    Next

                Case Enumerations.TipoCoor.ProfundidadZ0
                    For i = 1 To nv2
                        CoorH(i) = Vertices.Vertice(i).y
                        CoorV(i) = -Vertices.Vertice(i).z
                    Next

            End Select

            Select Case mvarTipoFuente

                Case Enumerations.TipoSource.Area
                    ' The polygon is drawn with Not mvarActiva as one of PolyArreglo's flags, so
                    ' active and inactive sources look different.
                    G_Caja.PolyArreglo(Caja, CoorH, CoorV, nv2, Ncolor, Ncolor, 1, Not mvarActiva, True)
                    If PintoCirculos Then
                        ' Vertex 1 is marked with FuenteActiva and vertex 2 with Fuente, showing
                        ' where the outline starts and which way it runs.
                        G_Caja.CirculoMOS(Caja, CoorH(1), CoorV(1), FuenteActiva, 6)
                        G_Caja.CirculoMOS(Caja, CoorH(2), CoorV(2), Fuente, 6)
                    End If
                    If IndTriang Then DibujoTriangulación(Caja, G_Caja, PLANO, Ncolor)

                Case Enumerations.TipoSource.Line
                    G_Caja.PolyLineaMOS(Caja, CoorH, CoorV, nv2, Ncolor, 1)
                    If PintoCirculos Then G_Caja.CirculoMOS(Caja, CoorH(1), CoorV(1), FuenteActiva, 6)

                Case Enumerations.TipoSource.Point
                    For i = 1 To nv2
                        G_Caja.CirculoMOS(Caja, CoorH(i), CoorV(i), Ncolor, 3)
                    Next i

            End Select

        End Sub  'DibujaRegion
        '----------------------------------------------------------------------
        Public Sub SacaConcentracionesBeta()

            ' Fills the beta concentrations read by GetPoissonRates through Beta and Nbeta.
            Dim Nt As Integer = 2
            Dim p As Double, Beta As Double, AlBeta As Double

            Beta = 0
            ' Beta is 0 when tested, so this branch runs: mvarBeta holds one concentration at
            ' DatPoiss.EBeta with weight 1 and Nbeta becomes 1.
            If Beta <= 0.1 Then
                ReDim mvarBeta(1)
                mvarBeta(1).Value = DatPoiss.EBeta
                mvarBeta(1).Weight = 1
                Exit Sub
            End If

            Beta = DatPoiss.cBeta
            ReDim mvarBeta(Nt)
            p = 1 / Beta / Beta
            AlBeta = p / DatPoiss.EBeta
            mvarBeta = Crisis.Math.Math.LAGUER(Nt, p, AlBeta)

        End Sub
        '----------------------------------------------------------------------
        Public Sub SacaConcentracionesMu(ByVal MMinDes As Double, ByVal MMaxDes As Double)
            '----------------------------------------------------------------------
            Dim PXi() As Double = {0, -4.859, -3.581, -2.484, -1.466, -0.4849, 0.4849, 1.466, 2.484, 3.581, 4.859}
            ' Ten symmetric offsets and matching weights, used from index 1; offsets are scaled by
            ' sMu and added to Emu.
            Dim PWi() As Double = {0, 4.311e-06, 0.0007581, 0.01911, 0.1355, 0.3446, 0.3446, 0.1355, 0.01911, 0.0007581, 4.311e-06}
            '----------------------------------------------------------------------
            Dim EMu As Double, Sigma As Double, M1 As Double, M2 As Double
            Dim m As Integer
            Dim Iaux As Integer, Jaux As Integer
            Dim Suma As Double
            Dim Yi(10) As Double

            '----------------------------------------------------------------------
            EMu = DatPoiss.Emu
            ' M1 and M2 bound the admissible Mu values and M0 is the threshold magnitude.
            Sigma = DatPoiss.sMu
            M1 = DatPoiss.M1
            M2 = DatPoiss.M2

            ' A degenerate range or zero dispersion gives a single concentration at Emu with
            ' weight 1.
            If M1 = M2 Or Sigma = 0 Then
                ReDim mvarMu(1)

                mvarMu(1).Weight = 1
                mvarMu(1).Value = EMu
                Exit Sub
            End If

            Suma = 0
            m = 1
            Dim ProbYi(10) As Double

            ' Points outside [M1, M2] or below M0 get zero weight. Example: Emu = 7.5, sMu = 0.2,
            ' M1 = 7, M2 = 8, M0 = 5 give points from about 6.53 to 8.47, and only points 3 to 8
            ' (about 7.00 to 8.00) keep their weights.
            Do
                Yi(m) = PXi(m) * Sigma + EMu
                If Yi(m) < M1 Then
                    ProbYi(m) = 0.0#
                ElseIf Yi(m) > M2 Then
                    ProbYi(m) = 0.0#
                ElseIf Yi(m) < DatPoiss.M0 Then
                    ProbYi(m) = 0.0#
                Else
                    ProbYi(m) = PWi(m)
                End If

                Suma = Suma + ProbYi(m)
                m = m + 1
            Loop Until m > 10

            ' Surviving weights are rescaled to sum to 1. If every point was excluded, Suma is 0,
            ' the divisions give NaN, no index passes the > 0 tests and Iaux and Jaux stay 0,
            ' leaving one concentration at its defaults.
            For m = 1 To 10
                ProbYi(m) = ProbYi(m) / Suma
            Next m
            ' Iaux and Jaux bound the run of kept points; in the example above they are 3 and 8,
            ' so mvarMu gets entries 1 to 6.
            For m = 1 To 10
                If ProbYi(m) > 0 Then
                    Iaux = m
                    Exit For
                End If
            Next m

            For m = 10 To 1 Step -1
                If ProbYi(m) > 0 Then
                    Jaux = m
                    Exit For
                End If
            Next m
            ' Zero-weight points that lie between kept ones would stay in the array, but the
            ' bounds tests above only remove points from the two ends.
            ReDim mvarMu(Jaux - Iaux + 1)

            If DatPoiss.M0 < MMinDes Then MMinDes = DatPoiss.M0

            For m = 1 To NumMu
                ' Entry m takes point m + Iaux − 1, so the array starts at the first kept point.
                mvarMu(m).Value = Yi(m + Iaux - 1)
                mvarMu(m).Weight = ProbYi(m + Iaux - 1)
                If mvarMu(m).Value > MMaxDes Then MMaxDes = mvarMu(m).Value
            Next m
            '----------------------------------------------------------------------
        End Sub  'Sacaconcentraciones
        '----------------------------------------------------------------------
        '                 Funciona con MM lambda(m1)-lambda(m2)
        '----------------------------------------------------------------------
        Public Function GetPoissonLambda(ByVal m1 As Double, ByVal m2 As Double) As Double

            ' Rate of events with magnitude between m1 and m2 as the difference of the cumulative
            ' rate at each end, using whichever seismicity Model selects; any other Model value
            ' returns 0.
            Select Case Model
                Case Enumerations.TipoProceso.Poisson
                    GetPoissonLambda = DatPoiss.Lambda(m1) - DatPoiss.Lambda(m2)

                Case Enumerations.TipoProceso.Caracteristica
                    GetPoissonLambda = DatCarac.Lambda(m1) - DatCarac.Lambda(m2)
            End Select

        End Function
        '----------------------------------------------------------------------
        Public Function GetShapeRecord() As ShapeRecord

            ' Shape type codes follow the shapefile standard as noted beside each case, and
            ' unknown source types are written as polygons.
            Select Case TipoFuente
                Case Enumerations.TipoSource.Area
                    GetShapeRecord = New ShapeRecord(15)    'PolygonZ

                Case Enumerations.TipoSource.Line
                    GetShapeRecord = New ShapeRecord(13)    'PolyLineZ

                Case Enumerations.TipoSource.Point
                    GetShapeRecord = New ShapeRecord(11)    'PointZ

                Case Else
                    GetShapeRecord = New ShapeRecord(15)
            End Select
            Dim i As Integer
            Dim Nv As Integer = Vertices.Nver
            ' Every vertex is added with 0 as the second argument.
            For i = 1 To Nv
                GetShapeRecord.AddPoint(Vertices.Vertice(i), 0)   'Todos en cero
            Next

        End Function
        '-----------------------------------------------------------------------
        Public Function GetDBFRecord(ByVal index As Integer) As DBFRecord

            ' Builds the 9-field attribute row matching the shape record: index, name cut to 25
            ' characters, four model parameters, two rates per unit area and the area.
            GetDBFRecord = New DBFRecord(True, 9)
            GetDBFRecord.Valor(1) = index                               'Indice
            If NombreReg.Length <= 25 Then
                GetDBFRecord.Valor(2) = NombreReg                       'Nombre
            Else
                GetDBFRecord.Valor(2) = NombreReg.Substring(0, 25)
            End If

            ' Area is read once because each read recomputes it; a zero area makes fields 7 and 8
            ' infinite or NaN, as Double division does.
            Dim SArea As Double = Area

            Select Case Model
                Case Enumerations.TipoProceso.Poisson
                    GetDBFRecord.Valor(3) = DatPoiss.Lambda0            'Lambda
                    GetDBFRecord.Valor(4) = DatPoiss.EBeta              'B
                    GetDBFRecord.Valor(5) = DatPoiss.M0                 'M0
                    GetDBFRecord.Valor(6) = DatPoiss.Emu                'MeanMagMaxDef
                    GetDBFRecord.Valor(7) = DatPoiss.Lambda0 / SArea    'Lambda_M0_Area
                    ' The Poisson rate at magnitude 6 per unit area, using
                    ' SismicidadPoisson.Lambda.
                    GetDBFRecord.Valor(8) = DatPoiss.Lambda(6) / SArea  'Lambda_6_Area

                Case Enumerations.TipoProceso.Caracteristica
                    ' For characteristic sources the rate field holds 1/EMt and the second
                    ' parameter is written as 0.
                    GetDBFRecord.Valor(3) = 1 / DatCarac.EMt            'TE
                    GetDBFRecord.Valor(4) = 0                           'T_TE
                    GetDBFRecord.Valor(5) = DatCarac.M0
                    GetDBFRecord.Valor(6) = DatCarac.Mu
                    GetDBFRecord.Valor(7) = 1 / DatCarac.EMt / SArea
                    GetDBFRecord.Valor(8) = DatCarac.Lambda(6) / SArea

            End Select

            GetDBFRecord.Valor(9) = SArea                               'Area

        End Function
        '-----------------------------------------------------------------------
        '                          Momento sísmico anual
        '-----------------------------------------------------------------------
        Public ReadOnly Property MomentRate() As Double
            Get
                ' Delegates to the seismicity selected by Model; other Model values return 0.
                Select Case Model
                    Case Enumerations.TipoProceso.Poisson
                        MomentRate = DatPoiss.MomentRate

                    Case Enumerations.TipoProceso.Caracteristica
                        MomentRate = DatCarac.MomentRate

                End Select

            End Get
        End Property
        '-----------------------------------------------------------------------

    End Class 'Class RegionSismo
    '----------------------------------------------------------------------

    <System.CLSCompliant(True)> Public Class MallaCalculo


        ''' <summary>
        ''' Describes the computation sites as either a regular grid (origin, counts and increments)
        ''' or a list read from a file. Grid polygons in mvarPolGrid limit which grid nodes count,
        ''' and GetPoissonRates reuses the grid axes as disaggregation bins.
        ''' </summary>
        Private mvarTipoSites As Enumerations.TipoSitios = 0
        Private mvarLoi As Double = 0   'Longitud inicial
        Private mvarLai As Double = 0   'Latitud inicial
        Private mvarNla As Short = 1    'Número de intervalos en la dirección latitud
        Private mvarNlo As Short = 1    'Número de intervalos en la dirección longitud
        Private mvarDla As Double = 0   'Incremento angular en la dirección latitud
        Private mvarDlo As Double = 0   'Incremento angular en la dirección longitud
        ''' <summary>
        ''' In list mode this holds the sites; LlenaMalla only records the file name, and
        ''' RevisaMalla is what reads it.
        ''' </summary>
        Private mvarSiteList As New Lista
        ''' <summary>
        ''' 1-based polygons; slot 0 is allocated by the constructor and never filled by AddPolygon.
        ''' </summary>
        Private mvarPolGrid() As Poligono

        Public Shared Max_Poligonos As Short = 20

        Public Function NombreTipoSitios() As String
            Select Case mvarTipoSites
                Case Enumerations.TipoSitios.List
                    Return "List of sites"
                Case Enumerations.TipoSitios.Grid
                    Return "Grid"
            End Select

            Return "Wrong type"

        End Function

        Public Sub New()
            ReDim mvarPolGrid(0)
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub LlenaMalla(ByVal Tipo As Enumerations.TipoSitios, ByVal LongIni As Double, ByVal LatIni As Double, ByVal NLong As Short, ByVal NLat As Short, _
                                    ByVal DLong As Double, ByVal DLat As Double, ByVal Arch As String)
            '-------------------------------------------------------------------------------
            mvarTipoSites = Tipo
            ' Stores the grid parameters and the list file name without reading the file or
            ' checking any value; RevisaMalla does both.
            mvarLoi = LongIni
            mvarLai = LatIni
            mvarNla = NLat
            mvarNlo = NLong
            mvarDla = DLat
            mvarDlo = DLong
            mvarSiteList.PonArchivo(Arch)
            '-------------------------------------------------------------------------------
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub ClearLista()
            mvarSiteList.Clear()
        End Sub
        '-------------------------------------------------------------------------------
        Public ReadOnly Property Nlo() As Short
            Get
                ' In list mode every site is one column and there is a single row, so (lon, lat)
                ' loops walk the list with lat fixed at 1.
                If TipoSites = Enumerations.TipoSitios.List Then
                    Nlo = mvarSiteList.NumerodeSitios
                Else
                    Nlo = mvarNlo
                End If
            End Get
        End Property
        '-------------------------------------------------------------------------------
        Public ReadOnly Property Nla() As Short
            Get
                If TipoSites = Enumerations.TipoSitios.List Then
                    Nla = 1
                Else
                    Nla = mvarNla
                End If
            End Get
        End Property
        '-------------------------------------------------------------------------------
        Public ReadOnly Property Loi() As Double
            Get
                Loi = mvarLoi
            End Get
        End Property
        '-------------------------------------------------------------------------------
        Public ReadOnly Property Lai() As Double
            Get
                Lai = mvarLai
            End Get
        End Property

        Public ReadOnly Property Dla() As Double
            Get
                Dla = mvarDla
            End Get
        End Property

        Public ReadOnly Property Dlo() As Double
            Get
                Dlo = mvarDlo
            End Get
        End Property

        Default Public ReadOnly Property PolGrid(ByVal index As Integer) As Poligono
            Get
                PolGrid = mvarPolGrid(index)
            End Get
        End Property
        '-------------------------------------------------------------------------------
        Public ReadOnly Property Site_List() As Lista
            Get
                Site_List = mvarSiteList
            End Get
        End Property
        '-------------------------------------------------------------------------------
        Public ReadOnly Property TipoSites() As Enumerations.TipoSitios
            Get
                TipoSites = mvarTipoSites
            End Get
        End Property
        '-------------------------------------------------------------------------------
        Public ReadOnly Property NPolGrid() As Integer
            Get
                If mvarPolGrid Is Nothing Then
                    NPolGrid = 0
                Else
                    NPolGrid = UBound(mvarPolGrid)
                End If
            End Get
        End Property
        '-------------------------------------------------------------------------------
        Public Function EstaVacia() As Boolean

            ' A grid counts as empty only when both increments and both counts are zero; a list is
            ' empty when no sites are loaded.
            If mvarTipoSites = Enumerations.TipoSitios.Grid Then
                If (mvarDla = 0 And mvarDlo = 0 And Nla() = 0 And Nlo = 0) Then Return True
                Return False

            Else
                If mvarSiteList.NumerodeSitios <= 0 Then Return True
                Return False
            End If

        End Function
        '-------------------------------------------------------------------------------
        Public Function PuntoFueCalculado(ByVal Sitio As PointType) As Boolean

            ' List mode: the site counts only if its x and y exactly match a listed site. Grid
            ' mode: it must lie inside the grid bounds and DentroPoligonosReductores must not
            ' return 0.
            If mvarTipoSites = Enumerations.TipoSitios.List Then
                Dim interpunto As System.Drawing.Point
                interpunto = SacaIndices(Sitio, TipoInterpolacion.EsListaDeSitios)
                If interpunto.X = -1 Or interpunto.Y = -1 Then
                    Return False
                Else
                    Return True   'In the list of calculation sites
                End If


            Else
                'Devuelve cierto si el sitio está en la malla
                'y dentro de los polígonos reductores
                If Not PerteneceMalla(Sitio) Then
                    Return False

                ElseIf DentroPoligonosReductores(Sitio) = 0 Then
                    Return False

                Else
                    Return True

                End If
            End If

        End Function
        '-------------------------------------------------------------------------------
        Public Sub PonTipoSitios(ByVal tipo As Enumerations.TipoSitios)
            '-------------------------------------------------------------------------------
            mvarTipoSites = tipo
            '-------------------------------------------------------------------------------
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub AddPolygon()
            ' Appends an empty polygon unless Max_Poligonos are already present, in which case it
            ' only shows a message.
            Dim Npoligonos As Integer

            Npoligonos = NPolGrid

            If Npoligonos = Max_Poligonos Then
                MsgBox("Only " & Max_Poligonos & " grid-reduction polygons are supported. This polygon will not be added")
            Else
                ReDim Preserve mvarPolGrid(Npoligonos + 1)
                mvarPolGrid(Npoligonos + 1) = New Poligono(0)
            End If

        End Sub
        '-------------------------------------------------------------------------------
        Public Sub RemovePolygon(ByVal index As Integer)
            ' Removes polygon index (1-based) by copying each later polygon's contents one slot
            ' down and then cutting the last slot.
            Dim Npoligonos As Integer
            Dim i As Integer

            Npoligonos = NPolGrid
            For i = index + 1 To Npoligonos
                mvarPolGrid(i - 1).IgualaCon(mvarPolGrid(i))
            Next

            ReDim Preserve mvarPolGrid(Npoligonos - 1)
        End Sub
        '-------------------------------------------------------------------------------
        Public Function Longitud(ByVal I As Integer) As Double
            Longitud = mvarLoi + (I - 1) * mvarDlo
        End Function

        ''' <summary>
        ''' GetPoissonRates also reads this as magnitude bin edges when the grid serves
        ''' disaggregation.
        ''' </summary>
        Public Function Latitud(ByVal J As Integer) As Double
            Latitud = mvarLai + (J - 1) * mvarDla
        End Function
        '-------------------------------------------------------------------------------
        Public Function LongLat(ByVal ILon As Integer, ByVal ILat As Integer) As PointType
            Dim Lon As Double, Lat As Double

            ' In list mode ILon is the site index and ILat is ignored.
            If TipoSites = Enumerations.TipoSitios.Grid Then
                Lon = Longitud(ILon)
                Lat = Latitud(ILat)
            Else
                Lon = Site_List.Sitio(ILon).Posicion.x
                Lat = Site_List.Sitio(ILon).Posicion.y
            End If
            LongLat = New PointType(Lon, Lat, 0.0#)
        End Function
        '-------------------------------------------------------------------------------
        Public ReadOnly Property Laf() As Double
            Get
                ' Coordinate of the last latitude node; with one line it equals Lai.
                Laf = mvarLai + (Nla() - 1) * mvarDla
            End Get
        End Property

        Public ReadOnly Property Lof() As Double
            Get
                Lof = mvarLoi + (Nlo() - 1) * mvarDlo
            End Get
        End Property
        '-----------------------------------------------------------------------------
        Public Function PerteneceMalla(ByVal sitio As PointType) As Boolean

            ' Both coordinates must lie within the grid's closed range.
            If Not PerteneceEnX(sitio.x) Then Return False
            If Not PerteneceEnY(sitio.y) Then Return False
            Return True

        End Function
        '-----------------------------------------------------------------------------
        Public Function PerteneceEnX(ByVal x As Double) As Boolean

            ' The product is positive only when x lies outside both ends, so it works whichever
            ' end is larger. Example: Loi = 10, Lof = 20: x = 15 gives −25 (inside), x = 20 gives
            ' 0 (inside), x = 25 gives 75 (outside).
            If (x - mvarLoi) * (x - Lof()) > 0 Then Return False
            Return True

        End Function
        '-----------------------------------------------------------------------------
        Public Function PerteneceEnY(ByVal y As Double) As Boolean

            If (y - mvarLai) * (y - Laf()) > 0 Then Return False
            Return True

        End Function
        '-----------------------------------------------------------------------------
        Public Function DentroPoligonosReductores(ByVal sitio As PointType) As Integer
            '-----------------------------------------------------------------------------
            'Devuelve el índice del polígono reductor que contiene al sitio
            '-----------------------------------------------------------------------------
            Return Poligono.InsideArrayOfPolygons(sitio, mvarPolGrid, False)
        End Function
        '-----------------------------------------------------------------------------
        Public Function SacaIndices(ByVal P0 As PointType, ByVal Tipo As TipoInterpolacion) As System.Drawing.Point

            ' Maps a point to 1-based (i, j) indices. Lists use exact matching or nearest site,
            ' and grids use either the lower-left node of the cell or the nearest node, both
            ' clamped to the grid. A list with any other Tipo returns the default Point (0, 0).
            Dim i As Integer
            Dim j As Integer
            Dim d As Double
            Dim Mind As Double
            Dim Cual As Integer

            If TipoSites = Enumerations.TipoSitios.List Then
                Select Case Tipo
                    Case 1, TipoInterpolacion.EsListaDeSitios
                        For i = 1 To mvarSiteList.NumerodeSitios
                            ' Exact match on x and y; (−1, −1) signals that the point is not in
                            ' the list.
                            If mvarSiteList.Sitio(i).Posicion.x = P0.x And mvarSiteList.Sitio(i).Posicion.y = P0.y Then
                                SacaIndices = New System.Drawing.Point(i, 1)
                                Exit Function
                            End If
                        Next
                        SacaIndices = New System.Drawing.Point(-1, -1)
                        Exit Function

                    Case TipoInterpolacion.VecinoMasCercano
                        Mind = 1.0E+20
                        For i = 1 To mvarSiteList.NumerodeSitios
                            ' Distance is measured after KiloNormaliza relative to P0; Cual stays
                            ' 0 when the list is empty.
                            d = (mvarSiteList.Sitio(i).Posicion.KiloNormaliza(P0)).Magnitud
                            If d < Mind Then
                                Mind = d
                                Cual = i
                            End If
                        Next
                        SacaIndices = New System.Drawing.Point(Cual, 1)
                        Exit Function
                End Select
                Exit Function
            End If

            Select Case Tipo
                Case 1

                    ' A zero increment means a single line, so index 1 is used instead of dividing
                    ' by zero.
                    If mvarDlo = 0 Then
                        i = 1
                    Else
                        ' Int floors to the cell's lower-left node, clamped to 1..N−1 so node i+1
                        ' always exists for interpolation. Example: Loi = 0, Dlo = 1, x = 2.7
                        ' gives i = 3.
                        i = CInt(Int((P0.x - mvarLoi) / mvarDlo) + 1)
                    End If
                    If mvarDla = 0 Then
                        j = 1
                    Else
                        j = CInt(Int((P0.y - mvarLai) / mvarDla) + 1)
                    End If
                    If i < 1 Then i = 1
                    If j < 1 Then j = 1
                    If Not i < Nlo() Then i = Nlo() - 1
                    If Not j < Nla() Then j = Nla() - 1
                    SacaIndices = New System.Drawing.Point(i, j)

                Case TipoInterpolacion.VecinoMasCercano, TipoInterpolacion.EsListaDeSitios
                    If mvarDlo = 0 Then
                        i = 1
                    Else
                        ' CInt rounds to the nearest node, halves to even, clamped to 1..N.
                        ' Example: x = 2.7 gives 4, x = 2.5 gives 3 because CInt(2.5) is 2.
                        i = CInt((P0.x - mvarLoi) / mvarDlo) + 1
                    End If
                    If mvarDla = 0 Then
                        j = 1
                    Else
                        j = CInt((P0.y - mvarLai) / mvarDla) + 1
                    End If
                    If i < 1 Then i = 1
                    If j < 1 Then j = 1
                    If Not i < Nlo() Then i = Nlo()
                    If Not j < Nla() Then j = Nla()
                    SacaIndices = New System.Drawing.Point(i, j)

            End Select

        End Function
        '-----------------------------------------------------------------------------
        'Devuelve la contribución normalizada para cada nodo de una malla cuadrada
        Public Function SacaPesos4pts(ByVal X As Double, ByVal Y As Double, ByRef Kini As Integer, ByRef Lini As Integer) As Double()

            ' Bilinear weights for the four nodes around (X, Y): Tnor(1) for (K, L), 2 for (K+1,
            ' L), 3 for (K+1, L+1), 4 for (K, L+1), where Kini and Lini return K and L. Example:
            ' Loi = Lai = 0, Dlo = Dla = 1, X = 2.25, Y = 0.5 give K = 3, L = 1 and weights 0.375,
            ' 0.125, 0.125, 0.375.
            Dim auxX As Double
            Dim auxY As Double
            Dim Tnor(4) As Double
            Dim DELX1 As Double
            Dim DELY1 As Double
            Dim DELX2 As Double
            Dim DELY2 As Double

            auxX = (X - mvarLoi) / mvarDlo
            Kini = Int(auxX) + 1
            ' Only the upper end is clamped; on the last column DELX1 can exceed 1, which
            ' extrapolates.
            If Kini > Nlo() - 1 Then Kini = Nlo() - 1
            DELX1 = auxX - Kini + 1
            DELX2 = (1 - DELX1)
            auxY = (Y - mvarLai) / mvarDla
            Lini = Int(auxY) + 1
            If Lini > Nla() - 1 Then Lini = Nla() - 1
            DELY1 = auxY - Lini + 1
            DELY2 = (1 - DELY1)
            Tnor(1) = DELX2 * DELY2
            Tnor(2) = DELX1 * DELY2
            Tnor(3) = DELX1 * DELY1
            Tnor(4) = DELX2 * DELY1
            Return Tnor  'En el 0 se deja en blanco

        End Function
        '-----------------------------------------------------------------------------
        '-----------------------------------------------------------------------------
        Public Function RevisaMalla(ByRef List1 As ListBox, ByRef Letrero As String) As Integer
            '-----------------------------------------------------------------------------
            'Checa si todo está bien a la hora de empezar a sacar la malla de cálculo
            '-----------------------------------------------------------------------------
            Dim I As Integer
            ' Counts passed checks: a grid has four (two counts and two increments) and a valid
            ' list scores 4 at once, so callers can compare the total with 4.
            RevisaMalla = 0

            If TipoSites = Enumerations.TipoSitios.Grid Then
                If Nla < 1 Then
                    I = 0
                    List1.Items.Add("Wrong number of lines of the grid of sites, in the latitude direction")
                    Letrero = Letrero & "Wrong number of lines of the grid of sites, in the latitude direction" & vbCr
                Else
                    I = 1
                End If

                RevisaMalla = RevisaMalla + I

                If Nla > 1 Then
                    If mvarDla <= 0 Then
                        I = 0
                        List1.Items.Add("Wrong latitude increment in the grid of sites")
                        Letrero = Letrero & "Wrong latitude increment in the grid of sites" & vbCr
                    Else
                        I = 1
                    End If
                End If

                RevisaMalla = RevisaMalla + I

                If Nlo < 1 Then
                    I = 0
                    List1.Items.Add("Wrong number of lines of the grid of sites, in the longitude direction")
                    Letrero = Letrero & "Wrong number of lines of the grid of sites, in the longitude direction" & vbCr
                Else
                    I = 1
                End If

                RevisaMalla = RevisaMalla + I

                If Nlo > 1 Then
                    If mvarDlo <= 0 Then
                        I = 0
                        List1.Items.Add("Wrong longitude increment in the grid of sites")
                        Letrero = Letrero & "Wrong longitude increment in the grid of sites" & vbCr
                    Else
                        I = 1
                    End If
                End If

                RevisaMalla = RevisaMalla + I

            Else 'Si el tipo de sitios es una lista
                ' In list mode validating also reads the file, replacing the current site list.
                If Not Site_List.LeeArchSitios() Then
                    I = 0
                    List1.Items.Add("File with list of computation sites cannot be found or contains no computation sites")
                    Letrero = Letrero & "File with list of computation sites cannot be found or contains no computation sites" & vbCr
                Else
                    I = 4
                End If
                RevisaMalla = RevisaMalla + I
            End If


        End Function
        '-----------------------------------------------------------------------------
        Public Function SitioToString(ByVal Ilon As Integer, ByVal Ilat As Integer) As String
            ' Coordinates are right-justified with four decimals in width 10; list sites also get
            ' city and state.
            Dim SPuntoi As PointType = LongLat(Ilon, Ilat)
            SitioToString = NumberRightJustified(SPuntoi.x, "#0.0000", 10) & "   " & NumberRightJustified(SPuntoi.y, "#0.0000", 10)
            If TipoSites = Enumerations.TipoSitios.List Then SitioToString = SitioToString & "  " & Site_List.Sitio(Ilon).Ciudad & "  " & Site_List.Sitio(Ilon).Estado

        End Function
        '-----------------------------------------------------------------------------

    End Class 'End of Malla

    ''' <summary>
    ''' Holds a background map as one GraphicsPath of closed figures in world coordinates, with the
    ''' file it came from. Archivo is set only after a successful read.
    ''' </summary>
    <System.CLSCompliant(True)> Public Class Mapita

        Private mvarRegionPath As New GraphicsPath
        Private mvarArchivo As String
        ''' <summary>
        ''' Upper limit on total map points; both readers stop adding figures once it would be
        ''' passed.
        ''' </summary>
        Public Shared Max_Vertices As Integer = 1264000
        '------------------------------------------------------------------------------
        Public Sub New()
            mvarRegionPath.Reset()
            mvarArchivo = ""
        End Sub
        '------------------------------------------------------------------------------
        Public ReadOnly Property Archivo() As String

            Get
                Archivo = mvarArchivo
            End Get

        End Property
        '------------------------------------------------------------------------------
        Public ReadOnly Property Cuadro() As RectangleF

            Get
                Cuadro = mvarRegionPath.GetBounds()
            End Get

        End Property
        '------------------------------------------------------------------------------
        Public Function ClonaRegion() As GraphicsPath

            Return CType(mvarRegionPath.Clone(), GraphicsPath)

        End Function
        '------------------------------------------------------------------------------
        Public Sub Dibuja(ByRef Picture1 As PictureBox, ByRef G_Picture1 As Graficas.GRAPH_MOS, ByVal Nfrontera As Color, ByVal Nrelleno As Color, ByVal Ancho As Short)

            ' Draws the map into the graph's bitmap and shows it, transforming a clone so the
            ' stored path stays in world coordinates.
            Dim Sx As Single
            Dim Sy As Single

            ' An unset or missing file means nothing is drawn, even if a path was loaded earlier.
            If IsEmpty() Then Exit Sub

            Dim SBr As New SolidBrush(Nrelleno)
            Dim PPe As New Pen(Nfrontera)

            Dim mSubRegionPath As GraphicsPath = ClonaRegion()

            Cursor.Current = Cursors.WaitCursor
            '------------------------------------------------------------------------------
            'Transformación matricial de coordenadas mundiales a físicas de la gráfica
            '------------------------------------------------------------------------------
            Sx = G_Picture1.EscPixels.Width / G_Picture1.EscLogica.Width
            ' Scale from logical to pixel units on each axis. Example: a logical width of 10 over
            ' 500 pixels gives Sx = 50.
            Sy = G_Picture1.EscPixels.Height / G_Picture1.EscLogica.Height

            ' Scales, then shifts so the logical left/top maps to pixel 0. Example: with Sx = 50
            ' and left = 100, x = 102 maps to 100 pixels.
            Dim MatTrans As New System.Drawing.Drawing2D.Matrix(Sx, 0, 0, Sy, -G_Picture1.EscLogica.Left * Sx, -G_Picture1.EscLogica.Top * Sy)
            mSubRegionPath.Transform(MatTrans)
            '------------------------------------------------------------------------------

            Dim gv As Graphics = Graphics.FromImage(G_Picture1.BM)
            ' Fill first, then outline, so borders stay visible over the fill.
            gv.FillPath(SBr, mSubRegionPath)
            gv.DrawPath(PPe, mSubRegionPath)
            G_Picture1.Muestra(Picture1)
            ' Graphics, brush, pen and the cloned path are disposed once drawing is shown.
            gv.Dispose()
            SBr.Dispose()
            PPe.Dispose()
            mSubRegionPath.Dispose()


            Cursor.Current = Cursors.Default

        End Sub
        '------------------------------------------------------------------------------
        Public Function IsEmpty() As Boolean
            '------------------------------------------------------------------------------

            If mvarArchivo = "" Then Return True
            ' Checked against the disk each time, so a file deleted after loading makes the map
            ' empty.
            Return Not My.Computer.FileSystem.FileExists(mvarArchivo)

        End Function
        '------------------------------------------------------------------------------
        Public Function LeeMapaFile(Optional ByVal ArchMapa As String = "MySelf") As Boolean
            '------------------------------------------------------------------------------

            If ArchMapa = "MySelf" Then ArchMapa = mvarArchivo

            ' "MySelf" is a marker meaning reload the current file. The stored name is cleared
            ' before reading so that any failure leaves the map reported as empty.
            Dim Nombre As String

            LeeMapaFile = False
            mvarArchivo = ""

            If ArchMapa = "" Then
                Return False
            ElseIf Not My.Computer.FileSystem.FileExists(ArchMapa) Then
                MsgBox("Map file " & ArchMapa & " does not exist", MsgBoxStyle.Critical, "Problems reading map file")
                Return False
            End If

            ' Only a SHP extension selects the shapefile reader; any other extension is read as
            ' ASCII.
            Nombre = UCase(SacaExtension(ArchMapa))

            If Nombre = "SHP" Then
                Return LeeSHP(ArchMapa)
            End If

            Return LeeASCII(ArchMapa)

        End Function                                'LeeMapaFile
        '------------------------------------------------------------------------------
        Public Function LeeSHP(ByVal ArchMapa As String) As Boolean
            '------------------------------------------------------------------------------
            Dim S As New Shape
            ' Reads a polygon shapefile into the path. Any other shape type is rejected with a
            ' message, and the file is closed on every path out.
            Dim OK As Boolean
            Dim Nformas As Integer
            '------------------------------------------------------------------------------

            Cursor.Current = Cursors.WaitCursor
            ' OpenRead is given the path without its extension.
            OK = S.OpenRead(QuitaExtension(ArchMapa))

            If Not OK Then
                MsgBox("Errors in file " & ArchMapa, MsgBoxStyle.Critical, "Reading shape file")
                S.Close()
                Return False
            End If

            Nformas = S.ShapeType()
            If Nformas <> TiposShape.Polygon Then        'Polígonos
                MsgBox("File " & ArchMapa & " does not contain polygons", MsgBoxStyle.Critical, "Reading shape file")
                S.Close()
                Return False
            End If

            From_SHP_to_Mapita(S)
            Cursor.Current = Cursors.Default

            mvarArchivo = ArchMapa
            S.Close()
            Return True

        End Function
        '------------------------------------------------------------------------------
        Public Function LeeASCII(ByVal ArchMapa As String) As Boolean
            '------------------------------------------------------------------------------
            mvarRegionPath.Reset()
            ' ASCII layout as read here: a figure count, then for each figure a name line, a point
            ' count and that many x, y pairs. The path is reset first, so a failed read leaves
            ' only the figures read so far.
            Cursor.Current = Cursors.WaitCursor
            Dim ie As Integer
            Dim jmapa As Integer
            Dim archi As Integer
            Dim Nver As Integer
            Dim nparciales As Integer
            Dim nro As Integer
            Dim Nombre As String
            Dim SPunto As PointF
            Dim SPuntoij As PointF
            '-----------------------------------------------------------------------------

            Try
                archi = FreeFile()
                FileOpen(archi, ArchMapa, OpenMode.Input)
                Input(archi, Nver)
                nro = 0
                For ie = 1 To Nver
                    Nombre = LineInput(archi)
                    Input(archi, nparciales)
                    nro = nro + nparciales
                    ' The running total is checked before a figure is added, so the figure that
                    ' would pass the limit is dropped along with everything after it.
                    If nro > Max_Vertices Then
                        MsgBox("The map file contains more than " & Max_Vertices & ". It will be truncated to this number of points", MsgBoxStyle.Information)
                        Exit For

                    End If

                    mvarRegionPath.StartFigure()
                    Input(archi, SPunto.X)
                    Input(archi, SPunto.Y)
                    ' Consecutive points are joined by line segments and CloseFigure links the
                    ' last point back to the first.
                    For jmapa = 2 To nparciales
                        Input(archi, SPuntoij.X)
                        Input(archi, SPuntoij.Y)
                        mvarRegionPath.AddLine(SPunto, SPuntoij)
                        SPunto.X = SPuntoij.X
                        SPunto.Y = SPuntoij.Y

                    Next jmapa
                    mvarRegionPath.CloseFigure()
                Next ie

                FileClose(archi)
                Cursor.Current = Cursors.Default
                mvarArchivo = ArchMapa
                Return True

            Catch ex As Exception
                Cursor.Current = Cursors.Default
                MsgBox("The following error was found reading map file " & ArchMapa & ": " & ex.Message, MsgBoxStyle.Critical, "Problems reading map file")
                FileClose(archi)
                mvarArchivo = ""
                Return False
            End Try

        End Function      'Fin de Lee.Archivo.GrafMap.Mapa
        '-----------------------------------------------------------------------------
        Public Sub From_SHP_to_Mapita(ByVal S As Shape)

            ' Turns every part of every shapefile record into a closed figure, stopping at
            ' Max_Vertices total points.
            Dim NumRegistro As Integer
            Dim Npartes As Integer
            Dim NumPt As Integer
            Dim NVertices As Integer = 0
            Dim Pj1 As PointType
            Dim Pj2 As PointType
            Dim OK As Boolean = False
            Dim nv As Integer
            '-----------------------------------------------------------------------------
            mvarRegionPath.Reset()
            For NumRegistro = 1 To S.NumRecords

                S.LeeRecordSHP(NumRegistro)

                For Npartes = 1 To S.RecordSHP.NumParts

                    nv = S.RecordSHP.NumPointsOfPart(Npartes)
                    NVertices = NVertices + nv
                    ' Exit For only leaves the parts loop, so OK carries the stop out to the
                    ' record loop below.
                    If NVertices > Max_Vertices Then
                        MsgBox("The map file contains more than " & Max_Vertices & ". It will be truncated to this number of points", MsgBoxStyle.Information)
                        OK = True  'Terminar todo el proceso
                        Exit For

                    End If

                    mvarRegionPath.StartFigure()
                    'Primer punto de la parte número "Npartes" del registro
                    Pj1 = S.RecordSHP.GetPoint(1, Npartes)
                    For NumPt = 2 To nv
                        Pj2 = S.RecordSHP.GetPoint(NumPt, Npartes)
                        mvarRegionPath.AddLine(CSng(Pj1.x), CSng(Pj1.y), CSng(Pj2.x), CSng(Pj2.y))
                        Pj1.x = Pj2.x
                        Pj1.y = Pj2.y
                    Next

                    mvarRegionPath.CloseFigure()

                Next

                If OK Then Exit Sub

            Next
            '-----------------------------------------------------------------------------

        End Sub
        '------------------------------------------------------------------------------
    End Class 'End of Mapita

    ''' <summary>
    ''' A 1-based list of computation sites read from a point shapefile or an ASCII file, capped at
    ''' Max_Sites entries; slot 0 is never used.
    ''' </summary>
    <CLSCompliant(True)> Public Class Lista

        Private mvarSitio() As DatoCiudad
        Private mvarArchivo As String
        Public Shared Max_Sitios As Integer = 500

        Public Sub New()
            mvarArchivo = ""
            ReDim mvarSitio(0)

        End Sub

        ''' <summary>
        ''' Default property: valid indices run from 1 to NumerodeSitios.
        ''' </summary>
        Default Public ReadOnly Property Sitio(ByVal index As Integer) As DatoCiudad
            Get
                Sitio = mvarSitio(index)
            End Get
        End Property

        Public ReadOnly Property Archivo() As String
            Get
                Archivo = mvarArchivo
            End Get
        End Property

        ''' <summary>
        ''' Bounding box of all sites; with an empty list SacaMaxMinLista leaves both corners as
        ''' newly constructed points.
        ''' </summary>
        Public ReadOnly Property Bounds() As RectangleF
            Get
                Dim Pmax As New PointType
                Dim Pmin As New PointType
                SacaMaxMinLista(Pmax, Pmin)
                Bounds = RectangleF.FromLTRB(Pmin.x, Pmin.y, Pmax.x, Pmax.y)
            End Get
        End Property

        ''' <summary>
        ''' Upper bound of the array, which equals the site count because slot 0 is unused.
        ''' </summary>
        Public ReadOnly Property NumerodeSitios() As Integer

            Get
                If mvarSitio Is Nothing Then
                    NumerodeSitios = 0
                Else
                    NumerodeSitios = UBound(mvarSitio)
                End If

                If NumerodeSitios < 0 Then NumerodeSitios = 0
            End Get

        End Property

        ''' <summary>
        ''' Appends a new DatoCiudad built from newSitio, or shows a message and adds nothing when
        ''' the list is full, which From_SHP_to_Lista detects by the count.
        ''' </summary>
        Public Sub AddSitio(ByVal newSitio As DatoCiudad)

            Dim Nsites As Integer

            Nsites = NumerodeSitios

            If Nsites = Max_Sitios Then
                MsgBox("Only " & Max_Sitios & " sites are supported in the list. This site will not be added")
            Else
                ReDim Preserve mvarSitio(Nsites + 1)
                mvarSitio(Nsites + 1) = New DatoCiudad(newSitio)
            End If

        End Sub

        ''' <summary>
        ''' Forgets the file name as well as the sites.
        ''' </summary>
        Public Sub Clear()
            mvarArchivo = ""
            ReDim mvarSitio(0)
        End Sub

        Public Sub SacaMaxMinLista(ByRef Pmax As PointType, ByRef Pmin As PointType)
            '---------------------------------------------------------------------
            'Devuelve las longitudes y latitudes extremas de una lista de puntos
            '  Pmax: coordenadas del extremo superior derecho del área/recinto
            '  Pmin: coordenadas de extremo inferior izquierdo
            '---------------------------------------------------------------------
            Dim i As Integer
            ' With no sites the method returns without touching Pmax or Pmin.
            Dim Ns As Integer = NumerodeSitios

            If Ns <= 0 Then Exit Sub
            ' Starting at ±1e20 makes the first site set both corners.
            Pmax = New PointType(-1.0E+20, -1.0E+20, 0.0#)
            Pmin = New PointType(1.0E+20, 1.0E+20, 0.0#)
            For i = 1 To Ns
                Pmax.x = System.Math.Max(Pmax.x, Sitio(i).Posicion.x)
                Pmax.y = System.Math.Max(Pmax.y, Sitio(i).Posicion.y)
                Pmin.x = System.Math.Min(Pmin.x, Sitio(i).Posicion.x)
                Pmin.y = System.Math.Min(Pmin.y, Sitio(i).Posicion.y)

            Next i
            '---------------------------------------------------------------------
        End Sub

        '---------------------------------------------------------------------
        '             Manejo en disco del archivo de sitios
        '---------------------------------------------------------------------

        Public Sub PonArchivo(ByVal Arch As String)
            mvarArchivo = Arch
        End Sub

        ''' <summary>
        ''' Like Mapita.IsEmpty this looks at the file on disk, not at whether sites are loaded.
        ''' </summary>
        Public Function IsEmpty() As Boolean
            '---------------------------------------------------------------------
            'Devuelve cierto si no hay archivo de la lista de sitios
            'o si el archivo no existe en disco
            '---------------------------------------------------------------------
            If mvarArchivo = "" Then Return True
            Return Not My.Computer.FileSystem.FileExists(mvarArchivo)

        End Function

        ''' <summary>
        ''' "MySelf" means re-read the current file. The list and name are cleared first so a failed
        ''' read leaves the list empty. A SHP extension selects the shapefile reader; anything else
        ''' is read as ASCII.
        ''' </summary>
        Public Function LeeArchSitios(Optional ByVal ArchSitios As String = "MySelf") As Boolean
            '---------------------------------------------------------------------
            Dim NombreCortico As String

            If ArchSitios = "MySelf" Then ArchSitios = mvarArchivo

            LeeArchSitios = False
            mvarArchivo = ""
            Clear()

            If ArchSitios = "" Then
                Return False
            ElseIf Not My.Computer.FileSystem.FileExists(ArchSitios) Then
                MsgBox("List file " & ArchSitios & " does not exist", MsgBoxStyle.Critical, "Problems reading list file")
                Return False
            End If

            NombreCortico = UCase(SacaExtension(ArchSitios))

            If NombreCortico = "SHP" Then
                Return LeeSHP(ArchSitios)
            End If

            Return LeeASCII(ArchSitios)
        End Function

        ''' <summary>
        ''' Builds the list from a point shapefile, taking each record's first point at z = 0 and
        ''' naming it from the CITY and STATE attribute fields when present.
        ''' </summary>
        Public Sub From_SHP_to_Lista(ByVal S As Shape)

            Dim i As Integer
            Dim Datici As DatoCiudad = New DatoCiudad
            Dim Spunto As PointType = New PointType
            Dim Profu As PointType = New PointType

            Clear()
            Dim Ciudad As Integer
            Dim Estado As Integer

            ' Field names are compared in upper case, and a later field with the same name
            ' overrides an earlier one.
            For i = 1 To S.NumCampos()
                'Searching for fields City and State
                If UCase(S.Field(i).Nombre) = "CITY" Then Ciudad = i
                If UCase(S.Field(i).Nombre) = "STATE" Then Estado = i
            Next

            For i = 1 To S.NumRecords
                S.LeeRecord(i, Nothing)
                ' Part index 0 is passed for points.
                Spunto = S.RecordSHP.GetPoint(1, 0)
                Profu = New PointType(Spunto.x, Spunto.y, 0)
                Datici = New DatoCiudad(Profu, "", "")
                AddSitio(Datici)
                ' When AddSitio refused a site because the list was full, the count no longer
                ' reaches i and reading stops.
                If i > NumerodeSitios Then Exit For
                Dim Nestado As String

                Dim Nciudad As String
                ' Missing fields fall back to "City i" and "State 1"; the entry is rebuilt because
                ' DatoCiudad exposes no setters.
                If Ciudad = 0 And Estado = 0 Then
                    Nestado = "State 1"
                    Nciudad = "City " & i
                    mvarSitio(i) = New DatoCiudad(mvarSitio(i).Posicion, Nciudad, Nestado)
                Else
                    If Ciudad <> 0 Then
                        Nciudad = Trim(S.RecordDBF.Valor(Ciudad))
                    Else
                        Nciudad = "City " & i
                    End If

                    If Estado <> 0 Then
                        Nestado = Trim(S.RecordDBF.Valor(Estado))
                    Else
                        Nestado = "State 1"
                    End If
                    mvarSitio(i) = New DatoCiudad(mvarSitio(i).Posicion, Nciudad, Nestado)
                End If
            Next i
        End Sub

        '------------------------------------------------------------------------------
        Public Function LeeSHP(ByVal ArchSitios As String) As Boolean
            '------------------------------------------------------------------------------
            Dim S As Shape = New Shape
            ' Same flow as Mapita.LeeSHP, but only point shapefiles are accepted.
            Dim OK As Boolean
            Dim Nomarch As String
            Dim Ntipo As Integer
            '------------------------------------------------------------------------------

            Nomarch = QuitaExtension(ArchSitios)
            Cursor.Current = Cursors.WaitCursor
            OK = S.OpenRead(Nomarch)

            If Not OK Then
                MsgBox("Errors reading file " & ArchSitios, MsgBoxStyle.Critical, "Reading shape file")
                S.Close()
                Return False
            End If

            Ntipo = S.ShapeType()
            If Not Ntipo = TiposShape.Point Then       'Puntos
                MsgBox("File " & ArchSitios & " does not contain points", MsgBoxStyle.Critical, "Reading shape file")
                S.Close()
                Return False
            End If

            From_SHP_to_Lista(S)
            Cursor.Current = Cursors.Default

            mvarArchivo = ArchSitios
            S.Close()
            Return True

        End Function

        ''' <summary>
        ''' ASCII layout as read here: a site count, then city, state, x and y for each site through
        ''' Input. Counts above Max_Sitios are truncated with a message; any read error closes the
        ''' file and leaves the list and file name empty.
        ''' </summary>
        Public Function LeeASCII(ByVal ArchSitios As String) As Boolean

            Dim archi As Integer
            Dim i As Integer
            Dim Nsitios As Integer
            Dim Spunto As PointType
            Dim Datici As DatoCiudad
            Dim Ciudad, Estado As String

            If ArchSitios = "MySelf" Then ArchSitios = mvarArchivo
            Clear()
            If ArchSitios = "" Then
                LeeASCII = False
                Exit Function
            ElseIf Not My.Computer.FileSystem.FileExists(ArchSitios) Then
                MsgBox("List file " & ArchSitios & " does not exist", MsgBoxStyle.Critical, "Problems reading list file")
                LeeASCII = False
                Exit Function
            End If
            '----------------------------------------------------------------------------------------
            Try

                archi = FreeFile()
                FileOpen(archi, ArchSitios, OpenMode.Input)
                Input(archi, Nsitios)

                If Nsitios > Max_Sitios Then
                    Nsitios = Max_Sitios
                    MsgBox("The number of sites was truncated to " & Max_Sitios, MsgBoxStyle.Information, "Reading list file")
                End If

                Ciudad = ""
                Estado = ""
                ' One PointType is reused for every site and handed to the DatoCiudad constructor,
                ' which wraps it with New PointType.
                Spunto = New PointType()
                Datici = New DatoCiudad()
                Clear()

                For i = 1 To Nsitios
                    Input(archi, Ciudad)
                    Input(archi, Estado)
                    Input(archi, Spunto.x)
                    Input(archi, Spunto.y)
                    Datici = New DatoCiudad(Spunto, Ciudad, Estado)
                    AddSitio(Datici)
                Next

                FileClose(archi)
                mvarArchivo = ArchSitios
                Return True


            Catch ex As Exception
                MsgBox("The following error was found reading list file " & ArchSitios & ": " & ex.Message, MsgBoxStyle.Critical, "Problems reading map file")
                FileClose(archi)
                mvarArchivo = ""
                Return False

            End Try

        End Function

        '-----------------------------------------------------------------------------
        '                       Para dibujar la lista de sitios
        '                      (X,Y) es el sitio para el cursor
        '-----------------------------------------------------------------------------
        Public Function Dibuja(ByVal X As Double, ByVal Y As Double, ByRef P As PictureBox, ByRef G_P As Graficas.GRAPH_MOS, ByVal Ciudad As System.Drawing.Color, _
                                ByVal CiudadActiva As System.Drawing.Color) As String

            ' Draws every site, then highlights the first one within tolerance of the cursor (X,
            ' Y) and returns its "city, state"; it returns an empty string when no site is close
            ' or the file is missing.
            Dim I As Integer
            Dim Ns As Integer = 0
            Dim Dist, Tolera As Double

            Dibuja = ""
            If IsEmpty() Then Exit Function

            '--------------------------------------------------------------------------
            'Dibuja los puntos
            '--------------------------------------------------------------------------
            Ns = NumerodeSitios()
            For I = 1 To Ns
                G_P.CirculoMOS(P, Sitio(I).Posicion.x, Sitio(I).Posicion.y, Ciudad, 5)
            Next

            '-------------------------------------------------------------------------
            Tolera = System.Math.Abs(0.02 * G_P.EscLogica.Height)
            '-------------------------------------------------------------------------
            'Busca el sitio más cercano
            '-------------------------------------------------------------------------
            For I = 1 To Ns

                Dist = System.Math.Sqrt((X - Sitio(I).Posicion.x) ^ 2 + (Y - Sitio(I).Posicion.y) ^ 2)
                If Dist < Tolera Then
                    Dibuja = Sitio(I).Ciudad & ", " & Sitio(I).Estado
                    G_P.CirculoMOS(P, Sitio(I).Posicion.x, Sitio(I).Posicion.y, CiudadActiva, 5)
                    Exit For
                End If

            Next I

            G_P.Muestra(P)

        End Function
        '-----------------------------------------------------------------------------

    End Class  'end of lista
    '-----------------------------------------------------------------------------

    <CLSCompliant(True)> Public Class ParamJB

        ''' <summary>
        ''' e1..e3 are taken from a Triangulo's three vertices and serve as the focus's local axes
        ''' in RJBArea, RrupArea and RrupLine. The cached REpi and RFoc are set at construction and
        ''' recomputed only when SacaRDCalaca is forced to.
        ''' </summary>
        Private e1 As PointType
        Private e2 As PointType
        Private e3 As PointType
        Public Centroide As PointType
        Private REpi As Double
        Private RFoc As Double
        ''' <summary>
        ''' Disaggregation distance, rewritten as a side effect of every SacaRDCalaca call and read
        ''' through DistDesagrega.
        ''' </summary>
        Private RDes As Double
        Private mvarPeso As Double
        Private mvarMagnitud As Double

        Public Sub SetCentro(ByVal p As PointType)
            Centroide.IgualaCon(p)
        End Sub

        ''' <summary>
        ''' Copies axes, centre, distances and weight; the magnitude is not copied.
        ''' </summary>
        Public Sub IgualaCon(ByVal newParam As ParamJB)
            e1.IgualaCon(newParam.e1)
            e2.IgualaCon(newParam.e2)
            e3.IgualaCon(newParam.e3)
            Centroide.IgualaCon(newParam.Centroide)
            REpi = newParam.REpi
            RFoc = newParam.RFoc
            RDes = newParam.RDes
            mvarPeso = newParam.mvarPeso
        End Sub

        Public Property Magnitud() As Double
            Get
                Magnitud = mvarMagnitud
            End Get
            Set(ByVal value As Double)
                mvarMagnitud = value
            End Set
        End Property

        ''' <summary>
        ''' Indices outside 1..3 throw IndexOutOfRangeException.
        ''' </summary>
        Default Public ReadOnly Property VectorUnitario(ByVal index As Integer) As PointType
            Get
                Select Case index
                    Case 1
                        VectorUnitario = e1
                    Case 2
                        VectorUnitario = e2
                    Case 3
                        VectorUnitario = e3
                    Case Else
                        Throw New IndexOutOfRangeException("Unit vector " & index & " does not exist")
                End Select

            End Get
        End Property

        Public ReadOnly Property Centro() As PointType
            Get
                Return Centroide
            End Get
        End Property

        Public ReadOnly Property Peso() As Double
            Get
                Return mvarPeso
            End Get
        End Property

        Public ReadOnly Property DistDesagrega() As Double
            Get
                Return RDes
            End Get
        End Property

        Public Sub New()
            e1 = New PointType
            e2 = New PointType
            e3 = New PointType
            Centroide = New PointType
            REpi = 0.0#
            RFoc = 0.0#
            RDes = 0.0#
            mvarPeso = 0.0
            mvarMagnitud = 0.0
        End Sub

        ''' <summary>
        ''' SacaPosDistFocalMinima passes the nearest triangle's unit vectors here, so the
        ''' triangle's vertices become e1, e2 and e3.
        ''' </summary>
        Public Sub New(ByVal newT As Triangulo, ByVal newCen As PointType, ByVal Epi As Double, ByVal Foc As Double, ByVal Des As Double, ByVal newPeso As Double)
            e1 = New PointType(newT.Vertice(1))
            e2 = New PointType(newT.Vertice(2))
            e3 = New PointType(newT.Vertice(3))
            Centroide = New PointType(newCen)
            REpi = Epi
            RFoc = Foc
            RDes = Des
            mvarPeso = newPeso
        End Sub

        ''' <summary>
        ''' Returns the distance the attenuation model asks for (TipoDis) and also sets RDes for
        ''' disaggregation (TipoDistDes). Unknown attenuation types fall back to RFoc, and an
        ''' unmatched disaggregation type leaves RDes unchanged.
        ''' </summary>
        Public Function SacaRDCalaca(ByVal TipoRegion As Enumerations.TipoSource, ByVal K1 As Double, ByVal K2 As Double, ByVal TipoDis As Enumerations.TipoDistancia, ByVal Sitio As Crisis.Geometry.PointType, ByVal Mag As Double, _
                                                ByVal TipoDistDes As Enumerations.TipoDistancia, Optional ByVal FuerzaCalculodeDistancias As Boolean = False) As Double

            Dim Navegacion As New PointType

            ' Forcing recomputes RFoc as the 3-D distance and REpi as the horizontal distance, by
            ' moving the centre to the site's depth.
            If FuerzaCalculodeDistancias Then
                RFoc = (Centroide - Sitio).Magnitud
                Navegacion = New PointType(Centroide.x, Centroide.y, Sitio.z)
                REpi = (Sitio - Navegacion).Magnitud
            End If

            Select Case TipoDis
                Case Enumerations.TipoDistancia.CualquierFuncionAtenuacion, Enumerations.TipoDistancia.Rfoc
                    SacaRDCalaca = RFoc

                Case Enumerations.TipoDistancia.Repi
                    SacaRDCalaca = REpi

                Case Enumerations.TipoDistancia.Rjb
                    SacaRDCalaca = RJB(Sitio, Mag, TipoRegion, K1, K2)

                Case Enumerations.TipoDistancia.Rrup
                    SacaRDCalaca = RRup(Sitio, Mag, TipoRegion, K1, K2)

                Case Else
                    SacaRDCalaca = RFoc

            End Select
            '-------------------------------------
            Select Case TipoDistDes
                Case Enumerations.TipoDistancia.Repi
                    RDes = REpi
                Case Enumerations.TipoDistancia.Rjb
                    ' When both types are the same the value just computed is reused instead of
                    ' repeating the geometry.
                    If TipoDis = Enumerations.TipoDistancia.Rjb Then
                        RDes = SacaRDCalaca
                    Else
                        RDes = RJB(Sitio, Mag, TipoRegion, K1, K2)
                    End If
                Case Enumerations.TipoDistancia.Rrup
                    If TipoDis = Enumerations.TipoDistancia.Rrup Then
                        RDes = SacaRDCalaca
                    Else
                        RDes = RRup(Sitio, Mag, TipoRegion, K1, K2)
                    End If
                Case Enumerations.TipoDistancia.Rfoc
                    RDes = RFoc
            End Select

        End Function  'Saca RD Calaca
        '----------------------------------------------------------------------
        Public Function RJB(ByVal Sitio As PointType, ByVal Mag As Double, ByVal TipoSource As Enumerations.TipoSource, ByVal K1 As Double, ByVal K2 As Double) As Double

            ' RJB by source type: areas use the disc-shaped rupture polygon, lines the rupture
            ' segment at site depth, points the epicentral distance, and other types return 0.
            Select Case TipoSource

                Case Enumerations.TipoSource.Area
                    RJB = RJBArea(Sitio, Mag, K1, K2)

                Case Enumerations.TipoSource.Line
                    RJB = RrupLine(Sitio, Mag, K1, K2, True)

                Case Enumerations.TipoSource.Point
                    RJB = REpi

                Case Else
                    RJB = 0.0#

            End Select

        End Function
        '----------------------------------------------------------------------
        Public Function RJBArea(ByVal Sitio As PointType, ByVal Mag As Double, ByVal K1 As Double, ByVal K2 As Double) As Double

            ' Approximates the rupture as a regular decagon of radius R0 = K1·exp(K2·M) in the
            ' focus plane, rotated to global axes with AntiRota and set at the site's depth. It
            ' returns 0.01 when the site is inside or coincides with the focus, REpi when the
            ' rupture is tiny, and otherwise the nearest distance to the decagon's edges.
            Dim i As Integer
            Dim Vertice As PointType = New PointType
            Dim REpi1 As PointType = New PointType
            Dim Proye As PointType = New PointType
            Dim R_Ri As Double
            Dim RMin As Double
            Dim R0 As Double
            Dim DistLatero As Double
            Dim Ea As PointType = New PointType
            Dim Po As Poligono = New Poligono(11)

            If REpi <= 0 Then Return 0.01
            R0 = K1 * System.Math.Exp(K2 * Mag)
            ' A rupture under 2.5% of the distance is ignored. Example: R0 = 1 and REpi = 50 give
            ' 0.02, so 50 is returned.
            If R0 / REpi < 0.025 Then Return REpi
            REpi1 = Sitio - Centroide
            ' Ten vertices 36° apart, at 0°, 36°, … 324°.
            DistLatero = 0.6283185308   '2*PI/10
            For i = 1 To 10
                'Coordenadas de los vertices del área de ruptura
                R_Ri = (i - 1) * DistLatero
                Vertice.x = R0 * System.Math.Cos(R_Ri)
                Vertice.y = R0 * System.Math.Sin(R_Ri)
                Vertice.z = 0
                Ea.IgualaCon(Vertice.AntiRota(e1, e2, e3))
                ' Every vertex takes the site's relative depth, so the distances below are
                ' horizontal.
                Ea.z = REpi1.z
                Po.AddVertice(i, Ea)
            Next

            ' Vertex 11 repeats vertex 1 so the loop below can close the last edge.
            Po.AddVertice(11, Po.Vertice(1))
            If Po.InsidePol(REpi1) Then Return 0.01
            RMin = 1.0E+20

            For i = 1 To 10
                R_Ri = REpi1.MinDistToSegment(New Segmento(Po.Vertice(i), Po.Vertice(i + 1)), Proye)
                If R_Ri < RMin Then RMin = R_Ri
            Next

            Return RMin

        End Function
        '----------------------------------------------------------------------
        Public Function RRup(ByVal Sitio As PointType, ByVal Mag As Double, ByVal TipoSource As Enumerations.TipoSource, ByVal K1 As Double, ByVal K2 As Double) As Double

            ' RRup by source type, matching RJB except that the line rupture keeps its own depth.
            Select Case TipoSource

                Case Enumerations.TipoSource.Area
                    RRup = RrupArea(Sitio, Mag, K1, K2)

                Case Enumerations.TipoSource.Line
                    RRup = RrupLine(Sitio, Mag, K1, K2, False)

                Case Enumerations.TipoSource.Point
                    RRup = REpi

                Case Else
                    RRup = 0.0#

            End Select

        End Function
        '----------------------------------------------------------------------
        Public Function RrupArea(ByVal Sitio As PointType, ByVal Mag As Double, ByVal K1 As Double, ByVal K2 As Double) As Double

            ' Treats the rupture as a disc of radius R0 in the focus plane. The site, relative to
            ' the centre, is rotated into local axes; inside the disc's radius the distance is the
            ' site's offset normal to the plane, outside it the nearer of the two rim points on
            ' the diameter towards the site.
            Dim RuptVB As PointType = New PointType
            Dim Sitiorota As PointType = New PointType
            Dim Centrorota As PointType = New PointType
            Dim ProyCentro As PointType = New PointType
            Dim Proy1 As PointType = New PointType
            Dim Proy2 As PointType = New PointType
            Dim R0 As Double
            Dim Factor1 As Double
            Dim Factor2 As Double
            Dim DistLeft As Double
            Dim DistRight As Double

            R0 = K1 * System.Math.Exp(K2 * Mag)
            ' A rupture under 2.5% of the focal distance returns RFoc unchanged.
            If R0 / RFoc < 0.025 Then Return RFoc

            RuptVB = Sitio - Centroide
            ' The centre relative to itself is the zero vector, so the rotated centre serves as
            ' the local origin.
            ProyCentro = Centroide - Centroide
            Sitiorota = RuptVB.Rota(e1, e2, e3)
            Centrorota = ProyCentro.Rota(e1, e2, e3)

            DistLeft = System.Math.Sqrt((Sitiorota.x - Centrorota.x) ^ 2 + (Sitiorota.y - Centrorota.y) ^ 2)

            If DistLeft <= R0 Then

                Return System.Math.Abs(Sitiorota.z)
            Else
                ' Example, taking the rotated centre as the origin: site (5,0,3) and R0 = 2 give
                ' rim points (2,0,0) and (−2,0,0) at distances about 4.24 and 7.62, so 4.24 is
                ' returned.
                Factor1 = R0 / DistLeft
                Factor2 = -Factor1
                Proy1 = (Sitiorota - Centrorota) * Factor1 + Centrorota
                Proy2 = (Sitiorota - Centrorota) * Factor2 + Centrorota
                Proy1.z = 0
                Proy2.z = 0

                DistRight = (Proy1 - Sitiorota).Magnitud
                DistLeft = (Proy2 - Sitiorota).Magnitud

                Return System.Math.Min(DistLeft, DistRight)
            End If

        End Function
        '----------------------------------------------------------------------
        Public Function RrupLine(ByVal Sitio As PointType, ByVal Mag As Double, ByVal K3 As Double, ByVal K4 As Double, ByVal CalculaJB As Boolean) As Double

            ' Places a rupture piece of length R0 = K3·exp(K4·M) centred on the midpoint between
            ' e1 and e2, and returns the distance from the site (relative to the centre) to that
            ' piece. With CalculaJB the piece is moved to the site's depth so the distance is
            ' horizontal.
            Dim Proy As PointType = New PointType
            Dim P90_10 As PointType = New PointType
            Dim P10_90 As PointType = New PointType
            Dim Sitio_Vec As PointType = New PointType
            Dim Proy2 As PointType = New PointType
            Dim TotalLength As Double
            Dim R0 As Double
            Dim Factor As Double
            Dim Factor1 As Double
            Dim Factor2 As Double

            R0 = K3 * System.Math.Exp(K4 * Mag)
            If REpi <= 0 Then 'Sitio coincidente con Fuente
                Return 0.01
            ElseIf R0 / REpi < 0.025 Then
                Return REpi
            End If
            Proy = e2 - e1
            TotalLength = Proy.Magnitud
            ' The piece runs between fractions 0.5 ± R0/(2L). Example: L = 100 and R0 = 20 give
            ' 0.4 and 0.6; when R0 exceeds L the ends fall outside the e1–e2 span.
            Factor = R0 / 2 / TotalLength
            Factor1 = 0.5 + Factor
            Factor2 = 0.5 - Factor
            P90_10 = Proy * Factor1 + e1
            P10_90 = Proy * Factor2 + e1
            If CalculaJB Then
                P90_10.z = Sitio.z
                P10_90.z = Sitio.z
            End If
            Sitio_Vec = Sitio - Centroide
            Return Sitio_Vec.MinDistToSegment(New Segmento(P90_10, P10_90), Proy2)

        End Function
        '----------------------------------------------------------------------
        Public Function SacaProf(ByVal Sitio As PointType) As Double
            ' Vertical separation between focus and site, passed to the attenuation model as the
            ' depth argument.
            Return System.Math.Abs(Centroide.z - Sitio.z)
        End Function
        '----------------------------------------------------------------------
        Public Sub SetPeso(ByVal newPeso As Double)
            mvarPeso = newPeso
        End Sub
        '----------------------------------------------------------------------

    End Class 'end of class focos
    '----------------------------------------------------------------------

    <CLSCompliant(True)> Public Class DatoCiudad

        ''' <summary>
        ''' Site record with read-only name fields, built only through its constructors.
        ''' </summary>
        Private mvarPosicion As PointType = New PointType
        Private mvarCiudad As String
        Private mvarEstado As String

        Public ReadOnly Property Ciudad() As String
            Get
                Ciudad = mvarCiudad
            End Get
        End Property

        Public ReadOnly Property Estado() As String
            Get
                Estado = mvarEstado
            End Get
        End Property

        Public ReadOnly Property Posicion() As PointType
            Get
                Posicion = mvarPosicion
            End Get
        End Property

        Public Sub New()
            mvarPosicion = New PointType
            mvarPosicion = New PointType
            mvarCiudad = ""
            mvarEstado = ""
        End Sub

        Public Sub New(ByVal newPosicion As PointType, ByVal newCiudad As String, ByVal newEstado As String)
            mvarPosicion = New PointType
            mvarPosicion = New PointType(newPosicion)
            mvarCiudad = newCiudad
            mvarEstado = newEstado
        End Sub

        ''' <summary>
        ''' Copy constructor: the position is copied into a new PointType through IgualaCon,
        ''' together with both names.
        ''' </summary>
        Public Sub New(ByVal newCiudad As DatoCiudad)
            mvarPosicion = New PointType
            mvarPosicion.IgualaCon(newCiudad.mvarPosicion)
            mvarCiudad = newCiudad.mvarCiudad
            mvarEstado = newCiudad.mvarEstado
        End Sub

    End Class 'end of dato Ciudad
    '----------------------------------------------------------------------
    <CLSCompliant(True)> Public Structure EscenarioSismico
        '----------------------------------------------------------------------
        '                        Información del foco principal
        '----------------------------------------------------------------------
        Public Nombre As String
        ''' <summary>
        ''' Index of the source the scenario belongs to.
        ''' </summary>
        Public RegionOrigen As Integer
        Public FrecuenciaAnual As Double
        Public Magnitud As Double
        Public Foco As ParamJB
        ''' <summary>
        ''' Not set by Initialize, so it stays Nothing until assigned.
        ''' </summary>
        Public RegTri As RegionSismo
        Public Active As Boolean
        '----------------------------------------------------------------------
        Public Sub Initialize()
            ' Structures start with Nothing in their reference fields, so Initialize must run
            ' before Foco is used; new scenarios start active.
            Nombre = ""
            RegionOrigen = 0
            FrecuenciaAnual = 0
            Magnitud = 0
            Foco = New ParamJB()
            Active = True
        End Sub


    End Structure ' Focos
    '----------------------------------------------------------------------

    <CLSCompliant(True)> Public Structure HazardResults
        '----------------------------------------------------------------------
        '                   Resultados del cálculo
        '----------------------------------------------------------------------
        Public AnuEsp(,,) As Double     ' Nivel de intensidad, tiempo, epsilon (0 std)
        ''' <summary>
        ''' AnuEsp and AnuVar hold rates already multiplied by Lambda0 in GetPoissonRates; AnuVar
        ''' has no epsilon dimension.
        ''' </summary>
        Public AnuVar(,) As Double      ' Nivel de intensidad, tiempo 
        ''' <summary>
        ''' Filled only when disaggregation is requested, with magnitude bins from MallaCalculo's
        ''' latitude axis and distance bins from its longitude axis.
        ''' </summary>
        Public Desagrega(,,,) As Double ' Tiempo, Magnitud, Distancia, Nivel de intensidad
        ''' <summary>
        ''' The four SisMax arrays are indexed (epsilon, ordinate) and are not written by
        ''' GetPoissonRates.
        ''' </summary>
        Public SisMaxAce(,) As Double   ' Aceleración
        Public SisMaxMag(,) As Double   ' Magnitud
        Public SisMaxDis(,) As Double   ' Distancia
        Public SisMaxSrc(,) As Double   ' Fuente

        ''' <summary>
        ''' Arguments are upper bounds, so every dimension runs from 0 to the given value and index
        ''' 0 is left at zero by the 1-based loops.
        ''' </summary>
        Public Sub New(ByVal Na As Integer, ByVal Nt As Integer, ByVal Neps As Integer, ByVal NMDes As Integer, ByVal NrDes As Integer)
            AnuEsp = New Double(Na, Nt, Neps) {}
            AnuVar = New Double(Na, Nt) {}
            Desagrega = New Double(Nt, NMDes, NrDes, Na) {}
            SisMaxAce = New Double(Neps, Nt) {}
            SisMaxMag = New Double(Neps, Nt) {}
            SisMaxDis = New Double(Neps, Nt) {}
            SisMaxSrc = New Double(Neps, Nt) {}
        End Sub

    End Structure ' resultados del cálculo

    '----------------------------------------------------------------------

    <System.CLSCompliant(True)>
    Public Structure SismicidadPoisson
        '----------------------------------------------------------------------
        Public Lambda0 As Double        ' Tasa de ocurrencia para M >= M0
        ''' <summary>
        ''' Decay rate of the exponential magnitude distribution used by Lambda and MomentRate.
        ''' </summary>
        Public EBeta As Double          ' Media de beta
        Public cBeta As Double          ' Coeficiente de variación
        ''' <summary>
        ''' Also serves as the upper magnitude at which Lambda reaches zero and as the upper limit
        ''' of the MomentRate integral.
        ''' </summary>
        Public Emu As Double            ' Media de mu
        Public sMu As Double            ' Dispersión de mu
        Public M0 As Double             ' Umbral del catálogo
        Public M1 As Double             ' Magnitud mínima esperada
        Public M2 As Double             ' Magnitud máxima esperada
        '----------------------------------------------------------------------
        Public Function Lambda(ByVal mag As Double) As Double
            '----------------------------------------------------------------------
            Dim a As Double, b As Double, c As Double
            '----------------------------------------------------------------------
            a = System.Math.Exp(-EBeta * Emu)
            ' Cumulative rate of magnitudes ≥ mag for an exponential distribution truncated
            ' between M0 and Emu: Lambda0 at M0 and 0 at Emu. Example: EBeta = 2, M0 = 4, Emu = 8
            ' give Lambda(6) ≈ 0.018·Lambda0.
            b = System.Math.Exp(-EBeta * M0)
            c = System.Math.Exp(-EBeta * mag)
            Return Lambda0 * (c - a) / (b - a)
            '----------------------------------------------------------------------
        End Function
        '-----------------------------------------------------------------------------
        Public Sub Iguala(ByVal old As SismicidadPoisson)
            '-----------------------------------------------------------------------------
            Lambda0 = old.Lambda0
            EBeta = old.EBeta
            cBeta = old.cBeta
            Emu = old.Emu
            sMu = old.sMu
            M0 = old.M0
            M1 = old.M1
            M2 = old.M2
            '-----------------------------------------------------------------------------
        End Sub
        '----------------------------------------------------------------------
        Public Function Valida(ByRef List1 As ListBox, ByVal K As Integer) As Integer
            '-----------------------------------------------------------------------------
            'Checa si todos los parámetros de la Sismicidad Truncada están bien
            '----------------------------------------------------------------------
            Dim I As Integer
            ' Counts passed checks, at most 5, and adds a message for each failure to List1.
            Dim S As String
            Valida = 0

            '----------------------------------------------------------------------
            If Lambda0 <= 0 Then
                S = "The Lambda(0) value can´t be less or equal than zero, in source number " & K
                List1.Items.Add(S)
                I = 0
            Else
                I = 1
            End If
            Valida = Valida + I

            '----------------------------------------------------------------------
            If EBeta <= 0 Then
                S = "The beta value can´t be less or equal to zero, in source number " & K
                List1.Items.Add(S)
                I = 0
            Else
                I = 1
            End If
            Valida = Valida + I

            '----------------------------------------------------------------------
            If cBeta < 0 Then
                S = "The coeficient of variation of beta can´t be less than zero, in source number " & K
                List1.Items.Add(S)
                I = 0
            Else
                I = 1
            End If
            Valida = Valida + I

            '----------------------------------------------------------------------
            If M0 >= Emu Then
                S = "The threshold magnitude can´t be grater or equal than the maximum magnitude, in source number " & K
                List1.Items.Add(S)
                I = 0
            Else
                I = 1
            End If
            Valida = Valida + I

            '----------------------------------------------------------------------
            '       M1 es el límite inferior de Mu
            '       M2 es el límite superior de Mu
            '----------------------------------------------------------------------
            Dim Mmax As Double = Emu + 4.859 * sMu

            ' Emu + 4.859·sMu is the highest point the Mu table in SacaConcentracionesMu can
            ' produce, so an M1 above it would exclude every point.
            If Mmax < M1 Or M1 > M2 Then
                S = "The maximum observed magnitude is too large compared to the expected maximum magnitude or the lower limit of Mu is greater than it's upper limit" & "in source number " & K
                List1.Items.Add(S)
                I = 0
            Else
                I = 1
            End If
            Valida = Valida + I
        End Function
        '----------------------------------------------------------------------
        Public ReadOnly Property MomentRate() As Double
            Get
                '------------------------------------------------------------------
                Dim K1 As Double

                ' Integrates CteC·exp(CteD·M) against −dLambda/dM from M0 to Emu. K1 is
                ' CteC·Lambda0·EBeta divided by the normalizing difference of exponentials.
                MomentRate = 0
                K1 = RegionSismo.CteC * Lambda0 * EBeta / (System.Math.Exp(-EBeta * M0) - System.Math.Exp(-EBeta * Emu))
                If EBeta <> RegionSismo.CteD Then
                    ' Closed form of ∫exp((CteD − EBeta)·M) dM between M0 and Emu.
                    MomentRate = K1 / (EBeta - RegionSismo.CteD) * (System.Math.Exp((-EBeta + RegionSismo.CteD) * M0) - System.Math.Exp((-EBeta + RegionSismo.CteD) * Emu))
                Else
                    ' When EBeta equals CteD the integrand is constant, so the integral is K1
                    ' times the width Emu − M0.
                    MomentRate = K1 * (Emu - M0)

                End If
            End Get
        End Property
        '----------------------------------------------------------------------
    End Structure  ' EstruSismPois
    '----------------------------------------------------------------------
    <System.CLSCompliant(True)>
    Public Structure SismicidadCaracteristica
        '----------------------------------------------------------------------
        Public EMt As Double            'Media del tiempo de recurrencia 
        ''' <summary>
        ''' Dispersion of the characteristic magnitude around EMag, used by Lambda and MomentRate.
        ''' </summary>
        Public sMt As Double            'Desviación estándar de la magnitud del temblor característico
        Public T0 As Double             'Tiempo transcurrido desde la última ocurrencia
        ''' <summary>
        ''' D and F give the expected characteristic magnitude D + F·ln(T0) in EMag.
        ''' </summary>
        Public D As Double              'Constante que desplaza la recta hacia arriba o abajo
        Public F As Double              'Constante que endereza la recta
        Public M0 As Double             'Menor magnitud pertinente
        Public Mu As Double             'Magnitud máxima que puede ocurrir
        '----------------------------------------------------------------------
        Public Sub Iguala(ByVal old As SismicidadCaracteristica)
            '----------------------------------------------------------------------
            EMt = old.EMt
            sMt = old.sMt
            T0 = old.T0
            D = old.D
            F = old.F
            M0 = old.M0
            Mu = old.Mu
            '----------------------------------------------------------------------
        End Sub
        '----------------------------------------------------------------------
        Public Function Lambda(ByVal Mag As Double) As Double
            '----------------------------------------------------------------------
            Dim Dt As New VariableAleatoria(1)

            ' Builds a variable from EMag, sMt and the bounds M0 and Mu; the exceedance
            ' probability of Mag divided by the mean recurrence time EMt gives the rate.
            Dt.Llena(EMag, sMt, M0, Mu, 0, 1, True)
            Return Dt.ProbEx(Mag) / EMt
        End Function

        '----------------------------------------------------------------------
        Public Function Valida(ByRef List1 As ListBox, ByVal K As Integer) As Integer
            '----------------------------------------------------------------------
            'Para revisar que los parámetros de la sismicidad CARACTERISTICA estén bien
            '----------------------------------------------------------------------
            Dim S As String
            ' Counts passed checks, at most 5, adding a message for each failure.
            Dim I As Integer

            Valida = 0
            '----------------------------------------------------------------------
            If EMt <= 0 Then
                S = "The median value of the time between characteristic earthquakes, can´t be less or equal to zero, in source number " & K
                List1.Items.Add(S)
                I = 0
            Else
                I = 1
            End If
            Valida = Valida + I

            '----------------------------------------------------------------------
            If T0 <= 0 Then
                S = "The time elapsed since the last ocurrence of a characteristic earthquake, can´t be less or equal to zero, in source number " & K
                List1.Items.Add(S)
                I = 0
            Else
                I = 1
            End If
            Valida = Valida + I
            '----------------------------------------------------------------------
            If sMt <= 0 Then
                S = "Standard deviation of the magnitude of a characteristic earthquake can´t be less or equal to zero, in source number " & K
                List1.Items.Add(S)
                I = 0
            Else
                I = 1
            End If
            Valida = Valida + I
            '----------------------------------------------------------------------
            If M0 >= Mu Then
                S = "Minimum possible magnitude of a CE can´t be grater or equal than maximum magnitude, of the CE in source number " & K
                List1.Items.Add(S)
                I = 0
            Else
                I = 1
            End If
            Valida = Valida + I

            Dim Mmediaactualizada As Double
            ' Recomputes EMag without calling it, falling back to D when T0 is 0 instead of taking
            ' a log of zero.
            If T0 <> 0 Then
                Mmediaactualizada = D + F * System.Math.Log(T0)
            Else
                Mmediaactualizada = D

            End If

            If Mmediaactualizada > Mu Or Mmediaactualizada < M0 Then
                S = "Expected magnitude of the Characteristic Earthquake must be between M0 and Mu in source number " & K
                List1.Items.Add(S)
                I = 0
            Else
                I = 1
            End If
            Valida = Valida + I

        End Function
        '----------------------------------------------------------------------
        Public ReadOnly Property EMag() As Double
            Get
                ' ln(T0) makes this −Infinity for T0 = 0 and NaN for negative T0, which Valida
                ' reports. Example: D = 7, F = 0.1, T0 = 50 give about 7.39.
                Return D + F * System.Math.Log(T0)
            End Get
        End Property

        Public ReadOnly Property MomentRate() As Double
            Get
                ' M trunc
                Dim mgauss As New VariableAleatoria(1)
                ' Integrates CteC·exp(CteD·M) over the characteristic magnitudes between M0 and
                ' Mu, divided by EMt and by the probability mass in that range.
                Dim rgauss As Double
                Dim K1 As Double
                Dim Rama2 As Double
                Dim mgausscorr As New VariableAleatoria(1)

                mgauss.Central = EMag
                mgauss.Dispersion = sMt

                ' K1 spreads the rate 1/EMt over the probability between M0 and Mu, so magnitudes
                ' outside the bounds add nothing.
                K1 = 1 / EMt / (mgauss.ProbNoEx(Mu) - mgauss.ProbNoEx(M0))
                ' Completing the square: exp(CteD·M) times a Gaussian of mean m and dispersion σ
                ' equals a Gaussian of mean m + CteD·σ², times exp(((m + CteD·σ²)² − m²)/(2σ²)).
                Rama2 = mgauss.Central + RegionSismo.CteD * (sMt ^ 2)
                mgausscorr.Central = Rama2
                mgausscorr.Dispersion = mgauss.Dispersion
                ' The exponential factor comes from the square above, and the mass of the shifted
                ' variable between M0 and Mu finishes the integral.
                rgauss = K1 * RegionSismo.CteC * System.Math.Exp(((Rama2 ^ 2) - (mgauss.Central ^ 2)) / 2 / mgauss.Dispersion ^ 2) * (mgausscorr.ProbNoEx(Mu) - mgausscorr.ProbNoEx(M0))
                Return rgauss

            End Get
        End Property

        '----------------------------------------------------------------------
    End Structure

    '------------------------------------------------------------------------------

End Module
