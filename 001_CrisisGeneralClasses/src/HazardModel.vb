' Holds the complete input of a seismic hazard run: the source regions, spectral ordinates,
' attenuation models, site grid, map, city list, limits and output flags. SetDataFile names the
' data file, LeeDatos parses it and fills the arrays through AddOspec, AddAttMod and AddRegion,
' and ValidarDatos then checks the loaded data, writing messages into a ListBox. The Genera*
' functions turn every active region into earthquake scenarios, each with a focus, a magnitude and
' an annual frequency, and CalculaMallaDesagregacion builds a distance–magnitude grid from the
' regions' magnitude ranges. Reg, Ospec and AttMod are indexed from 1 with slot 0 unused, so their
' counts are read from UBound.
Imports System.Math
Imports System.Windows.Forms
Imports Crisis.Geometry
Imports Crisis.Attenuation
Imports Crisis.Attenuation.Attenuation
Imports WELTEZO.FileTypes
Imports WELTEZO.RandomFunctions
Imports Crisis.GeneralFunctions
Imports Crisis.GeneralFunctions.Enumerations
Imports Crisis.GeneralClasses.Clases

''' <summary>
''' Every loop over Reg, Ospec or AttMod in this class runs from 1 to Nreg, NT or Nmod. Element 0 of
''' each array is never filled, so an array ReDim'd to n holds exactly n items.
''' </summary>
Public Class HazardModel

    ' ModMax= Numero máximo de atenuaciones
    ' NtMax = Numero máximo de destinos
    ' NReGMax = Número máximo de regiones
    Public Shared MODMAX As Short = 50
    ''' <summary>
    ''' These limits are shared by all instances. LeeDatos rejects a file whose declared counts
    ''' exceed them before reading any data, and ValidarDatos reports the same overflows for data
    ''' changed after loading.
    ''' </summary>
    Public Shared NTMAX As Short = 40
    Public Shared NREGMAX As Short = 400
    Public Shared NMAXDIST As Integer = 4
    Public Shared NM As Integer = 9
    ''' <summary>
    ''' NrDes and NmDes are the point counts along distance and magnitude in the grid built by
    ''' CalculaMallaDesagregacion. That method divides by each count minus one, so each needs to be
    ''' at least 2.
    ''' </summary>
    Public Shared NrDes As Integer = 20
    Public Shared NmDes As Integer = 20
    ''' <summary>
    ''' This field is set only through SetTitGen. ValidarDatos treats "" or a single space as a
    ''' missing title.
    ''' </summary>
    Private mvarTITGEN As String = ""
    Public Reg() As RegionSismo
    Public Ospec() As Ordenadas
    Public AttMod() As ModeloAtenuacion
    ''' <summary>
    ''' Slot 0 keeps its 0. LeeDatos overwrites slots 1 to 5 from the threshold line, so the values
    ''' shown here hold only until a file is read.
    ''' </summary>
    Public TR() As Double = {0, 50, 100, 500, 1000, 2500}
    ''' <summary>
    ''' FACT_MIN, DIST_MIN and RMAX are read from the threshold line in that order. RMAX also sets
    ''' the upper distance of the disaggregation grid, and ValidarDatos rejects a value of 0.
    ''' </summary>
    Public FACT_MIN As Double = 5
    Public DIST_MIN As Double = 11
    Public RMAX As Double = 500
    ''' <summary>
    ''' Stays Rjb when the threshold line carries fewer than nine values.
    ''' </summary>
    Public DIST_DES As TipoDistancia = TipoDistancia.Rjb
    Public MAPA As New Mapita
    Public MALLA As New MallaCalculo
    Public COORDCIUD As New Lista
    ''' <summary>
    ''' These output flags come from the second line of the data file. FILEDES, FILESMX and FILEEPS
    ''' are optional there and are reset to 0 when absent.
    ''' </summary>
    Public FILEGRA As Short = 1
    Public FILEEPS As Short = 0
    Public FILEMAP As Short = 1
    Public FILEFUE As Short = 0
    Public FILERES As Short = 1
    Public FILEDES As Short = 0
    Public FILESMX As Short = 0

    Private mvarBatchFile As String = ""
    Private mvarSFILE As String = ""
    ''' <summary>
    ''' The three name parts are derived from the data file path by SetDataFile and cleared when
    ''' that path is empty.
    ''' </summary>
    Public NomSinPath As String = ""
    Public NomSinExt As String = ""
    Public NomSinPathNiExt As String = ""

    ''' <summary>
    ''' Written only by SetBatchFile. Nothing else in this class reads it.
    ''' </summary>
    Public ReadOnly Property BatchFile() As String
        Get
            Return mvarBatchFile
        End Get
    End Property


    ''' <summary>
    ''' The path that LeeDatos opens. It is set through SetDataFile, which also refreshes the
    ''' derived name fields.
    ''' </summary>
    Public ReadOnly Property SFILE() As String
        Get
            Return mvarSFILE
        End Get
    End Property


    Public ReadOnly Property TitGen() As String
        Get
            Return mvarTITGEN
        End Get
    End Property


    ' Devuelve el numero de regiones sismologicas características
    Public ReadOnly Property NumRegCaract() As Integer
        Get
            Dim nr As Integer
            Dim i As Integer

            ' Counts regions whose Model is Caracteristico, whether active or not. With no regions
            ' the loop does not run and 0 is returned.
            nr = 0
            For i = 1 To Nreg
                If (Reg(i).Model = TipoProceso.Caracteristico) Then
                    nr = nr + 1
                End If
            Next i
            Return nr

        End Get
    End Property


    ' Devuelve el numero de regiones sismologicas de Poisson
    Public ReadOnly Property NumRegPoisson() As Integer
        Get
            Dim nr As Integer
            Dim i As Integer

            ' Counts regions whose Model is Poisson. LeeDatos assigns only Poisson or
            ' Caracteristico, so for loaded data this count plus NumRegCaract equals Nreg.
            nr = 0
            For i = 1 To Nreg
                If (Reg(i).Model = TipoProceso.Poisson) Then
                    nr = nr + 1
                End If
            Next i
            Return nr

        End Get

    End Property


    ' Devuelve NMOD El número de modelos de atenuación
    Public ReadOnly Property Nmod() As Integer
        Get
            ' Nothing means no model has been added yet. Otherwise the upper bound is the count
            ' because slot 0 is unused: an array ReDim'd to 3 holds models 1 to 3.
            If AttMod Is Nothing Then Return 0
            Return UBound(AttMod)
        End Get
    End Property


    ' Devuelve Nreg el número de regiones sismologicas
    Public ReadOnly Property Nreg() As Short
        Get
            ' Returns the same upper-bound count as Nmod, but typed Short, for the Reg array.
            If Reg Is Nothing Then Return 0
            Return UBound(Reg)
        End Get
    End Property

    ' Devuelve NT el número de ordenadas
    Public ReadOnly Property NT() As Integer
        Get
            ' Nothing gives 0 ordinates, and ValidarDatos reports that as an error.
            If Ospec Is Nothing Then Return 0
            Return UBound(Ospec)
        End Get
    End Property

    ''' <summary>
    ''' Removes one region by copying each later region's contents one slot down with Iguala, then
    ''' trimming the array. Example: with five regions, deleting 2 copies 3 into 2, 4 into 3 and 5
    ''' into 4, then ReDims to 4. An index above Nreg leaves the array unchanged.
    ''' </summary>
    Public Sub DeleteRegion(ByVal index As Integer)

        Dim xnreg As Short
        Dim i As Integer

        xnreg = Nreg
        If index > xnreg Then

            Exit Sub
        End If

        For i = index To xnreg - 1
            Reg(i).Iguala(Reg(i + 1))
        Next i

        ' After the shift the last slot duplicates its predecessor, so dropping it leaves each
        ' region once.
        ReDim Preserve Reg(xnreg - 1)

    End Sub


    ''' <summary>
    ''' Grows Reg by one slot. It stores a new RegionSismo, sized from the argument's vertex and
    ''' special-polygon counts and filled with Iguala, rather than the argument reference itself.
    ''' </summary>
    Public Sub AddRegion(ByVal newRegion As RegionSismo)
        Dim xnreg As Integer = Nreg
        ReDim Preserve Reg(xnreg + 1)
        Reg(xnreg + 1) = New RegionSismo(newRegion.Vertices.Nver, newRegion.Npolate)
        Reg(xnreg + 1).Iguala(newRegion)
    End Sub

    ''' <summary>
    ''' Appends one ordinate at position NT + 1, filling the new slot with Iguala from the argument.
    ''' </summary>
    Public Sub AddOspec(ByVal newOspec As Ordenadas)

        Dim xnt As Integer = NT
        ReDim Preserve Ospec(xnt + 1)
        Ospec(xnt + 1).Iguala(newOspec)

    End Sub

    ''' <summary>
    ''' Appends the model at position Nmod + 1, so Nmod rises by one after each call.
    ''' </summary>
    Public Sub AddAttMod(ByVal newAttmod As ModeloAtenuacion)

        Dim xnmod As Integer

        xnmod = Nmod
        ReDim Preserve AttMod(xnmod + 1)
        AttMod(xnmod + 1) = newAttmod

    End Sub

    ''' <summary>
    ''' Only indexes 1 to Nmod are accepted. Slot 0 and anything beyond the count throw
    ''' IndexOutOfRangeException instead of growing the array.
    ''' </summary>
    Public Sub SetAttMod(ByVal index As Integer, ByVal newAttmod As ModeloAtenuacion)

        If index < 1 Or index > Nmod Then
            Throw New IndexOutOfRangeException
        End If
        AttMod(index) = newAttmod

    End Sub

    ''' <summary>
    ''' Shifts later models down by one slot and trims the last one. With four models, deleting 2
    ''' leaves the former models 1, 3 and 4 at positions 1 to 3. An index above Nmod is ignored.
    ''' </summary>
    Public Sub DeleteAttMod(ByVal index As Integer)
        Dim xnmod As Integer
        Dim i As Integer

        xnmod = Nmod
        If index > xnmod Then

            Exit Sub
        End If

        For i = index To xnmod - 1
            AttMod(i) = AttMod(i + 1)
        Next i

        ReDim Preserve AttMod(xnmod - 1)

    End Sub

    Public Sub SetDataFile(ByVal DataFile As String)
        mvarSFILE = DataFile
        Dim lenDatFile As Integer = Len(mvarSFILE)
        ' An empty path clears all derived names and stops, so no path function runs on an empty
        ' string.
        If lenDatFile = 0 Then
            NomSinPath = ""
            NomSinExt = ""
            NomSinPathNiExt = ""
            Exit Sub
        End If
        ' For "runs\demo.dat", NomSinPath becomes "demo.dat" and NomSinPathNiExt becomes "demo".
        ' NomSinExt is whatever QuitaExtension returns for the full path.
        NomSinExt = Crisis.GeneralFunctions.Text.QuitaExtension(mvarSFILE)
        NomSinPath = IO.Path.GetFileName(mvarSFILE)
        NomSinPathNiExt = IO.Path.GetFileNameWithoutExtension(NomSinPath)
    End Sub

    ''' <summary>
    ''' Sets the run title that TitGen returns and that ValidarDatos checks for blanks.
    ''' </summary>
    Public Sub SetTitGen(ByVal Title As String)
        mvarTITGEN = Title
    End Sub

    ''' <summary>
    ''' Sets the value that the read-only BatchFile property returns.
    ''' </summary>
    Public Sub SetBatchFile(ByVal ArchivoBatch As String)
        mvarBatchFile = ArchivoBatch
    End Sub


    ' Obtiene los Focos y Escenarios de cada region suponiendo;  Area sismogenética o dorsal
    ' y magnitud doble de la Amenzante
    Function GeneraEscenariosAntiguo(ByVal Mmin As Double) As EscenarioSismico()
        ' Builds one scenario per focus and magnitude for every active region. It uses four
        ' magnitudes evenly spread from the larger of the region minimum and Mmin up to the
        ' region's upper magnitude, and foci from SubRecursiva.ObtieneFocos. Each annual frequency
        ' is the magnitude's rate share times the focus weight over the region area. Scenarios
        ' from all regions go into one array whose slot 0 stays unused. Inactive regions, and
        ' regions whose raised minimum reaches the upper magnitude, add nothing.
        Dim i, j, k, n, ic, nmagcal As Integer
        Dim ml, m0, m1, m2, cBeta, beta, alfa As Double  ' Parámetros magnitud
        Dim media, sigma As Double                     '.. Magintud
        Dim mui, sigm As Double
        Dim nf As Integer ' Número de focos
        Dim contfoc As Integer  ' Contador de focos
        Dim nesc As Integer  ' Número de escenarios
        Dim contesc As Integer ' Contador de escenarios
        Dim delta, deltaae As Double
        Dim magc(), frecmag() As Double
        Dim pesomag() As Double
        Dim m, m3, m4 As Double
        Dim tri(4) As Triangulo
        Dim auxescenario() As EscenarioSismico = New EscenarioSismico(0) {}
        Dim PuntoaRef, PuntoNorm As New PointType
        Dim ssub As New SubRecursiva
        Dim peso As Double
        Dim taj As Double
        Dim nfoc As Integer
        Dim lambad, Lamb, FrDes As Double


        ' Numero de magnitudes para llevar a cabo los cálculos
        nmagcal = 4

        ' These arrays are sized nmagcal + 1 and used from index 1. They are reused by every
        ' region, which overwrites them.
        ReDim magc(nmagcal), pesomag(nmagcal), frecmag(nmagcal)
        contesc = 0
        contfoc = 0
        For ic = 1 To Nreg
            If Reg(ic).Model = TipoProceso.Poisson Then
                ' For a Poisson region the frequency factor Lamb is Lambda0 times EBeta, and beta
                ' drives the exponential decay below.
                ml = Reg(ic).DatPoiss.Lambda0
                m0 = Reg(ic).DatPoiss.M0
                m2 = Reg(ic).DatPoiss.Emu
                beta = Reg(ic).DatPoiss.EBeta
                Lamb = ml * beta
            Else
                ' For a characteristic region, the rate is 1/EMt and cBeta = D + F·log10(T0) is
                ' the centre of a normal distribution with spread sMt. Lamb divides that rate by
                ' the normal probability between M0 and Mu, then by sigma, a square root and 2.
                ml = 1 / Reg(ic).DatCarac.EMt
                m1 = Reg(ic).DatCarac.M0
                m2 = Reg(ic).DatCarac.Mu
                cBeta = Reg(ic).DatCarac.D + Reg(ic).DatCarac.F * Log10(Reg(ic).DatCarac.T0)
                sigma = Reg(ic).DatCarac.sMt
                Lamb = ml / (VariableAleatoria.FNorAc((m2 - cBeta) / sigma) - VariableAleatoria.FNorAc((m1 - cBeta) / sigma)) / sigma / Sqrt(6.283185308) / 2
                m0 = m1
            End If
            ' Raises the lower magnitude to the caller's minimum. A region with M0 = 4.0 and Mmin
            ' = 5.0 starts at 5.0. If this reaches m2, the region is skipped by the test below.
            m0 = System.Math.Max(m0, Mmin)
            If Reg(ic).Activa And m0 < m2 Then
                ' Si el modelo es Cararcterístico
                '   la M0 (Magnitud minima) es la Magnitud mínima del modelo caracterísntico
                ' Construye vector de magnitudes para Pasar la Recursiva
                deltaae = (m2 - m0) / (nmagcal - 1)
                ' The spacing is (m2 − m0)/3 for four magnitudes, so both ends are included: m0 =
                ' 5 and m2 = 8 give 5, 6, 7 and 8.
                For n = 1 To nmagcal
                    magc(n) = m0 + (n - 1) * deltaae
                Next n

                ' OJO CALCULO DE FRECUENCIAS ANUALES
                If Reg(ic).Model = TipoProceso.Poisson Then
                    ' The end magnitudes use one spacing as their width, and interior magnitudes
                    ' use m4 − m, which spans two spacings. With 5, 6, 7, 8: frecmag(1) =
                    ' 1·Lamb·e^(−5β), frecmag(2) = 2·Lamb·e^(−6β), frecmag(4) = 1·Lamb·e^(−8β).
                    m = magc(1)
                    m3 = magc(2)
                    deltaae = m3 - m
                    frecmag(1) = deltaae * Lamb * Exp(-beta * m)
                    m = magc(nmagcal - 1)
                    m3 = magc(nmagcal)
                    deltaae = m3 - m
                    frecmag(nmagcal) = deltaae * Lamb * Exp(-beta * m3)
                    For n = 2 To nmagcal - 1
                        m = magc(n - 1)
                        m3 = magc(n)
                        m4 = magc(n + 1)
                        deltaae = m4 - m
                        frecmag(n) = deltaae * Lamb * Exp(-beta * m3)
                    Next n
                Else
                    ' Uses the same widths as the Poisson case, but replaces the exponential with
                    ' the normal kernel exp(−taj²/2). Here taj = (m − cBeta)/sigma, so a magnitude
                    ' equal to cBeta gets a factor of 1.
                    m = magc(1)
                    m3 = magc(2)
                    deltaae = m3 - m
                    taj = (m - cBeta) / sigma
                    frecmag(1) = deltaae * Lamb * Exp(-0.5 * taj * taj)
                    m = magc(nmagcal - 1)
                    m3 = magc(nmagcal)
                    deltaae = m3 - m
                    taj = (m3 - cBeta) / sigma
                    frecmag(nmagcal) = deltaae * Lamb * Exp(-0.5 * taj * taj)
                    For n = 2 To nmagcal - 1
                        m = magc(n - 1)
                        m3 = magc(n)
                        m4 = magc(n + 1)
                        deltaae = m4 - m
                        taj = (m3 - cBeta) / sigma
                        frecmag(n) = deltaae * Lamb * Exp(-0.5 * taj * taj)
                    Next n
                End If
                '   ----------------------------------------------------------------------

                deltaae = (m2 - m0) / (nmagcal - 1)
                For n = 1 To nmagcal
                    m = m0 + (n - 1) * deltaae
                    Select Case n
                        Case 1, nmagcal
                            pesomag(n) = (deltaae * Lamb * Exp(-(m - m0) * beta)) / 2
                        Case Else
                            pesomag(n) = deltaae * Lamb * Exp(-(m - m0) * beta)
                    End Select
                Next n

                ' Triangulamaos Dorsales o Haloes o Colas de Cometa
                Reg(ic).Triangula()
                ' Triangula runs before the foci are taken. The region's first vertex, with its
                ' depth set to 0, is the reference from which KiloNormaliza gives PuntoNorm for
                ' ObtieneFocos.
                PuntoaRef.IgualaCon(Reg(ic).Vertices.Vertice(1))
                PuntoaRef.z = 0
                PuntoNorm = PuntoaRef.KiloNormaliza(Reg(ic).Vertices.Vertice(1))

                ' NumFocos and Focos are read straight after this call, before the next region's
                ' call replaces them.
                ssub.ObtieneFocos(Reg(ic), PuntoNorm, 1.0E+20, 1.0E+20, 75)
                nfoc = ssub.NumFocos
                ' nesc accumulates over regions. ReDim Preserve keeps earlier regions' scenarios
                ' and extends the array for this region's nfoc × 4 entries.
                nesc = nesc + nfoc * nmagcal

                ReDim Preserve auxescenario(nesc)
                k = 0
                ' Each focus receives its weight divided by the region area: a focus weighing 4 in
                ' a region of area 100 gets 0.04 of frecmag(n).
                peso = Reg(ic).Area
                For j = 1 To nfoc
                    For n = 1 To nmagcal
                        k = k + 1
                        ' Slots continue after contesc, the count already filled by earlier
                        ' regions. Names follow the pattern region_SFfocus_M=magnitude, for
                        ' example "ZoneA_SF3_M=6.50".
                        auxescenario(contesc + k).Initialize()
                        auxescenario(contesc + k).Foco = ssub.Focos(j)
                        auxescenario(contesc + k).Magnitud = magc(n)
                        auxescenario(contesc + k).Nombre = Reg(ic).NombreReg & "_SF" & j & "_M=" & Format(magc(n), "0.00")
                        taj = ssub.Focos(j).Peso / peso
                        auxescenario(contesc + k).FrecuenciaAnual = frecmag(n) * taj
                        auxescenario(contesc + k).RegionOrigen = ic
                    Next n
                Next j

                ' contesc must advance by exactly the number just added so the next region starts
                ' at the first free slot.
                contesc = contesc + nfoc * nmagcal
            End If
        Next ic

        Return auxescenario

    End Function

    ''' <summary>
    ''' Builds scenarios from each region's own geometry rather than from SubRecursiva foci.
    ''' Magnitudes are nMagCal bin centres between the region limits, each weighted by
    ''' GetPoissonLambda over its bin. Foci are the four sub-triangles of each triangle for
    ''' ZonaAmplia, the four sub-segments of each segment for ZonaConSismicidadAsociada, or each
    ''' vertex for ZonaPuntual. Each scenario carries a small RegionSismo holding the focus geometry
    ''' for plotting.
    ''' </summary>
    Function GeneraRegionesTriangularesNuevo(ByVal nMagCal As Integer) As EscenarioSismico()
        'Nuevo metodo para generar las regiones triangulares

        ' Generamos un evento en cada magnitud para cada triangulo de cada región sismologica 
        ' de dimensiones 4KmX4Km mirando al sur con el vértice Sur-Occidental a 0 grados latitud
        Dim NumTri, nini, nfin, NumFoc As Integer
        Dim i, j, k As Integer
        Dim Mcmin, Mcmax As Double
        Dim Lamb() As Double
        Dim deltaMag As Double
        Dim Peso() As Double
        Dim PesoFoco() As Double
        Dim PesoCMTi As Double
        Dim ACMTi As Double
        Dim Pesolimite As Double = 1000000000
        Dim vCMT() As Triangulo ' array de los triángulos que constituyen un CMT
        Dim vertice As PointType
        Dim puntosFoco() As PointType
        Dim segmentosFoco() As Segmento
        Dim segmentos() As Segmento
        Dim VectAux() As EscenarioSismico = New EscenarioSismico(0) {}
        Dim Magnitudi As Double
        Dim Trianguloi As Triangulo
        Dim segm As Segmento
        Dim triangulos() As Triangulo
        Dim Areai As Double
        Dim Leng As Double
        Dim NumFoc1, NumFoc2, NumFoc3, NumTriCMT, NumSeg, nesc, ncont As Integer
        Dim Nver As Integer


        ' Para cada región sismológica
        nesc = 0
        ncont = 0
        For j = 1 To Nreg
            ' Triangula runs for every region, including inactive ones, before the activity test.
            Reg(j).Triangula()
            ' S´olo alas regiones activas
            If Reg(j).Model = TipoProceso.Poisson Then
                Mcmin = Reg(j).DatPoiss.M0
                Mcmax = Reg(j).DatPoiss.Emu
            Else
                Mcmin = Reg(j).DatCarac.M0
                Mcmax = Reg(j).DatCarac.Mu
            End If
            If Reg(j).Activa And Mcmin < Mcmax Then
                ' construye vector de magnitudes para Pasar la Recursiva
                ReDim Lamb(nMagCal)

                ' The range is split into nMagCal equal bins and Lamb holds their centres. Mcmin =
                ' 5, Mcmax = 7 and nMagCal = 4 give a width of 0.5 and centres 5.25, 5.75, 6.25
                ' and 6.75.
                deltaMag = (Mcmax - Mcmin) / nMagCal
                Lamb(1) = Mcmin + deltaMag / 2
                For NM = 2 To nMagCal
                    Lamb(NM) = Lamb(NM - 1) + deltaMag
                Next NM
                ReDim Peso(nMagCal)
                For NM = 1 To nMagCal
                    Mcmin = Lamb(NM) - deltaMag / 2
                    Mcmax = Lamb(NM) + deltaMag / 2
                    ' Mcmin and Mcmax are reused as the bin edges, so Peso(1) in the example is
                    ' GetPoissonLambda(5.0, 5.5).
                    Peso(NM) = Reg(j).GetPoissonLambda(Mcmin, Mcmax)
                Next NM

                ' Triangulamos la región Sismotectónica
                ' Para la region en cuestión, sacamos las tres subregiones (Focos) 
                ' de dimensiones 4KmX4Km  por Triangulo según sea Caracteristica o Poisson
                NumTri = 0 : NumTriCMT = 0
                ' The three focus arrays are reset for every region, so only the array of the
                ' current source type holds data.
                ReDim triangulos(0), segmentosFoco(0), puntosFoco(0), PesoFoco(0)
                Areai = Reg(j).Area()
                Select Case Reg(j).TipoFuente
                    Case TipoSource.ZonaAmplia  'Triángulos
                        ' A polygon of n vertices gives n − 2 triangles, each split by DivideEn4
                        ' into four foci weighted by area over region area. Five vertices give 3
                        ' triangles and 12 foci.
                        NumTri = Reg(j).Vertices.Nver - 2
                        ReDim triangulos(NumTri * 4), PesoFoco(NumTri * 4)
                        nini = 0
                        nfin = NumTri
                        For k = 1 To nfin
                            vCMT = Reg(j).Tri(k).DivideEn4()
                            For NumFoc = 1 To 4
                                triangulos(nini + NumFoc) = New Triangulo
                                triangulos(nini + NumFoc).Iguala(vCMT(NumFoc))
                                PesoFoco(nini + NumFoc) = vCMT(NumFoc).Area(True) / Areai
                            Next NumFoc
                            nini = nini + 4
                        Next k
                        NumTriCMT = NumTri * 4
                    Case TipoSource.ZonaConSismicidadAsociada
                        'Segmentos
                        NumTri = Reg(j).Vertices.Nver - 1
                        ' A line source of n vertices gives n − 1 segments, built from vertices 1
                        ' and 2 of Tri(k). Each segment is split into four foci weighted by their
                        ' length over Areai.
                        ReDim segmentosFoco(NumTri * 4), PesoFoco(NumTri * 4)
                        nini = 0
                        nfin = NumTri
                        For k = 1 To nfin
                            segm = New Segmento(Reg(j).Tri(k).Vertice(1), Reg(j).Tri(k).Vertice(2))
                            segmentos = Segmento.DivideEn4(segm)
                            For NumFoc = 1 To 4
                                segmentosFoco(nini + NumFoc).Iguala(segmentos(NumFoc))
                                PesoFoco(nini + NumFoc) = segmentos(NumFoc).Length(True) / Areai
                            Next NumFoc
                            nini = nini + 4
                        Next k
                        NumTriCMT = NumTri * 4
                    Case TipoSource.ZonaPuntual

                        'Puntos
                        NumTri = Reg(j).Vertices.Nver
                        ' Each vertex of a point source is one focus, with weight 1/Areai.
                        ReDim puntosFoco(NumTri), PesoFoco(NumTri)
                        For k = 1 To NumTri
                            puntosFoco(k) = Reg(j).Tri(k).Vertice(1)
                            PesoFoco(k) = 1 / Areai
                        Next k
                        NumTriCMT = NumTri

                End Select

                'Para cada magnitud y foco debemos hacer un triangulo
                nini = UBound(VectAux)
                ReDim Preserve VectAux(nini + NumTriCMT * nMagCal)
                k = 0
                For NumFoc = 1 To NumTriCMT
                    'Hacemos el triángulo
                    For NM = 1 To nMagCal
                        k = k + 1
                        VectAux(nesc + k).Initialize()
                        VectAux(nesc + k).Magnitud = Lamb(NM)
                        VectAux(nesc + k).Nombre = Reg(j).NombreReg & "_SF" & NumFoc & "_M=" & Format(Lamb(NM), "0.00")
                        ' The annual frequency is the bin rate times the focus weight. Scenarios
                        ' are ordered focus-major, so all magnitudes of focus 1 come before focus
                        ' 2.
                        VectAux(nesc + k).FrecuenciaAnual = Peso(NM) * PesoFoco(NumFoc)
                        VectAux(nesc + k).RegionOrigen = j
                        VectAux(nesc + k).Active = True
                        'Para el plotterizado se mete en la región este triángulo
                        VectAux(nesc + k).RegTri = New RegionSismo(3, 0)
                        VectAux(nesc + k).RegTri.Iguala(Reg(j))
                        VectAux(nesc + k).RegTri.Vertices.Clear()
                        ReDim Preserve VectAux(nesc + k).RegTri.Tri(1), VectAux(nesc + k).RegTri.TriKN(1)
                        Select Case Reg(j).TipoFuente
                            Case TipoSource.ZonaAmplia  'Triángulos
                                'Pasamos los vértices del triángulo
                                VectAux(nesc + k).Foco.Centroide = triangulos(NumFoc).Centroide
                                VectAux(nesc + k).RegTri.Vertices.AddVertice(1, triangulos(NumFoc).Vertice(1))
                                VectAux(nesc + k).RegTri.Vertices.AddVertice(2, triangulos(NumFoc).Vertice(2))
                                VectAux(nesc + k).RegTri.Vertices.AddVertice(3, triangulos(NumFoc).Vertice(3))
                            Case TipoSource.ZonaConSismicidadAsociada
                                'Segmentos
                                VectAux(nesc + k).Foco.Centroide = segmentosFoco(NumFoc).Centroide
                                VectAux(nesc + k).RegTri.Vertices.AddVertice(1, segmentosFoco(NumFoc).P1)
                                VectAux(nesc + k).RegTri.Vertices.AddVertice(2, segmentosFoco(NumFoc).P2)
                            Case TipoSource.ZonaPuntual
                                'Puntos 
                                VectAux(nesc + k).Foco.Centroide = puntosFoco(NumFoc)
                                VectAux(nesc + k).RegTri.Vertices.AddVertice(1, puntosFoco(NumFoc))
                        End Select
                        ' Triangulates the one-, two- or three-vertex focus shape just stored, for
                        ' plotting.
                        VectAux(nesc + k).RegTri.Triangula()
                    Next NM
                Next NumFoc
                nesc = nesc + NumTriCMT * nMagCal
            End If
        Next j

        Return VectAux

    End Function
    ''' <summary>
    ''' Builds scenarios for every active region from SubRecursiva foci found with all three limits
    ''' at 1.0E+20, crossed with nmagcal bin-centre magnitudes. Each scenario gets frequency
    ''' GetPoissonLambda(bin) × focus weight and a RegTri holding triangle NumFoc of the region for
    ''' plotting. Results from all regions share one array with slot 0 unused.
    ''' </summary>
    Function GeneraRegionesTriangulares(ByVal nmagcal As Integer) As EscenarioSismico()
        ' Generamos un evento en cada magnitud para cada triangulo de cada región sismologica 
        ' de dimensiones 4KmX4Km mirando al sur con el vértice Sur-Occidental a 0 grados latitud
        Dim NumTri, ni, nf, NumFoc, ncont As Integer
        Dim i, j, k As Integer
        Dim NM As Integer
        Dim Mcmin, Mcmax As Double
        Dim Lamb() As Double
        Dim deltaMag As Double
        Dim Peso() As Double
        Dim PesoMagnitud As Double
        Dim PesoCMTi As Double
        Dim ACMTi As Double
        Dim Pesolimite As Double = 1000000000
        Dim hacerprod As Boolean = False
        Dim vCMT() As Triangulo = New Triangulo(4) {} ' array de los triángulos que constituyen un CMT
        Dim vertice As PointType
        Dim puntosFoco() As PointType
        Dim VectAux() As EscenarioSismico
        Dim Magnitudi As Double
        Dim Trianguloi As Triangulo
        Dim Resultado() As EscenarioSismico = New EscenarioSismico(0) {}
        Dim PuntoaRef, PuntoNorm As New PointType
        Dim ssub As New SubRecursiva
        Dim nescenarios As Integer
        Dim coc As Integer
        Dim nesc, nfoc As Integer

        ' Lamb and Peso are sized once and overwritten for every region, since the magnitude count
        ' is the same for all.
        ReDim Lamb(nmagcal), Peso(nmagcal)
        nesc = 0
        ncont = 0
        ' Para cada región sismológica
        For j = 1 To Nreg
            ' S´olo alas regiones activas
            If Reg(j).Model = TipoProceso.Poisson Then
                Mcmin = Reg(j).DatPoiss.M0
                Mcmax = Reg(j).DatPoiss.Emu
            Else
                Mcmin = Reg(j).DatCarac.M0
                Mcmax = Reg(j).DatCarac.Mu
            End If
            If Reg(j).Activa And Mcmin < Mcmax Then
                ' construye vector de magnitudes para Pasar la Recursiva
                deltaMag = (Mcmax - Mcmin) / nmagcal
                ' The centres sit half a bin above the lower limit. Mcmin = 5, Mcmax = 8 and
                ' nmagcal = 3 give 5.5, 6.5 and 7.5.
                Lamb(1) = Mcmin + (deltaMag / 2)
                For NM = 2 To nmagcal
                    Lamb(NM) = Lamb(NM - 1) + deltaMag
                Next NM
                For NM = 1 To nmagcal
                    Mcmin = Lamb(NM) - deltaMag / 2.0#
                    Mcmax = Lamb(NM) + deltaMag / 2.0#
                    ' Each weight is the rate between the bin's edges, so the weights add up over
                    ' the region's whole magnitude range.
                    Peso(NM) = Reg(j).GetPoissonLambda(Mcmin, Mcmax)
                Next NM

                ' Triangulamos la región Sismotectónica
                ' Para la region en cuestión, sacamos las tres subregiones (Focos) 
                ' de dimensiones 4KmX4Km  por Triangulo según sea Caracteristica o Poisson
                Reg(j).Triangula()
                ' The first vertex with depth set to 0 is the reference point that KiloNormaliza
                ' turns into PuntoNorm for the focus search.
                PuntoaRef.IgualaCon(Reg(j).Vertices.Vertice(1))
                PuntoaRef.z = 0
                PuntoNorm = PuntoaRef.KiloNormaliza(Reg(j).Vertices.Vertice(1))


                ' Focus data is read from ssub right after this call and is replaced for the next
                ' region.
                ssub.ObtieneFocos(Reg(j), PuntoNorm, 1.0E+20, 1.0E+20, 1.0E+20)

                nescenarios = ssub.NumFocos

                nesc = nesc + nescenarios * nmagcal


                ' ReDim Preserve keeps the scenarios of earlier regions. The array's upper bound
                ' equals the running total nesc.
                ReDim Preserve Resultado(nesc)

                coc = 0
                For NumFoc = 1 To nescenarios
                    For NM = 1 To nmagcal
                        coc = coc + 1
                        ' ncont is the number of slots filled by earlier regions, and coc counts
                        ' within this region.
                        Resultado(ncont + coc).Initialize()
                        Resultado(ncont + coc).Foco = ssub.Focos(NumFoc)
                        Resultado(ncont + coc).Magnitud = Lamb(NM)
                        Resultado(ncont + coc).Nombre = Reg(j).NombreReg & "_SF" & NumFoc & "_M=" & Format(Lamb(NM), "0.00")
                        ' The focus weight multiplies the bin rate directly here, without the
                        ' division by region area used in GeneraEscenariosAntiguo.
                        Resultado(ncont + coc).FrecuenciaAnual = Peso(NM) * ssub.Focos(NumFoc).Peso
                        Resultado(ncont + coc).RegionOrigen = j
                        Resultado(ncont + coc).Active = True
                        'Para el plotterizado se mete en la región este triángulo
                        Resultado(ncont + coc).RegTri = New RegionSismo(0, 0)
                        Resultado(ncont + coc).RegTri.Iguala(Reg(j))
                        Resultado(ncont + coc).RegTri.Vertices.Clear()
                        Resultado(ncont + coc).RegTri.Vertices.AddVertice(1, Reg(j).Tri(NumFoc).Vertice(1))
                        Resultado(ncont + coc).RegTri.Vertices.AddVertice(2, Reg(j).Tri(NumFoc).Vertice(2))
                        Resultado(ncont + coc).RegTri.Vertices.AddVertice(3, Reg(j).Tri(NumFoc).Vertice(3))
                        Resultado(ncont + coc).RegTri.Triangula()
                        Resultado(ncont + coc).RegTri.TriKN(1) = Resultado(ncont + coc).RegTri.Tri(1).KiloNormalizaTriangulo(Reg(j).Vertices.Vertice(1))
                    Next NM
                Next NumFoc
                ' Advances the base index so the next region writes after these entries.
                ncont = ncont + nescenarios * nmagcal
            End If
        Next j

        Return Resultado

    End Function

    ''' <summary>
    ''' Builds a rectangular distance–magnitude grid. Distance runs from 0 to RMAX in NrDes points
    ''' and magnitude from the lowest region minimum to the highest region upper magnitude in NmDes
    ''' points. Along the way, every Poisson region is asked to compute its concentrations over that
    ''' global range.
    ''' </summary>
    Public Function CalculaMallaDesagregacion() As MallaCalculo

        Dim Lambda0, M0, Mu, Beta As Double
        Dim Rmin, RDesMax As Double
        Dim msup As Double = 0
        Dim minf As Double = 1000
        Dim LowerText, UpperText As String
        Dim i As Integer
        Dim n As Double
        Dim deltR, deltM As Double
        Dim auxmalladesagr As MallaCalculo

        auxmalladesagr = New MallaCalculo

        Rmin = 0.0#

        ' The grid spans from 0 to RMAX, the same distance limit read from the threshold line.
        RDesMax = RMAX


        ' The magnitude range is gathered over all sources first. SacaConcentracionesMu then
        ' receives the full range.
        For i = 1 To Nreg
            ' All regions are scanned, active or not. With no regions the range stays at its
            ' starting values of 1000 and 0.
            If Reg(i).Model = TipoProceso.Poisson Then
                If Reg(i).DatPoiss.Emu > msup Then
                    msup = Reg(i).DatPoiss.Emu
                End If
                If Reg(i).DatPoiss.M0 < minf Then
                    minf = Reg(i).DatPoiss.M0
                End If
            Else
                If Reg(i).DatCarac.Mu > msup Then
                    msup = Reg(i).DatCarac.Mu
                End If
                If Reg(i).DatCarac.M0 < minf Then
                    minf = Reg(i).DatCarac.M0
                End If
            End If
        Next i

        ' This must run after the scan so each Poisson region receives the global range, not its
        ' own. Both calls change the regions as a side effect of building the grid.
        For i = 1 To Nreg
            If Reg(i).Model = TipoProceso.Poisson Then
                Reg(i).SacaConcentracionesMu(minf, msup)
                Reg(i).SacaConcentracionesBeta()
            End If
        Next i

        ' With minf = 4.5, msup = 8, NmDes = 20, RMAX = 500 and NrDes = 20, the spacings are
        ' 3.5/19 ≈ 0.184 in magnitude and 500/19 ≈ 26.3 in distance.
        deltM = (msup - minf) / (NmDes - 1)
        deltR = (RDesMax - Rmin) / (NrDes - 1)

        ' The grid origin is (Rmin, minf), with NrDes points along distance and NmDes along
        ' magnitude.
        auxmalladesagr.LlenaMalla(TipoSitios.Rectangulo, Rmin, minf, CShort(NrDes), CShort(NmDes), deltR, deltM, "")


        Return auxmalladesagr

    End Function

    ' Clase event sets
    ' Clase que sirve para generar una serie de focos a partir de una amenaza media
    ' Son focos de area de aprox 4Km2 que todos ellos tiran la misma amenza media.
    ' La magnitud mínima se elige de la ametza media y la introduce el usuario.
    ' Minimo tamaño elimina todos los focos que su tamaño sea menor o igual a algun 
    ' valor que da el usuario
    Function GeneraEventSet(ByVal Mmin As Double, ByVal NMagCal As Integer, ByVal TamMin As Double) As EscenarioSismico()
        ' Generamos un evento en cada magnitud para cada triangulo de cada región sismologica 
        ' de dimensiones 4KmX4Km mirando al sur con el vértice Sur-Occidental a 0 grados latitud
        Dim NumTri, ni, nf, NumFoc, ncont As Integer
        ' Same scenario construction as GeneraRegionesTriangulares, with two differences: each
        ' region's lower magnitude is first raised to Mmin, and TamMin is passed as the focus-size
        ' limit of ObtieneFocos. The scenarios carry no RegTri plotting region.
        Dim i, j, k As Integer
        Dim NM As Integer
        Dim Mcmin, Mcmax As Double
        Dim Lamb() As Double
        Dim deltaMag As Double
        Dim Peso() As Double
        Dim PesoMagnitud As Double
        Dim PesoCMTi As Double
        Dim ACMTi As Double
        Dim Pesolimite As Double = 1000000000
        Dim hacerprod As Boolean = False
        Dim vCMT() As Triangulo = New Triangulo(4) {} ' array de los triángulos que constituyen un CMT
        Dim vertice As PointType
        Dim puntosFoco() As PointType
        Dim VectAux() As EscenarioSismico
        Dim Magnitudi As Double
        Dim Trianguloi As Triangulo
        Dim Resultado() As EscenarioSismico = New EscenarioSismico(0) {}
        Dim PuntoaRef, PuntoNorm As New PointType
        Dim ssub As New SubRecursiva
        Dim nescenarios As Integer
        Dim coc As Integer
        Dim nesc, nfoc As Integer

        ' These arrays are allocated once for all regions and overwritten for each one.
        ReDim Lamb(NMagCal), Peso(NMagCal)
        nesc = 0
        ncont = 0
        ' Para cada región sismológica
        For j = 1 To Nreg
            ' S´olo alas regiones activas
            If Reg(j).Model = TipoProceso.Poisson Then
                Mcmin = Reg(j).DatPoiss.M0
                Mcmax = Reg(j).DatPoiss.Emu
            Else
                Mcmin = Reg(j).DatCarac.M0
                Mcmax = Reg(j).DatCarac.Mu
            End If
            ' Raising the minimum can close the range entirely. A region spanning 5.0 to 6.0 with
            ' Mmin = 6.5 fails the test below and adds no scenarios.
            Mcmin = System.Math.Max(Mcmin, Mmin)
            If Reg(j).Activa And Mcmin < Mcmax Then
                ' construye vector de magnitudes para Pasar la Recursiva
                deltaMag = (Mcmax - Mcmin) / NMagCal
                ' The bins cover only the raised range, so with Mmin = 6, a region spanning 5 to 8
                ' and NMagCal = 2, the centres are 6.5 and 7.5.
                Lamb(1) = Mcmin + (deltaMag / 2)
                For NM = 2 To NMagCal
                    Lamb(NM) = Lamb(NM - 1) + deltaMag
                Next NM
                For NM = 1 To NMagCal
                    Mcmin = Lamb(NM) - deltaMag / 2.0#
                    Mcmax = Lamb(NM) + deltaMag / 2.0#
                    ' Each bin's rate comes from the region's own GetPoissonLambda over the bin
                    ' edges.
                    Peso(NM) = Reg(j).GetPoissonLambda(Mcmin, Mcmax)
                Next NM

                ' Triangulamos la región Sismotectónica
                ' Para la region en cuestión, sacamos las tres subregiones (Focos) 
                ' de dimensiones 4KmX4Km  por Triangulo según sea Caracteristica o Poisson
                Reg(j).Triangula()
                ' The reference point is the region's first vertex with depth set to 0, normalised
                ' as in the other generators.
                PuntoaRef.IgualaCon(Reg(j).Vertices.Vertice(1))
                PuntoaRef.z = 0

                PuntoNorm = PuntoaRef.KiloNormaliza(Reg(j).Vertices.Vertice(1))

                ' Se descartan los focos de tamaño menor que el mínimo
                ssub.ObtieneFocos(Reg(j), PuntoNorm, 1.0E+20, 1.0E+20, TamMin)

                ' Only the foci kept by ObtieneFocos are counted, so a larger TamMin can leave a
                ' region with zero scenarios while the array grows by nothing.
                nescenarios = ssub.NumFocos

                nesc = nesc + nescenarios * NMagCal


                ' The array's upper bound equals the running scenario total. Slot 0 stays unused.
                ReDim Preserve Resultado(nesc)

                coc = 0
                For NumFoc = 1 To nescenarios
                    For NM = 1 To NMagCal
                        coc = coc + 1
                        Resultado(ncont + coc).Initialize()
                        Resultado(ncont + coc).Foco = ssub.Focos(NumFoc)
                        Resultado(ncont + coc).Magnitud = Lamb(NM)
                        Resultado(ncont + coc).Nombre = Reg(j).NombreReg & "_SF" & NumFoc & "_M=" & Format(Lamb(NM), "0.00")
                        ' The frequency is the bin rate times the focus weight, as in
                        ' GeneraRegionesTriangulares.
                        Resultado(ncont + coc).FrecuenciaAnual = Peso(NM) * ssub.Focos(NumFoc).Peso
                        Resultado(ncont + coc).RegionOrigen = j
                        Resultado(ncont + coc).Active = True
                    Next NM
                Next NumFoc
                ncont = ncont + nescenarios * NMagCal
            End If
        Next j

        Return Resultado

    End Function

    ''' <summary>
    ''' Writes the selected area sources to a shapefile named baseName_Areas, with nine attribute
    ''' fields. It returns an empty string on success or an error text otherwise; callers detect
    ''' failure by a non-empty result.
    ''' </summary>
    Public Function ExportToShape(ByVal baseName As String) As String

        Dim campos() As DBFFieldDescriptor
        Dim nomcampel As String
        Dim nomcampe2 As String
        Dim desc As String
        Dim b As Double

        Dim i As Integer
        Dim j As Integer
        Dim Code As String
        Dim NumTri As Integer
        Dim TotTri As Integer
        Dim NomSal As String    ' Nombre archivos salida
        Dim mvarNomSalrel As String    ' Nombre archivos salida
        Dim stemp As String

        Dim nc As Integer

        Dim ireg As Integer
        Dim puntito As PointType
        Dim npunt As Integer
        Dim nomarch As String

        Dim TipoZona As Integer




        ' A blank base name stops before any file is created.
        If baseName = "" Then
            Return "Blank name given for the export file"
        End If
        '---------------------------------------
        ' Arrea Sismotectónicas
        '---------------------------------------

        nc = 9

        ' The fields occupy indexes 1 to 9 in the order of each region's DBF record. Slot 0 is
        ' left empty.
        ReDim campos(nc)
        campos(1) = New DBFFieldDescriptor("NF", "N"c, 5, 0)
        campos(2) = New DBFFieldDescriptor("NAME", "C"c, 25, 0)
        campos(3) = New DBFFieldDescriptor("L0", "N"c, 15, 7)
        campos(4) = New DBFFieldDescriptor("BETA", "N"c, 15, 7)
        campos(5) = New DBFFieldDescriptor("M0", "N"c, 15, 7)
        campos(6) = New DBFFieldDescriptor("MU", "N"c, 15, 7)
        campos(7) = New DBFFieldDescriptor("L0UA", "N"c, 15, 10)
        campos(8) = New DBFFieldDescriptor("L6UA", "N"c, 15, 10)
        campos(9) = New DBFFieldDescriptor("AREA", "N"c, 15, 3)
        ' For baseName "run1" the output is "run1_Areas".
        nomarch = baseName + "_Areas"
        desc = ""


        Dim s1 As New Shape


        Try
            s1.OpenCreate(nomarch, 15, campos)
            For ireg = 1 To Nreg
                ' Only regions flagged Seleccionada are considered, and among those only
                ' ZonaAmplia sources. Line and point sources are skipped by Continue For.
                If Reg(ireg).Seleccionada Then
                    TipoZona = Reg(ireg).TipoFuente
                    ' Sólo se exportan las zonas amplias
                    Select Case TipoZona
                        Case TipoSource.ZonaAmplia
                        Case Else
                            Continue For
                    End Select

                    ' Triangula is rerun here, and a region that reports any triangulation error
                    ' is left out of the file instead of stopping the export.
                    Dim errors = Reg(ireg).Triangula()
                    If errors.Count > 0 Then
                        Continue For
                    End If
                    ' Shape and DBF records are built from the region and written together, so
                    ' each shape row matches its attribute row.
                    Dim shp = Reg(ireg).GetShapeRecord
                    Dim def = Reg(ireg).GetDBFRecord(ireg)
                    s1.AddRecord(def, shp)
                End If
            Next ireg
            s1.Close()
            ExportToShape = ""
        Catch ex As Exception
            ' The shapefile is closed on failure too, and the exception message becomes the return
            ' value.
            If s1 IsNot Nothing Then
                s1.Close()
            End If
            Return ex.Message
        End Try

    End Function

    '   Valida está
    Function ValidarDatos(ByRef List1 As ListBox) As Boolean
        ' Realiza todas las validaciones para que los resultados posteriores sean correctos

        Dim iaux As Boolean(,) = New Boolean(3, 2) {}
        Dim s As String
        Dim k1, k2, k3, k4, nV, nA, i, NPaV, nver, isvalid, cobertura4V As Integer
        Dim nvaux, naaux, detaaux As Integer
        Dim ValorxAux, desplaAux As Double
        Dim faux, faux2 As Integer
        Dim ValorxMin, ValorxMax, ValorxDel As Double
        Dim MagUc(), errores() As String
        Dim auxError As String
        Dim auxvalid As Short
        Dim auxvarU, auxvarL As Double
        Dim auxdesmodaux5t, auxdesvestaux5t, desvtot As Double
        Dim xnreg, xnmod, xnocod, j, n As Integer
        Dim nomcampo As String
        Dim nvalid, yAux, yAuxp, xnt, jomin, jo1, jo2, nv2, nav2, ka2, nvalido, nt2 As Integer
        Dim xmin, ymin, xmax, ymax, yAuxL, auxVarUi, auxvarLi, sumauxVarUi, SumauxVarLi, auxva As Double
        Dim Totfac, Fact, MagR, EpiDis, Delta As Double
        Dim Totfac5p, Fact5p, mag5p, DelClo As Double
        Dim EmuMax, EmuMin, Lambda0max As Double
        Dim C As String
        Dim CMedist As String
        Dim Cdatos As String
        Dim ncont As Integer
        Dim Parcial, dc As Integer
        Dim listaerrores2 As String
        Dim listaerrores As ArrayList
        Dim auxdesmod, auxlamb0, auxbeta As Double
        Dim auxdesvest As Double
        Dim auxnombmod As String
        Dim numparamprim, nclasevar2 As Integer
        Dim auxnomod As String
        Dim auxdesmodaux(), auxdesvestaux() As Double
        Dim signomcorto As String

        ' Every check below adds 1 to k4 when it passes and 0 when it fails, after adding its
        ' messages to List1. All checks run even after a failure, so the list shows every problem
        ' at once.
        List1.Items.Clear()
        '******************************************
        ' Comprobaciones. 
        ' Para RangoMagnitudes, hemos probado la matriz  From ...Next
        ' Poisson funciona bien, a veces costoso computacionalmente 
        ' aunque funciona bien.
        ' En el caso de los modelos Caracteristicos funciona bien
        ' cuando es una Gaussiana pura. Pero cuando es un truncada por 
        ' ambos lados, compleja las integrales g2(t) y g1(t).
        '
        '*******************************************

        k1 = 0 : k2 = 0 : k3 = 0 : k4 = 0

        ' Comprobamos Título la simulación no debe estar EN Blanco
        If mvarTITGEN = "" Or mvarTITGEN = " " Then
            ' Only "" and a single space count as blank. A title of two spaces passes.
            s = " There is not name of the run. Check the grid of sites window"
            List1.Items.Add(s)
            k1 = 0
        Else
            k1 = 1
        End If
        k4 = k4 + k1

        'El número de fuentes sísmicas no debe ser mayor que nregmax
        If Nreg > NREGMAX Then
            s = " Sources exceed the limit of" & NREGMAX & "sources"
            List1.Items.Add(s)
            k1 = 0
        Else
            k1 = 1
        End If
        k4 = k4 + k1

        'Debe haber  al menos  una de  nreg > 0
        If Nreg < 1 Then
            ' Both region bounds are checked. An empty model gives Nreg = 0, which fails here and
            ' passes the NREGMAX check.
            s = " There is not any seismic source"
            List1.Items.Add(s)
            k1 = 0
        Else
            k1 = 1
        End If
        k4 = k4 + k1


        'El número de funciones de atenuación no debe ser mayor que nmods
        If Nmod > MODMAX Then
            s = " The number of attenuation models exceeds the limit of " & MODMAX
            List1.Items.Add(s)
            k1 = 0
        Else
            k1 = 1
        End If
        k4 = k4 + k1

        'Debe  haber   al  menos   una  de  las   funciones  de   atenuación
        If Nmod < 1 Then
            s = " There is not an attenuation model"
            List1.Items.Add(s)
            k1 = 0
        Else
            k1 = 1
        End If
        k4 = k4 + k1


        ' El número máximo de ordenadas estpa fijado
        If NT > NTMAX Then
            s = "The number of spectral ordinates exceeds the limit of " & NTMAX
            List1.Items.Add(s)
            k1 = 0
        Else
            k1 = 1
        End If
        k4 = k4 + k1

        'El número de ordenadas se especifica
        If NT < 1 Then
            s = "The number of spectral ordinates must be at least one"
            List1.Items.Add(s)
            k1 = 0
        Else
            k1 = 1
        End If
        k4 = k4 + k1

        'El numero de intensidades que se van a calcular su riesgo
        If Ordenadas.NA > Ordenadas.NCMAX Then
            ' NA and NCMAX are shared members of Ordenadas, not values of individual ordinates.
            s = "The number of intensity levels exceeds its limit of " & Ordenadas.NCMAX
            List1.Items.Add(s)
            k1 = 0
        Else
            k1 = 1
        End If
        k4 = k4 + k1

        ' El número de intesidades que va a calcular
        If Ordenadas.NA < 2 Then
            s = "The number of levels of intensity for which seismic hazard will be computed, must be at least 2"
            List1.Items.Add(s)
            k1 = 0
        Else
            k1 = 1
        End If
        k4 = k4 + k1


        ' Estudiamos cada una de las fuentes sismicas
        nver = 0
        ' A source with no vertices fails. Only ZonaAmplia sources are also triangulated here, and
        ' each reason Triangula returns is listed under the source's message.
        k1 = 0
        For i = 1 To Nreg
            If Reg(i).Vertices.Nver = 0 Then
                ncont = 0
                s = "Wrong number of vertex or points in sources " & i
                List1.Items.Add(s)
            Else
                ncont = 1
                If Reg(i).TipoFuente = TipoSource.ZonaAmplia Then
                    listaerrores = Reg(i).Triangula

                    If listaerrores.Count > 0 Then
                        ncont = 0
                        s = "Impossible to triangulate source " & i & ", " & Reg(i).NombreReg & ", due to the following reasons: "
                        List1.Items.Add(s)
                        For Each ie In listaerrores
                            List1.Items.Add(ie.ToString)
                        Next
                    End If
                End If
            End If
            k1 = k1 + ncont
        Next i
        ' Passes only if every source passed, for example 7 of 7.
        If k1 = Nreg Then
            k1 = 1
        Else
            k1 = 0
        End If
        k4 = k4 + k1

        ' Es necesario que el número de modelos asignados sea por lo menos 
        ' igual al número de regiones
        ncont = 0

        For i = 1 To Nreg
            ' Imo(0) holds the source's main attenuation model number. Any non-zero value passes
            ' this check.
            If Reg(i).Imo(0) <> 0 Then
                faux = 1
            Else
                faux = 0
                s = "There is not an attenuation model assigned to source " & i
                List1.Items.Add(s)
            End If
            ncont = ncont + faux
        Next i
        If ncont = Nreg Then
            k1 = 1
        Else
            k1 = 0
        End If
        k4 = k4 + k1


        ' Este bucle sirve para validar las regiones especiales de atenuación
        nver = 0
        faux = 1
        nvalid = 0
        naaux = 0

        ' Each special attenuation region needs at least three vertices and a positive model
        ' number. The second test can reset nvalid, so a region with both faults counts once.
        For i = 1 To Nreg
            If Reg(i).Npolate > 0 Then
                For j = 1 To Reg(i).Npolate
                    naaux = naaux + 1
                    If Reg(i).PolAte(j).Nver < 3 Then
                        nvalid = 0
                        s = "There are wrong number of vertex in the particular region of attenuation " & j & ", from seismic source " & i
                        List1.Items.Add(s)
                    Else
                        nvalid = 1
                    End If

                    If Reg(i).Imo(j) <= 0 Then
                        nvalid = 0
                        s = "No attenuation table has been assigned to particular attenuation region " & j & ", from seismic source " & i
                        List1.Items.Add(s)
                    End If

                    nver = nver + nvalid
                Next j
            End If
        Next i

        ' Compares the valid regions with all regions inspected. With no special regions both are
        ' 0 and the check passes.
        If nver = naaux Then
            k1 = 1
        Else
            k1 = 0
        End If
        k4 = k4 + k1

        ' Comprobamos que esten leídos las funciones de atenuación
        cobertura4V = 0
        ' Validation also loads each attenuation table for the current ordinates. An empty
        ' returned string means success, and any other text is shown as the error.
        For i = 1 To Nmod
            auxError = AttMod(i).LeeTablaAtenuacion(Ospec)
            If auxError <> "" Then
                ' Si hay algu error se pone por Pantalla
                List1.Items.Add(auxError)
                faux = 0
            Else
                faux = 1
            End If
            cobertura4V = cobertura4V + faux
        Next i
        If cobertura4V = Nmod Then
            k1 = 1
        Else
            k1 = 0
        End If
        k4 = k4 + k1

        ' Comprobar los valores introducidos por el usuario para las ordenadas
        ' Espectrales, en la ventana de ordenadas espectrales
        cobertura4V = 0
        ' Each ordinate judges its own values through IsValid.
        For i = 1 To NT
            If Ospec(i).IsValid() Then
                auxvalid = 1
            Else
                s = "There are invalid values in the spectral ordinate " & i
                List1.Items.Add(s)
                auxvalid = 0
            End If
            cobertura4V = cobertura4V + auxvalid
        Next i
        If cobertura4V = NT Then
            k1 = 1
        Else
            k1 = 0
        End If
        k4 = k4 + k1

        ' Revisar RMAX
        If RMAX = 0 Then
            ' Only an exact 0 fails. Negative values pass this test.
            k1 = 0
            s = "The parameter controlling the spatial integration process, can´t be zero"
            List1.Items.Add(s)
        Else
            k1 = 1
        End If
        k4 = k4 + k1

        ' Comprobar los parámetros para poisson y caracteristico
        cobertura4V = 0
        ' Each Valida call writes its own messages and returns a score that is summed here.
        For i = 1 To Nreg
            If Reg(i).Model = TipoProceso.Poisson Then
                cobertura4V = cobertura4V + Reg(i).DatPoiss.Valida(List1, i)
            Else
                cobertura4V = cobertura4V + Reg(i).DatCarac.Valida(List1, i)
            End If
        Next i
        ' The sum must equal 5 per source: three sources need a total of 15.
        If cobertura4V / 5 = Nreg Then
            k1 = 1
        Else
            k1 = 0
        End If
        k4 = k4 + k1

        auxnombmod = ""
        ' RevisaMalla adds its own score after the sixteen checks above. A run is accepted only
        ' when the total is 20, so the grid must contribute 4.
        k4 = k4 + MALLA.RevisaMalla(List1, auxnombmod)

        'Cerramos la Rutina
        If k4 = 20 Then Return True Else Return False

    End Function


    ' Carga los datos desde el archivo de datos,
    ' Realiza todas las modificaciones en las clases que sean necesarias para 
    ' Asignar establecer correctamente los datos del archivo.
    ' Devuelve la lista de errores encontrados.
    Public Function LeeDatos() As String()

        ' Reads the data file named by SetDataFile in a fixed order: output flags, title, counts,
        ' ordinates, thresholds, sites, grid polygons, attenuation models, sources, then map and
        ' city file names. Ordinates, models and regions are appended through the Add methods,
        ' after any items already held. It returns the error list built by AgregaError, whose slot
        ' 0 stays empty.
        Dim nclasevar As Integer
        Dim npar As Integer
        Dim s As String
        Dim auxAtt As ModeloAtenuacion  ' Tipo del array AttMod()
        Dim R As RegionSismo   ' Tipo del array Reg(), cada una de las fuentes
        Dim O As Ordenadas
        Dim vec(100) As Object
        Dim NumF, nAd, nord, naaux, nApa As Integer
        Dim i, j, k As Integer
        Dim nV As Short
        Dim nver As Short
        Dim auxvartofija As Integer
        Dim auxta As String
        Dim auxmin, auxmax, auxdel, auxdes As Double
        Dim n, m1 As Short
        Dim ValorxAux, DesplaAux, auxrr As Double
        Dim Pupa As New PointType
        Dim texto As String = ""
        Dim auxtex As String = ""
        Dim auxtex2 As String = ""
        Dim auxArr As String = ""
        ' The list starts with one empty slot, so errors begin at index 1 and an upper bound above
        ' 0 means at least one error.
        Dim listaerr(0) As String

        ' ABRE EL ARCHIVO
        '---------------------------------------

        nclasevar = FreeFile()
        Dim pasofich As String
        pasofich = mvarSFILE
        ' A missing file is reported before FreeFile's channel is opened.
        If Not My.Computer.FileSystem.FileExists(pasofich) Then
            AgregaError("Can't find file " & pasofich, listaerr)
            Return listaerr
        End If


        FileOpen(nclasevar, pasofich, OpenMode.Input)

        '-----------------------------------------
        Try
            ' *****************************************

            ' Carga las opciones de salida de la segunda fila
            s = LineInput(nclasevar)
            ' The first line is read and discarded. The second holds the output flags.
            s = LineInput(nclasevar)
            ' Descifra returns the number of values found and fills vec from index 1, so npar
            ' decides which optional fields exist.
            npar = Crisis.GeneralFunctions.Text.Descifra(s, vec)
            FILERES = CShort(vec(1))
            FILEGRA = CShort(vec(2))
            FILEMAP = CShort(vec(3))
            FILEFUE = CShort(vec(4))
            ' Only the first four flags are required. A short line gives FILEDES = 0.
            If npar < 5 Then
                FILEDES = 0
            Else
                FILEDES = CShort(vec(5))
            End If

            ' Tipo de sitios modelo rectángular 0 lista de sitios 1
            If npar >= 6 Then
                ' The sixth value chooses the site model: 0 means a rectangular grid and any other
                ' value means a list of sites. Without it the grid is rectangular.
                If CShort(vec(6)) = 0 Then
                    ' modelo de malla rectangular
                    MALLA.PonTipoSitios(TipoSitios.Rectangulo)
                Else
                    ' Modelo de lista de archivos de sitios
                    MALLA.PonTipoSitios(TipoSitios.ListaSitios)
                End If
            Else
                MALLA.PonTipoSitios(TipoSitios.Rectangulo)
            End If

            ' Cargamos la opción de Hazad Maps
            If npar >= 7 Then
                FILESMX = CShort(vec(7))
            Else
                FILESMX = 0
            End If
            If npar >= 8 Then
                FILEEPS = CShort(vec(8))
            Else
                FILEEPS = 0
            End If


            '-----------------------------------------
            ' Cargamos el título
            SetTitGen(LineInput(nclasevar))
            'Cargamos los datos adicionales
            Input(nclasevar, NumF)
            ' The four counts are sources, attenuation models, ordinates and intensity levels, in
            ' that order.
            Input(nclasevar, nAd)
            Input(nclasevar, nord)
            Input(nclasevar, naaux)

            ' All four limits are checked before returning, so one call can report several
            ' overflows.
            If NumF > NREGMAX Then
                AgregaError("Number of sources exceeds the limit of " & NREGMAX, listaerr)
            End If
            If nAd > MODMAX Then
                AgregaError("Number of attenuation models exceeds the limit equal to " & MODMAX, listaerr)
            End If

            If nord > NTMAX Then
                AgregaError("Number of spectral ordinates exceeds the limit equal to " & NTMAX, listaerr)
            End If

            If naaux > Ordenadas.NCMAX Then
                AgregaError("Number of intensity levels exceeds the limit equal to " & Ordenadas.NCMAX, listaerr)
            End If

            If UBound(listaerr) > 0 Then
                FileClose(nclasevar)
                Return listaerr
            End If

            ' The number of intensity levels is shared by all ordinates and is set before any
            ' ordinate line is parsed.
            Ordenadas.SetNA(naaux)


            ' Each ordinate occupies one line, parsed by Ordenadas.DescifraLinea.
            For j = 1 To nord
                s = LineInput(nclasevar)
                O.Limpia()
                O = Ordenadas.DescifraLinea(s)
                AddOspec(O)
            Next j

            ' Umbrales de satisfacción
            s = LineInput(nclasevar)

            '---------------------
            npar = Crisis.GeneralFunctions.Text.Descifra(s, vec)
            ' The threshold line holds RMAX, FACT_MIN, DIST_MIN and return periods TR(1) to TR(5).
            ' An optional ninth value sets the distance type.
            RMAX = CDbl(vec(1))
            FACT_MIN = CDbl(vec(2))
            DIST_MIN = CDbl(vec(3))
            TR(1) = CDbl(vec(4))
            TR(2) = CDbl(vec(5))
            TR(3) = CDbl(vec(6))
            TR(4) = CDbl(vec(7))
            TR(5) = CDbl(vec(8))
            ' Leer tipo de distancia si lo hay en la última fila de Umbrales
            ' de satisfacción. Si no lo hay, es considerado Rjb
            If (npar < 9) Then
                DIST_DES = TipoDistancia.Rjb
            Else
                '   Cargar TipoDistancia
                DIST_DES = CType(vec(9), TipoDistancia)
            End If

            ' A rectangular grid is read as six values: two origin values, two spacings, then the
            ' two point counts. LlenaMalla takes the counts before the spacings, hence the
            ' reordered arguments.
            If MALLA.TipoSites = TipoSitios.Rectangulo Then
                ' Rellenar la malla
                Input(nclasevar, auxmin)
                Input(nclasevar, auxmax)
                Input(nclasevar, auxdel)
                Input(nclasevar, auxdes)
                Input(nclasevar, n)
                Input(nclasevar, m1)
                MALLA.LlenaMalla(TipoSitios.Rectangulo, auxmin, auxmax, n, m1, auxdel, auxdes, "")
            Else
                ' Leer nombre del archivo de sitios
                Input(nclasevar, texto)
                ' For a site list, only a file name is read here and the sites come from that
                ' file.
                MALLA.Site_List.LeeArchSitios(texto)

            End If


            ' Malla para la reducción de datos
            Input(nclasevar, nApa)
            ' The polygon count is checked before any polygon is added.
            If nApa > Clases.MallaCalculo.Max_Poligonos Then
                AgregaError("Number of grid-reduction polygons exceeds the limit equal to " & Clases.MallaCalculo.Max_Poligonos, listaerr)
                FileClose(nclasevar)
                Return listaerr
            End If


            ' Each polygon is added empty, then filled through MALLA's default indexer from a
            ' vertex count followed by x, y pairs. Depth is forced to 0.
            For j = 1 To nApa
                MALLA.AddPolygon()
                Input(nclasevar, nver)
                For k = 1 To nver
                    Input(nclasevar, Pupa.x)
                    Input(nclasevar, Pupa.y)
                    Pupa.z = 0
                    MALLA(j).AddVertice(k, Pupa)
                Next k
            Next j

            ' Cargamos los modelos de atenuación
            For j = 1 To nAd
                ' auxAtt is reinitialised for each model, so fields from the previous model do not
                ' carry over.
                auxAtt.Initialize(0, 0, 0)
                Input(nclasevar, auxAtt.NombreModelo)
                ' The "BUILT-IN" prefix is matched on the first eight characters, ignoring case,
                ' and is stripped from the stored name: "built-inX" becomes "X".
                auxta = UCase(Mid(auxAtt.NombreModelo, 1, 8))
                If auxta = "BUILT-IN" Then
                    ' Si el modelo es built-in
                    s = Mid(auxAtt.NombreModelo, 9)
                    auxAtt.NombreModelo = s

                    s = LineInput(nclasevar)
                    npar = Crisis.GeneralFunctions.Text.Descifra(s, vec)
                    auxAtt.TipoBuiltIn = CShort(vec(1))
                    ' The parameter count comes from the built-in type's table entry, so the line
                    ' holds the type, then that many parameters, then two optional values.
                    auxvartofija = ModeloAtenuacion.MODBI(auxAtt.TipoBuiltIn).NumParametros
                    For k = 1 To auxvartofija
                        auxAtt.Parametros(k) = CDbl(vec(k + 1))
                    Next k
                    ' For a type with 3 parameters, four values give WAmaxBI = 0 and CoefUnidades
                    ' = 1. Five values set WAmaxBI, and six also set CoefUnidades.
                    If npar > auxvartofija + 1 Then
                        auxAtt.WAmaxBI = CDbl(vec(auxvartofija + 2))
                    Else
                        auxAtt.WAmaxBI = 0
                    End If
                    If (npar > auxvartofija + 2) Then
                        auxAtt.CoefUnidades = CDbl(vec(auxvartofija + 3))
                    Else
                        auxAtt.CoefUnidades = 1
                    End If
                Else
                    ' For other models only the name is read here, and their tables are loaded
                    ' later by LeeTablaAtenuacion during validation.
                    auxAtt.TipoBuiltIn = 0
                End If

                AddAttMod(auxAtt)

            Next j

            ' Lee cada región sismogenética j
            For j = 1 To NumF
                ' Each source gets a fresh RegionSismo, which AddRegion copies at the end of the
                ' loop.
                R = New RegionSismo(0, 0)
                Input(nclasevar, R.NombreReg)
                s = LineInput(nclasevar)

                npar = Crisis.GeneralFunctions.Text.Descifra(s, vec)


                ' Value 1 means Poisson and any other value means characteristic.
                If CInt(vec(1)) = 1 Then
                    R.Model = TipoProceso.Poisson
                Else
                    R.Model = TipoProceso.Caracteristico
                End If

                ' Cargar IZONA con 3 posibilidades 1 amplia (IZONA=0),
                ' 2 haldo dorsal o banda  con sismicidad asociada (IZONA=1) y
                ' 3 puntual localización de sismicidad puntual (IZONA=2)
                Select Case CInt(vec(2))
                ' The zone codes are 0 for area, 1 for line and 2 for point sources.
                Case 0
                    R.TipoFuente = TipoSource.ZonaAmplia
                Case 1
                    R.TipoFuente = TipoSource.ZonaConSismicidadAsociada
                Case 2
                    R.TipoFuente = TipoSource.ZonaPuntual
                End Select
                ' El campo 3 define la atenuacion
                R.Imo(0) = CShort(vec(3))

                ' A missing fourth value leaves the source active.
                If npar < 4 Then
                    ' Se activará por defecto
                    R.Activa = True
                Else
                    R.Activa = CBool(vec(4))
                End If

                ' Coeficientes según el tipo de zona
                Select Case R.TipoFuente
                ' Area and line sources get their two Rrup coefficients from fields 5 and 6, or
                ' the fixed defaults when absent. Point sources get neither.
                Case TipoSource.ZonaAmplia
                    If npar < 5 Then
                        R.Rrup_K1 = 0.003809253798
                    Else
                        R.Rrup_K1 = CDbl(vec(5))
                    End If
                    If npar < 6 Then
                        R.Rrup_K2 = 1.151292547
                    Else
                        R.Rrup_K2 = CDbl(vec(6))
                    End If
                Case TipoSource.ZonaConSismicidadAsociada
                    If npar < 5 Then
                        R.Rrup_K1 = 0.0183
                    Else
                        R.Rrup_K1 = CDbl(vec(5))
                    End If
                    If npar < 6 Then
                        R.Rrup_K2 = 1.0
                    Else
                        R.Rrup_K2 = CDbl(vec(6))
                    End If
                End Select

                ' Cargamos el polígono principal de la región sísmica
                Input(nclasevar, nV)
                ' The vertex limit is checked before RedimVertices allocates.
                If nV > RegionSismo.Max_Vertices Then
                    AgregaError("The number of vertex of a seismic source exceeds the limit equal to " & RegionSismo.Max_Vertices, listaerr)
                    FileClose(nclasevar)
                    Return listaerr
                End If

                ' Redimensionar el array de vértices
                R.RedimVertices(nV)
                ' Each vertex is read as three numbers: x, y and the third coordinate.
                For i = 1 To R.Vertices.Nver
                    Input(nclasevar, ValorxAux)
                    Input(nclasevar, DesplaAux)
                    Input(nclasevar, auxrr)
                    R.Vertices.AddVertice(i, New PointType(ValorxAux, DesplaAux, auxrr))
                Next i

                ' Parámetros de Poisson o característicos
                If R.Model = TipoProceso.Poisson Then

                    ' The Poisson line is Lambda0, EBeta, cBeta, Emu, sMu, M1, M0 and an optional
                    ' M2.
                    s = LineInput(nclasevar)
                    npar = Crisis.GeneralFunctions.Text.Descifra(s, vec)

                    R.DatPoiss.Lambda0 = CDbl(vec(1))
                    R.DatPoiss.EBeta = CDbl(vec(2))
                    R.DatPoiss.cBeta = CDbl(vec(3))

                    R.DatPoiss.Emu = CDbl(vec(4))
                    R.DatPoiss.sMu = CDbl(vec(5))
                    R.DatPoiss.M1 = CDbl(vec(6))
                    R.DatPoiss.M0 = CDbl(vec(7))

                    ' Without an eighth value, M2 = Emu + 5·sMu: Emu = 7.5 and sMu = 0.2 give 8.5.
                    If npar < 8 Then
                        R.DatPoiss.M2 = R.DatPoiss.Emu + 5 * R.DatPoiss.sMu
                    Else
                        R.DatPoiss.M2 = CDbl(vec(8))
                    End If
                Else

                    ' A characteristic source is read as seven values: EMt, T0, D, F, sMt, M0 and
                    ' Mu.
                    Input(nclasevar, R.DatCarac.EMt)
                    Input(nclasevar, R.DatCarac.T0)
                    Input(nclasevar, R.DatCarac.D)
                    Input(nclasevar, R.DatCarac.F)
                    Input(nclasevar, R.DatCarac.sMt)
                    Input(nclasevar, R.DatCarac.M0)
                    Input(nclasevar, R.DatCarac.Mu)
                End If

                '---- LEER LAS REGIONES ESPECIALES DE ATENUACIÓN 
                Input(nclasevar, nAd)
                ' nAd is reused here as this source's count of special attenuation regions. The
                ' model loop that used it has already finished.
                If nAd > RegionSismo.Max_RegEspAt Then
                    AgregaError("The number of special attenuation regions exceeds the limit equal to " & RegionSismo.Max_RegEspAt, listaerr)
                    FileClose(nclasevar)
                    Return listaerr
                End If
                ' RedimPoligonos sets Npolate, which bounds the loop below.
                R.RedimPoligonos(nAd)
                ' Each special region is read as a name, a vertex count, x, y pairs with depth 0,
                ' and finally its model number, which is stored in Imo(k).
                For k = 1 To R.Npolate
                    R.PolAte(k) = New Poligono(0)
                    Input(nclasevar, auxArr)
                    R.PolAte(k).Nombra(auxArr)
                    Input(nclasevar, nver)
                    For i = 1 To nver
                        Input(nclasevar, Pupa.x)
                        Input(nclasevar, Pupa.y)
                        Pupa.z = 0
                        R.PolAte(k).AddVertice(i, Pupa)
                    Next i
                    Input(nclasevar, R.Imo(k))
                Next
                ' Finalmente añadimos la región
                AddRegion(R)
            Next j

            ' Two file names follow the sources: first the map, then the cities. The word "Empty"
            ' means none.
            Input(nclasevar, auxtex)

            Input(nclasevar, auxtex2)

            ' Cerrar el archivo de Datos
            FileClose(nclasevar)

            '---------------------------------------------------------
            ' Cargamos el mapa
            If auxtex <> "Empty" Then
                ' The map and the cities are loaded after the data file is closed, from their own
                ' files.
                MAPA.LeeMapaFile(auxtex)
            End If


            ' Leemos el archivo de ciudades si no está vacio
            If auxtex2 <> "Empty" Then
                COORDCIUD.LeeArchSitios(auxtex2)
            End If

        Catch ex As Exception
            ' Any failure, including a parse error in a conversion, ends the read. The message is
            ' added to the list and the file is closed.
            AgregaError(ex.Message, listaerr)
            FileClose(nclasevar)
            Return listaerr
        End Try

        ' Retornamos la lista de Errores
        Return listaerr

    End Function


    ' Temas relative a las listas

    Public Sub AgregaError(ByVal newError As String, ByRef S() As String)
        ' Grows the array by one and puts the new message last. Starting from a one-slot array,
        ' the first error lands at index 1.
        Dim n As Integer = UBound(S)
        ReDim Preserve S(n + 1)
        S(n + 1) = newError
    End Sub


End Class
