''' <summary>
''' Builds a set of hail scenarios from a source file and computes the loss for one building under
''' one of them. IniciaGranizo reads each source outline and splits it into triangles through
''' Deldivide, Delsplit, Delaunay and Circum. It stores one entry per triangle and intensity level
''' in the module array MG_FUENTES, and copies those entries into the returned scenario table and
''' the Pel rates. CalPerGra later takes a scenario index into that same array and has DivRecRH
''' subdivide its triangle into cells around the building through the shared D_ fields; it then
''' turns each cell's attenuated intensity into two weighted points and combines damage per loss
''' category. IniciaGranizo must therefore run before any CalPerGra call.
''' </summary>
Module ModGranizo
    ''' <summary>
    ''' Triangle with three vertices and a stored area. DivRecRH reads the area field to size cells,
    ''' so every triangle that reaches it must have its area filled, either through Llenar or by
    ''' assigning AREA3D.
    ''' </summary>
    Structure TIPO_Triangulo
        Dim CoorPto1, CoorPto2, CoorPto3 As Punto
        Dim area As Single
        ''' <summary>
        ''' Stores the vertices and computes area the same way as AREA3D. Each DISTAN call varies a
        ''' single coordinate, so it returns a scaled absolute difference along one axis, and
        ''' Math.Sign restores its direction. k, m and r are the cross product of the two edge
        ''' vectors from vertex 1, and the area is half its length. Example: scaled edges (4,0,0)
        ''' and (0,3,0) give a cross product (0,0,12) and area 6.
        ''' </summary>
        Sub Llenar(ByVal x1 As Single, ByVal y1 As Single, ByVal z1 As Single,
               ByVal x2 As Single, ByVal y2 As Single, ByVal z2 As Single,
               ByVal x3 As Single, ByVal y3 As Single, ByVal z3 As Single)
            Dim b, c, e, f, i, j, k, m, r As Single
            CoorPto1.X = x1
            CoorPto1.Y = y1
            CoorPto1.Z = z1
            CoorPto2.X = x2
            CoorPto2.Y = y2
            CoorPto2.Z = z2
            CoorPto3.X = x3
            CoorPto3.Y = y3
            CoorPto3.Z = z3
            b = DISTAN(y1, x1, y1, x2, 0) * Math.Sign(x2 - x1)
            c = DISTAN(y1, x1, y2, x1, 0) * Math.Sign(y2 - y1)
            e = DISTAN(y1, x1, y1, x3, 0) * Math.Sign(x3 - x1)
            f = DISTAN(y1, x1, y3, x1, 0) * Math.Sign(y3 - y1)
            i = z2 - z1
            j = z3 - z1
            k = c * j - f * i
            m = e * i - b * j
            r = b * f - e * c
            Dim a As Double = k * k + m * m + r * r
            area = 0.5 * Math.Sqrt(a)
        End Sub
    End Structure

    ''' <summary>
    ''' Tf is the source triangle, Intensidad the intensity level assigned to it, CoorCentroide the
    ''' triangle centroid used as the scenario location, and Frec the rate share that IniciaGranizo
    ''' computes for this level and triangle.
    ''' </summary>
    Structure Tipo_Escenario_Gra ' Estructura que contiene los datos de cada fuente
        Dim Nombre As String
        Dim Tf As TIPO_Triangulo
        Dim Intensidad As Single
        Dim CoorCentroide As Punto
        Dim Frec As Double
    End Structure

    ''' <summary>
    ''' Indexed from 1 to MG_NFuentes; element 0 is never filled. Entries of one source are
    ''' contiguous, triangle by triangle, with MG_NMAGCAL levels each.
    ''' </summary>
    Private MG_FUENTES() As Tipo_Escenario_Gra ' Datos del escenario de granizo
    ''' <summary>
    ''' Total entries in MG_FUENTES: triangles times MG_NMAGCAL, summed over all sources.
    ''' </summary>
    Private MG_NFuentes As Integer 'Numero de fuentes sismicas
    ''' <summary>
    ''' IniciaGranizo sets this to 6; it also fixes the level spacing (max - min)/(MG_NMAGCAL - 1).
    ''' </summary>
    Private MG_NMAGCAL As Integer 'Constante que indica el numero de celdas por magnitud
    ''' <summary>
    ''' Building position written by CalPerGra and read by DivRecRH to measure each cell's distance.
    ''' </summary>
    Private D_XSITIO, D_YSitio As Single ' Coordenadas del sitio
    ''' <summary>
    ''' Cell count plus 1-based per-cell area and distance lists filled by DivRecRH. CalPerGra
    ''' resets them before each subdivision, so they hold only the current scenario and building.
    ''' </summary>
    Private D_NTR As Integer, D_AREA(), D_DIST() As Single ' Numero de triangulos
    Private MG_Xante, MG_Yante As Single 'Coordenadas del sitio
    ''' <summary>
    ''' DivRecRH stops subdividing once the distance to the site exceeds FACT_MIN times the cell
    ''' size, or once the cell size falls below TAM_MIN.
    ''' </summary>
    Private FACT_MIN As Single = 1 ' Criterio para desarrollar el mallado
    Private TAM_MIN As Single = 0.5 ' Criterio para desarrollar el mallado
    ''' <summary>
    ''' Cells whose centroid is D_RMAX or farther from the site are dropped.
    ''' </summary>
    Private D_RMAX As Single = 30 ' Criterio para desarrollar el mallado

    ''' <summary>
    ''' Reads the source file, triangulates each outline, expands each triangle into MG_NMAGCAL
    ''' intensity levels with rates, and returns the scenario table; Pel receives one rate per
    ''' scenario, indexed from 1. The file is read as a skipped header line, then the source count.
    ''' Each source then gives a name line, a tab-separated line with node count, Alfa, frec1,
    ''' minimum and maximum intensity, and one tab-separated X Y line per node.
    ''' </summary>
    Public Function IniciaGranizo(ByRef Pel As RES_PEL) As DatosEscenarios

        Dim CadErr As String()
        Dim Archi As System.IO.FileStream
        Dim LectorArchivo As System.IO.StreamReader
        ReDim CadErr(1)
        MG_NMAGCAL = 6
        CadErr(1) = IO.Path.Combine(systemPath, "System", "ERNGR1.nme")
        ' The stream is opened before the Try, so an open failure propagates without reaching the
        ' Finally. Once the stream is open, the reader and the stream are closed on every exit
        ' path.
        Archi = New System.IO.FileStream(CadErr(1), System.IO.FileMode.Open, System.IO.FileAccess.Read,
                                         System.IO.FileShare.Read)
        LectorArchivo = New System.IO.StreamReader(Archi)
        Try

            Dim Frecuencia As Double, NTRIANGULARES As Integer, Ka As String
            Dim NumSismos As Integer, LinSep As String
            Dim I, J, Kesce, i_triangu As Integer, contesc As Integer, kcon As Integer
            Dim pla, pls, ple, pli As Single
            Dim Tri3, NConT As Integer, X3, ArmX3 As Single, DelX3 As Single, Area As Single
            Dim IXY3() As Integer, XY(,) As Single, IXY() As Integer
            Dim Sum_Area As Single
            Dim Triang(4) As TIPO_Triangulo
            Dim NodMic As Integer, maxEsc As Integer
            Dim DatosFuentesFila As String()
            Dim kk, kff, k1 As Integer

            ' MG_NFuentes grows by each source's entry count before filling; contesc is the index
            ' just before the current source's first entry.
            MG_NFuentes = 0
            contesc = 0
            LectorArchivo.ReadLine()
            NumSismos = Convert.ToInt32(LectorArchivo.ReadLine().Trim())

            For kcon = 1 To NumSismos
                Ka = (LectorArchivo.ReadLine()).Trim()

                ' Splitting on tab with empty entries removed lets runs of tabs separate fields.
                ' The strings are then converted implicitly to the numeric variables.
                DatosFuentesFila = LectorArchivo.ReadLine().Split({Convert.ToChar(9)}, StringSplitOptions.RemoveEmptyEntries)

                NodMic = DatosFuentesFila(0)
                Dim Alfa, frec1, magmin, magMax As Single
                Alfa = DatosFuentesFila(1)
                frec1 = DatosFuentesFila(2)
                magmin = DatosFuentesFila(3)
                magMax = DatosFuentesFila(4)
                ' With six levels, minimum 2 and maximum 7, the spacing is 1, so the levels are 2,
                ' 3, 4, 5, 6 and 7.
                Dim deltmag As Single = (magMax - magmin) / (MG_NMAGCAL - 1)
                ' Alfa/frec1 times exp(-(M - magmin)/frec1) is the derivative of Alfa*(1 - exp(-(M
                ' - magmin)/frec1)), so the level rates below sum that density over the intensity
                ' range.
                Dim DeltaLamb As Single = Alfa / frec1

                ' Second indices are 1-based, and row 3 of XYA is Z, always 0 here. IXY3A has
                ' NodMic columns, more than the NodMic - 2 triangles Deldivide produces.
                Dim IXY3A(3, NodMic) As Integer, IXYA(NodMic) As Integer, XYA(3, NodMic) As Single
                Dim iaux As String()
                For i_triangu = 1 To NodMic
                    iaux = LectorArchivo.ReadLine().Split({Convert.ToChar(9)}, StringSplitOptions.RemoveEmptyEntries)
                    XYA(1, i_triangu) = iaux(0)
                    XYA(2, i_triangu) = iaux(1)
                    XYA(3, i_triangu) = 0
                    ' IXYA starts as the list of node numbers in file order. Deldivide consumes
                    ' it, zeroing slots as vertices are cut off.
                    IXYA(i_triangu) = i_triangu
                Next
                Dim AreaTot As Single = 0
                ' For N nodes Deldivide makes N - 2 triangles, e.g. a 5-node outline gives 3
                ' triangles and 18 entries.
                Deldivide(NodMic, IXYA, XYA, NTRIANGULARES, IXY3A)
                MG_NFuentes = MG_NFuentes + NTRIANGULARES * MG_NMAGCAL
                ' Preserve keeps the earlier sources' entries; the array is 1-based, so its upper
                ' bound equals the count.
                ReDim Preserve MG_FUENTES(MG_NFuentes)
                Dim contsubI As Integer = 0
                ' Only Triang(1) serves as scratch. TIPO_Triangulo is a structure, so each entry
                ' receives its own copy.
                For Tri3 = 1 To NTRIANGULARES
                    Triang(1).CoorPto1.X = XYA(1, IXY3A(1, Tri3))
                    Triang(1).CoorPto1.Y = XYA(2, IXY3A(1, Tri3))
                    Triang(1).CoorPto1.Z = XYA(3, IXY3A(1, Tri3))
                    Triang(1).CoorPto2.X = XYA(1, IXY3A(2, Tri3))
                    Triang(1).CoorPto2.Y = XYA(2, IXY3A(2, Tri3))
                    Triang(1).CoorPto2.Z = XYA(3, IXY3A(2, Tri3))
                    Triang(1).CoorPto3.X = XYA(1, IXY3A(3, Tri3))
                    Triang(1).CoorPto3.Y = XYA(2, IXY3A(3, Tri3))
                    Triang(1).CoorPto3.Z = XYA(3, IXY3A(3, Tri3))
                    ' Area is assigned here because the vertex fields were set directly rather
                    ' than through Llenar.
                    Triang(1).area = AREA3D(Triang(1))
                    AreaTot = AreaTot + Triang(1).area

                    Dim CentroTr As Punto
                    CentroTr = CENTROI(Triang(1))
                    For N_Ener = 1 To MG_NMAGCAL
                        contsubI = contsubI + 1
                        MG_FUENTES(contesc + contsubI).Nombre =
                            Trim(Str(contesc + contsubI)) & "  " & Ka
                        MG_FUENTES(contesc + contsubI).Tf = Triang(1)
                        MG_FUENTES(contesc + contsubI).CoorCentroide = CentroTr
                        Dim MagMed As Single = magmin + (N_Ener - 1) * deltmag
                        MG_FUENTES(contesc + contsubI).Intensidad = MagMed
                        ' Trapezoidal weights: the first and last levels carry half a step.
                        ' Example with deltmag 1, Alfa 0.5 and frec1 1: level 1 gets 0.25 and
                        ' level 2 gets 0.5*exp(-1) ≈ 0.184.
                        Select Case N_Ener
                            Case 1, MG_NMAGCAL
                                MG_FUENTES(contesc + contsubI).Frec = deltmag * DeltaLamb * Math.Exp(-(MagMed - magmin) / frec1) / 2
                            Case Else
                                MG_FUENTES(contesc + contsubI).Frec = deltmag * DeltaLamb * Math.Exp(-(MagMed - magmin) / frec1)
                        End Select
                    Next
                Next

                contsubI = 0
                ' A second pass is needed because AreaTot is known only after every triangle is
                ' seen. It shares each level's rate among the triangles in proportion to area, and
                ' the shares sum to 1, so each level's total over the outline is unchanged.
                For Kesce = 1 To NTRIANGULARES * MG_NMAGCAL
                    contsubI = contsubI + 1
                    MG_FUENTES(contesc + contsubI).Frec = MG_FUENTES(contesc + contsubI).Frec *
                                                          MG_FUENTES(contesc + contsubI).Tf.area / AreaTot
                Next

                ' The next source's block starts right after this one.
                contesc = contesc + NTRIANGULARES * MG_NMAGCAL
            Next

            Pel.Initialize(MG_NFuentes)
            Pel.NESC = MG_NFuentes
            ' Guardando los datos de las fuentes en la estructura DatosEscenarios
            Dim D_Escenarios As DatosEscenarios
            ReDim D_Escenarios.MagnCatInt(MG_NFuentes - 1), D_Escenarios.Coordenadas(MG_NFuentes - 1),
                D_Escenarios.NombreFuente(MG_NFuentes - 1)

            ' Pel.Frec runs from 1 like MG_FUENTES, while the returned arrays are 0-based, hence k
            ' - 1.
            For k = 1 To MG_NFuentes
                Pel.Frec(k) = MG_FUENTES(k).Frec
                D_Escenarios.MagnCatInt(k - 1) = MG_FUENTES(k).Intensidad
                D_Escenarios.Coordenadas(k - 1).X = MG_FUENTES(k).CoorCentroide.X
                D_Escenarios.Coordenadas(k - 1).Y = MG_FUENTES(k).CoorCentroide.Y
                ' Display name: running index, source name, intensity and centroid.
                D_Escenarios.NombreFuente(k - 1) = MG_FUENTES(k).Nombre & " Int=" & CStr(MG_FUENTES(k).Intensidad) & " (" &
                                                   CStr(MG_FUENTES(k).CoorCentroide.X) & "  " &
                                                   CStr(MG_FUENTES(k).CoorCentroide.Y) & ")"
            Next

            MG_Xante = 0
            MG_Yante = 0


            Return D_Escenarios
        Finally
            LectorArchivo.Close()
            Archi.Close()
        End Try
    End Function

    Public Function CierraGranizo() As Boolean


    End Function

    Public Function PreparaEscGra(ByVal Kesce As Integer) As Boolean
        Dim Vul As Single


    End Function

    ''' <summary>
    ''' Damage ratio for intensity Gam. It is 0 at Gam = 0, exactly 0.5 at Gam = GamBar, and tends
    ''' to 1 as Gam grows; Rho sets the steepness. Example: GamBar 1694, Rho 2.9119 and Gam 847 give
    ''' 0.5^2.9119 ≈ 0.133, so damage is 1 - 0.5^0.133 ≈ 0.088.
    ''' </summary>
    Public Function VulneGra(ByVal Gam As Double, ByVal GamBar As Double, ByVal Rho As Double) As Double
        Return 1 - 0.5 ^ ((Gam / GamBar) ^ Rho)
    End Function

    ''' <summary>
    ''' Expected loss and variance for one building under scenario Kesce, per category in
    ''' PR.rubro(1..4) and in total in perbruta. IniciaGranizo must have filled MG_FUENTES first.
    ''' This overwrites the shared D_ cell lists and the site coordinates.
    ''' </summary>
    Public Sub CalPerGra(ByVal Edificio As DATOS_EDIFICIO, ByVal Kesce As Integer, ByVal PR As DIST_RUBRO, ByRef perbruta As DIST_PERDIDA)
        'Calcula la perdida total bruta para un escenario determinado
        'Los Daños Relativos se calcula a nivel escenario, el MRF se calcula para cada edificio

        FacRubro.Cont = 1.2
        ' Contents damage is taken as 1.2 times the computed ratio, while the Cons and Conv
        ' categories use the ratio unchanged; any scaled ratio above 1 is capped further down.
        FacRubro.Cons = 1
        FacRubro.Conv = 1

        Dim k1 As Double, k2 As Double, s1 As Double, s2 As Double
        Dim Alfa1 As Double
        Dim MRFEst As Double, VARMRFEst As Double
        Dim MRFCont As Double, VARMRFCont As Double
        Dim MRFCons As Double, VARMRFCons As Double
        Dim MRFConv As Double, VARMRFConv As Double
        Dim EP As Double, VarP As Double
        Const Nvar As Short = 2 ' Varibles primarias 2 costo y tiempo
        ' Slots 1..Nvar receive the two concentration points and their weights from DosConcLN.
        Dim SALLAND(Nvar) As Double
        Dim SALLW(Nvar) As Double ' Posiciones de memoria Weibull
        Dim EPX(Nvar) As Double ' Esperanza de las variables primarias
        Dim DATOSGranizo As ParamProb 'Estructura de datos que devuelve la función CombinaMedia
        Dim NoPisos As Integer
        Dim i_rub, ItriL, XU As Short
        'Parametros para el rubro Contenido
        Dim GamBarCO, rhoCO, GamBarOb, rhoOb As Double
        GamBarCO = 1694 ' Media del parámetro gammainverso
        rhoCO = 2.9119 ' Parámetro rho de la vulnerabilidad
        NoPisos = Edificio.NoPisos
        ' Roof type selects the curve for one storey, and the remaining storeys use the
        ' GamBarCO/rhoCO curve. Alfa1 is 0.06 in every branch.
        If Edificio.TipoCubierta = 2 Then ' Criterios de wood
            GamBarOb = 1694 ' Media del parámetro gammainverso
            rhoOb = 2.9119 ' Parámetro rho de la vulnerabilidad
            Alfa1 = 0.06
        Else
            If Edificio.TipoCubierta = 1 Then 'Criterios de ATC-13
                GamBarOb = 2639 ' Media del parámetro gammainverso
                rhoOb = 2.9241 ' Parámetro rho de la vulnerabilidad
                Alfa1 = 0.06
            Else   ' Criterios de ATC-13-LS 
                GamBarOb = 2639 ' Media del parámetro gammainverso
                rhoOb = 3.35 ' Parámetro rho de la vulnerabilidad
                Alfa1 = 0.06
            End If
        End If
        ' Reset the shared cell list before DivRecRH appends to it; slot 0 is unused.
        D_NTR = 0
        ReDim D_DIST(1), D_AREA(1)
        D_XSITIO = Edificio.Posicion.X
        D_YSitio = Edificio.Posicion.Y

        ' Fills D_NTR, D_AREA and D_DIST with the cells of the scenario triangle that lie near the
        ' building.
        DivRecRH(MG_FUENTES(Kesce).Tf)

        ' No cell lies within D_RMAX of the site, so the scenario gives zero loss.
        If D_NTR = 0 Then
            perbruta.Llena(0, 0, 0, 0, 1, 0)
        Else
            Dim AreaTotal As Double, Xgran As Double, omega(D_NTR) As Double
            Dim EPLOSSSUB_Inm() As Double, VARPLOSSSUB_Inm() As Double
            Dim EPLOSSSUB_obj() As Double, VARPLOSSSUB_obj() As Double
            Dim EPLOSSSUB_Cont() As Double, VARPLOSSSUB_Cont() As Double
            Dim EPLOSSSUB_co() As Double, VARPLOSSSUB_co() As Double
            Dim EPLOSSSUB_conv() As Double, VARPLOSSSUB_conv() As Double
            Dim EPLOSSSUB() As Double

            AreaTotal = 0
            For i_rub = 1 To D_NTR
                AreaTotal = AreaTotal + D_AREA(i_rub)
            Next i_rub
            ' omega weights each cell by its share of the kept area; the weights sum to 1.
            For i_rub = 1 To D_NTR
                omega(i_rub) = D_AREA(i_rub) / AreaTotal
            Next i_rub

            ' Each cell owns Nvar consecutive slots starting at Nvar*(cell - 1) + 1, e.g. cell 3
            ' uses slots 5 and 6. ReDim sets every slot to 0, so the categories a zero-intensity
            ' cell never writes stay 0.
            ReDim EPLOSSSUB_obj(Nvar * D_NTR), VARPLOSSSUB_obj(Nvar * D_NTR)
            ReDim EPLOSSSUB_Inm(Nvar * D_NTR), VARPLOSSSUB_Inm(Nvar * D_NTR)
            ReDim EPLOSSSUB_Cont(Nvar * D_NTR), VARPLOSSSUB_Cont(Nvar * D_NTR)
            ReDim EPLOSSSUB_co(Nvar * D_NTR), VARPLOSSSUB_co(Nvar * D_NTR)
            ReDim EPLOSSSUB_conv(Nvar * D_NTR), VARPLOSSSUB_conv(Nvar * D_NTR)
            ReDim EPLOSSSUB(Nvar * D_NTR)

            For ItriL = 1 To D_NTR 'ciclo para la amenaza
                XU = Nvar * (ItriL - 1)
                Xgran = D_DIST(ItriL)
                ' Attenuated intensity at the cell: the scenario intensity times
                ' exp(-0.06*distance^2.2). Example: at distance 5 the factor is exp(-0.06*34.49) ≈
                ' 0.126.
                s1 = MG_FUENTES(Kesce).Intensidad * Math.Exp(-0.06 * (Xgran ^ 2.2))
                If s1 < 0.00001 Then
                    s1 = 0
                    s2 = 0
                End If
                ' The standard deviation is sqrt(0.1) times the mean, a coefficient of variation
                ' of about 0.316. When s1 was cut to 0 this also gives 0.
                s2 = Math.Sqrt(0.1) * s1
                ' Negligible intensity: both points carry zero loss, but their weights still add
                ' up to the cell's omega, so the weight vector keeps its total.
                If s1 = 0 And s2 = 0 Then
                    For i_rub = 1 To Nvar
                        EPLOSSSUB_obj(XU + i_rub) = 0
                        VARPLOSSSUB_obj(XU + i_rub) = 0
                        EPLOSSSUB(XU + i_rub) = 1 / Nvar * omega(ItriL)
                    Next i_rub
                Else
                    ' Log-space mean and standard deviation of a lognormal with mean s1 and
                    ' standard deviation s2. Because s2^2 = 0.1*s1^2, k2 = sqrt(ln 1.1) ≈ 0.309
                    ' for every cell and k1 = ln(s1/sqrt(1.1)); e.g. s1 = 100 gives k1 ≈ 4.557.
                    k1 = Math.Log(s1 ^ 2 / (Math.Sqrt(s2 ^ 2 + s1 ^ 2)))
                    k2 = Math.Sqrt(Math.Log((s2 / s1) ^ 2 + 1))
                    ' Replaces the lognormal intensity by two points whose weights reproduce its
                    ' moments.
                    DosConcLN(k1, k2, SALLAND(1), SALLAND(2), SALLW(1), SALLW(2))
                    For i_rub = 1 To Nvar

                        ' Storey-weighted damage ratio: NoPisos - 1 storeys follow the GamBarCO
                        ' curve and one storey the roof-type curve. With a single storey only the
                        ' roof curve counts.
                        EPX(i_rub) = ((NoPisos - 1) * VulneGra(SALLAND(i_rub), GamBarCO, rhoCO) +
                                      VulneGra(SALLAND(i_rub), GamBarOb, rhoOb)) / NoPisos
                        ' Llenando el vector de medias para combinar las pérdidas
                        MRFEst = EPX(i_rub) * Edificio.Equivalente.Asegurable * Edificio.PesoInm
                        ' The variance 16*Alfa1*b^2*(1 - b)^2 vanishes at b = 0 and b = 1 and
                        ' peaks at b = 0.5 with 16*0.06*0.0625 = 0.06. It is then scaled by the
                        ' category's squared exposure.
                        VARMRFEst = 16 * Alfa1 * (EPX(i_rub) ^ 2) * (1 - EPX(i_rub)) ^ 2
                        VARMRFEst = VARMRFEst * (Edificio.Equivalente.Asegurable * Edificio.PesoInm) ^ 2
                        ' Once the scaled ratio exceeds 1, the category loses its whole exposure
                        ' with no spread. For contents this happens when EPX exceeds 1/1.2 ≈
                        ' 0.833.
                        If EPX(i_rub) * FacRubro.Cont <= 1 Then
                            MRFCont = EPX(i_rub) * FacRubro.Cont * Edificio.Equivalente.Asegurable * Edificio.PesoCont
                            VARMRFCont = 16 * Alfa1 * (EPX(i_rub) * FacRubro.Cont) ^ 2 *
                                         (1 - EPX(i_rub) * FacRubro.Cont) ^
                                         2
                            VARMRFCont = VARMRFCont * (Edificio.Equivalente.Asegurable * Edificio.PesoCont) ^ 2
                        Else
                            MRFCont = Edificio.Equivalente.Asegurable * Edificio.PesoCont
                            VARMRFCont = 0
                        End If
                        If EPX(i_rub) * FacRubro.Cons <= 1 Then
                            MRFCons = EPX(i_rub) * FacRubro.Cons * Edificio.Equivalente.Asegurable * Edificio.PesoConsec
                            VARMRFCons = 16 * Alfa1 * (EPX(i_rub) * FacRubro.Cons) ^ 2 *
                                         (1 - EPX(i_rub) * FacRubro.Cons) ^
                                         2
                            VARMRFCons = VARMRFCons * (Edificio.Equivalente.Asegurable * Edificio.PesoConsec) ^ 2
                        Else
                            MRFCons = Edificio.Equivalente.Asegurable * Edificio.PesoConsec
                            VARMRFCons = 0
                        End If
                        If EPX(i_rub) * FacRubro.Conv <= 1 Then
                            MRFConv = EPX(i_rub) * FacRubro.Conv * Edificio.Equivalente.Asegurable * Edificio.PesoConvenio
                            VARMRFConv = 16 * Alfa1 * (EPX(i_rub) * FacRubro.Conv) ^ 2 *
                                         (1 - EPX(i_rub) * FacRubro.Conv) ^
                                         2
                            VARMRFConv = VARMRFConv * (Edificio.Equivalente.Asegurable * Edificio.PesoConvenio) ^ 2
                        Else
                            MRFConv = Edificio.Equivalente.Asegurable * Edificio.PesoConvenio
                            VARMRFConv = 0
                        End If
                        EPLOSSSUB_Inm(XU + i_rub) = MRFEst
                        EPLOSSSUB_Cont(XU + i_rub) = MRFCont
                        EPLOSSSUB_co(XU + i_rub) = MRFCons
                        EPLOSSSUB_conv(XU + i_rub) = MRFConv
                        VARPLOSSSUB_Inm(XU + i_rub) = VARMRFEst
                        VARPLOSSSUB_Cont(XU + i_rub) = VARMRFCont
                        VARPLOSSSUB_co(XU + i_rub) = VARMRFCons
                        VARPLOSSSUB_conv(XU + i_rub) = VARMRFConv
                        ' Slot weight = cell share times concentration weight, so the weights over
                        ' all slots sum to 1 whenever DosCon returns nonzero weights.
                        EPLOSSSUB(XU + i_rub) = omega(ItriL) * SALLW(i_rub)
                    Next i_rub
                End If
            Next ItriL

            ' CombinaMedia receives the slot count, the per-slot means and variances, and the
            ' shared weights; its EP and VarP become the category's result, and Exp is set to the
            ' category exposure.
            DATOSGranizo = CombinaMedia(CShort(D_NTR * Nvar), EPLOSSSUB_Inm, VARPLOSSSUB_Inm, EPLOSSSUB)
            EP = DATOSGranizo.EP
            VarP = DATOSGranizo.VarP
            DATOSGranizo.Exp = Edificio.Equivalente.Asegurable * Edificio.PesoInm
            PR.rubro(1).Llena(EP, VarP, Math.Sqrt(VarP), DATOSGranizo.Exp, 0, 0)
            DATOSGranizo = CombinaMedia(CShort(D_NTR * Nvar), EPLOSSSUB_Cont, VARPLOSSSUB_Cont, EPLOSSSUB)
            EP = DATOSGranizo.EP
            VarP = DATOSGranizo.VarP
            DATOSGranizo.Exp = Edificio.Equivalente.Asegurable * Edificio.PesoCont
            PR.rubro(2).Llena(EP, VarP, Math.Sqrt(VarP), DATOSGranizo.Exp, 0, 0)
            DATOSGranizo = CombinaMedia(CShort(D_NTR * Nvar), EPLOSSSUB_co, VARPLOSSSUB_co, EPLOSSSUB)
            EP = DATOSGranizo.EP
            VarP = DATOSGranizo.VarP
            DATOSGranizo.Exp = Edificio.Equivalente.Asegurable * Edificio.PesoConsec
            PR.rubro(3).Llena(EP, VarP, Math.Sqrt(VarP), DATOSGranizo.Exp, 0, 0)
            DATOSGranizo = CombinaMedia(CShort(D_NTR * Nvar), EPLOSSSUB_conv, VARPLOSSSUB_conv, EPLOSSSUB)
            EP = DATOSGranizo.EP
            VarP = DATOSGranizo.VarP
            DATOSGranizo.Exp = Edificio.Equivalente.Asegurable * Edificio.PesoConvenio
            PR.rubro(4).Llena(EP, VarP, Math.Sqrt(VarP), DATOSGranizo.Exp, 0, 0)
            ' Calculando perdidas total
            EP = PR.rubro(1).EP + PR.rubro(2).EP + PR.rubro(3).EP + PR.rubro(4).EP
            ' Total variance adds the categories' standard deviations before squaring, treating
            ' them as fully correlated; deviations 3 and 4 give 49 rather than 25.
            VarP = (Math.Sqrt(PR.rubro(1).Var) + Math.Sqrt(PR.rubro(2).Var) + Math.Sqrt(PR.rubro(3).Var) +
                    Math.Sqrt(PR.rubro(4).Var)) ^ 2
            DATOSGranizo.Exp = PR.rubro(1).Exp + PR.rubro(2).Exp + PR.rubro(3).Exp + PR.rubro(4).Exp
            perbruta.Llena(EP, VarP, Math.Sqrt(VarP), DATOSGranizo.Exp, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Computes E[X^k] = exp(k*m + k^2*s^2/2) for k = 1, 2, 3, the raw moments of a variable whose
    ''' logarithm has mean m and standard deviation s. Example: m = 0 and s = 1 give about 1.649,
    ''' 7.389 and 90.02.
    ''' </summary>
    Public Sub DosConcLN(ByVal m As Double, ByVal s As Double, ByRef x1 As Double, ByRef x2 As Double,
                         ByRef omega1 As Double, ByRef omega2 As Double)
        'Calcula dos concentraciones y sus pesos para una distribución lognormal
        'm: Media de la variable distribuida lognormalmente
        's: Desviación estándar de la variable distribuida lognormalmente
        'x(1),x(2): Puntos de concentración
        'omega(1), omega(2): pesos asociados a los puntos de concentración
        Dim M1 As Double, M2 As Double, M3 As Double
        M1 = Math.Exp(m + (s ^ 2) / 2) ' Media de la variable
        M2 = Math.Exp(2 * m + 2 * (s ^ 2)) ' Media de la variable al cuadrado
        M3 = Math.Exp(3 * m + 4.5 * (s ^ 2)) ' Media de la variable al cubo

        DosCon(M1, M2, M3, x1, x2, omega1, omega2)
    End Sub

    ''' <summary>
    ''' Each loop pass calls Delsplit on a list of kk remaining vertices, and each call removes one
    ''' vertex, so the counts stay in step. m ends at N - 2 for N &gt;= 3 and at 0 otherwise.
    ''' Passing the copy i leaves N itself unchanged.
    ''' </summary>
    Public Sub Deldivide(ByRef N As Integer, ByRef Ixy() As Integer,
                         ByRef xy(,) As Single, ByRef m As Integer, ByRef Ixy3(,) As Integer)
        'Subrutina que descompone en m triángulos a partir de un conjunto de N puntos
        'Output: número de triángulos creados (m)
        'Usa: subrutina Delsplit
        'Asume:
        '   (1) Los n puntos son escogidos en sentido de las manecillas del reloj
        '   (2) El vector ixy (de dimensión igual al número de puntos) contiene la lista
        '   ordenada de los n puntos tomada en cuenta   (3) Los puntos interiores son incluidos en la lista
        '   con valores ixy distintos de cero
        '   (4) La matriz ixy3 contiene la lista ordenada de los 3 vértices de cada
        'triángulo de salida
        m = 0
        For kk = N To 3 Step -1
            Dim i As Integer = kk
            m = m + 1
            Delsplit(i, Ixy, xy, Ixy3, m)
        Next kk
    End Sub

    ''' <summary>
    ''' Records one triangle in column nCol of Ixy3 and removes one vertex from the list Ixy(1..N).
    ''' With three vertices left, it takes them all and zeroes the list.
    ''' </summary>
    Public Sub Delsplit(ByRef N As Integer, ByRef Ixy() As Integer,
                        ByRef xy(,) As Single, ByRef Ixy3(,) As Integer, ByRef nCol As Integer)
        Dim i_vs_1, i, i_vs1, i1, i2, i3, i4, i5, I6 As Integer, idel As Integer
        If N = 3 Then
            Ixy3(1, nCol) = Ixy(1)
            Ixy3(2, nCol) = Ixy(2)
            Ixy3(3, nCol) = Ixy(3)
            Ixy(1) = 0
            Ixy(2) = 0
            Ixy(3) = 0
            N = 0
        Else
            'finde Delaunay triangle
            For i = 1 To N
                ' Neighbours wrap around the list: for N = 5, i = 1 gives the triangle (5, 1, 2)
                ' and i = 5 gives (4, 5, 1).
                i_vs_1 = i - 1
                If (i_vs_1 <= 0) Then i_vs_1 = i_vs_1 + N
                i_vs1 = i + 1
                If (i_vs1 > N) Then i_vs1 = i_vs1 - N
                i1 = Ixy(i_vs_1)
                i2 = Ixy(i)
                i3 = Ixy(i_vs1)

                ' Only a triangle rated 1 or 2 is cut, and the scan stops at the first such
                ' vertex.
                Delaunay(N, Ixy, xy, i1, i2, i3, idel)

                If (idel = 1 Or idel = 2) Then
                    i4 = Ixy(i_vs_1)
                    i5 = Ixy(i)
                    I6 = Ixy(i_vs1)
                    Ixy3(1, nCol) = Ixy(i_vs_1)
                    Ixy3(2, nCol) = Ixy(i)
                    Ixy3(3, nCol) = Ixy(i_vs1)

                    ' Removing the middle vertex shifts the later entries left and zeroes the
                    ' freed last slot, so the list stays contiguous for the next call.
                    For j = i To N - 1
                        Ixy(j) = Ixy(j + 1)
                    Next j
                    Ixy(N) = 0
                    N = N - 1
                    Exit For
                End If
            Next i
        End If
    End Sub

    Public Sub Delaunay(ByRef N As Integer, ByRef Ixy() As Integer, ByRef xy(,) As Single,
                        ByRef j1 As Integer, ByRef j2 As Integer, ByRef j3 As Integer, ByRef idel As Integer)
        'Subrutina que calcula si tres vértices forman un triángulo “sano”
        'Output: 1 si el triángulo es Delaunay sin ningún vértice en su círculo circunscrito
        '        2 si el triángulo es Delaunay con algún vértice sobre su círculo circunscrito
        '        3 si el triángulo no es Delaunay
        '        4 ó 5 si los vértices son colineales o van en sentido horario
        'Usa: subrutina Circum
        Dim X1, Y1, X2, Y2, X3, Y3, X0, Y0, rsq, a1, a2, a3, a4, a5, a6, d1, d2, d3 As Single
        Dim i_vs1 As Integer
        X1 = xy(1, j1)
        X2 = xy(1, j2)
        X3 = xy(1, j3)
        Y1 = xy(2, j1)
        Y2 = xy(2, j2)
        Y3 = xy(2, j3)
        a1 = X3 - X2
        a2 = X1 - X3
        a3 = X2 - X1
        a4 = X3 + X2
        a5 = X1 + X3
        a6 = X2 + X1
        d1 = Y3 - Y2
        d2 = Y1 - Y3
        d3 = Y2 - Y1
        Dim e1 As Single = Y3 + Y2
        Dim e2 As Single = Y1 + Y3
        Dim e3 As Single = Y2 + Y1
        Dim deter1 As Single = a1 * e1 - d1 * a4
        Dim deter2 As Single = a2 * e2 - d2 * a5
        Dim deter3 As Single = a3 * e3 - d3 * a6
        ' d is the signed area: the three terms sum to minus four times it. Example: (0,0), (1,0),
        ' (0,1) give terms -2, 0 and 0, so d = 0.5 > 0 and the vertices run counter-clockwise.
        Dim d As Single = CSng(-0.25 * (deter1 + deter2 + deter3))
        If d < 0 Then
            idel = 5
            'clock wise
        End If
        If d = 0 Then
            idel = 4
        End If
        If d > 0 Then
            idel = 3
            'Anticlockwise
        End If
        ' Circum runs for every orientation, but its result is used only when idel is 3.
        Call Circum(X1, Y1, X2, Y2, X3, Y3, X0, Y0, rsq)
        If idel > 3 Then
            Exit Sub
        Else
            ' rsq = -999 is Circum's marker for collinear points; the triangle is rated 3.
            If rsq = -999 Then GoTo 150
            ' Every vertex still in the list is tested. Points at the same coordinates as a corner
            ' are skipped, so duplicates do not count as lying on the circle.
            For j = 1 To N
                i_vs1 = Ixy(j)
                If (xy(1, i_vs1) = xy(1, j1) And xy(2, i_vs1) = xy(2, j1)) Then GoTo 10
                If (xy(1, i_vs1) = xy(1, j2) And xy(2, i_vs1) = xy(2, j2)) Then GoTo 10
                If (xy(1, i_vs1) = xy(1, j3) And xy(2, i_vs1) = xy(2, j3)) Then GoTo 10

                Dim xr As Single = xy(1, i_vs1) - X0
                Dim yr As Single = xy(2, i_vs1) - Y0
                Dim d2r As Single = xr * xr + yr * yr
                ' A point strictly inside the circumcircle rejects the triangle; a point exactly
                ' on it, by single-precision equality, marks code 2.
                If d2r < rsq Then GoTo 150
                If d2r = rsq Then idel = 2
10:         Next j
            ' idel is still 3 here unless some point lay on the circle.
            If idel <> 2 Then idel = 1 ' means Delaunay triangle
            Exit Sub
        End If
150:
        idel = 3
    End Sub

    ''' <summary>
    ''' Intersects the perpendicular bisectors of sides 1-3 and 1-2 by Cramer's rule. deter is the
    ''' cross product of those sides and is zero for collinear points, which leaves the -999
    ''' markers. Example: (0,0), (2,0), (0,2) give deter = -4, centre (1,1) and rsq = 2, the squared
    ''' distance to point 1.
    ''' </summary>
    Public Sub Circum(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single,
                      ByVal Y2 As Single, ByVal X3 As Single, ByVal Y3 As Single, ByRef x0 As Single,
                      ByRef y0 As Single, ByRef rsq As Single)
        'Subrutina que calcula el centro y radio del círculo que pasa por tres vértices ó puntos
        'Output: x0, y0 --> Coordenadas Centro círculo
        'rsq --> Radio al cuadrado círculo
        x0 = -999
        y0 = -999
        rsq = -999
        Dim f1x As Single = CSng(0.5 * (X1 + X3))
        Dim f1y As Single = CSng(0.5 * (Y1 + Y3))
        Dim f1m As Single = X3 - X1
        Dim f1k As Single = Y3 - Y1
        Dim f2x As Single = CSng(0.5 * (X1 + X2))
        Dim f2y As Single = CSng(0.5 * (Y1 + Y2))
        Dim f2m As Single = X2 - X1
        Dim f2k As Single = Y2 - Y1
        Dim deter As Single = f1m * f2k - f2m * f1k
        If deter = 0 Then Exit Sub
        ' Each bisector is m*x + k*y = m*fx + k*fy, the dot product of the side direction with its
        ' midpoint. z and xc hold these right-hand sides.
        Dim z1 As Single = f1y * f1k + f1x * f1m
        Dim z2 As Single = f2y * f2k + f2x * f2m
        Dim xc1 As Single = f1x * f1m + f1y * f1k
        Dim xc2 As Single = f2x * f2m + f2y * f2k
        Dim a1 As Single = z1 * f2k - z2 * f1k
        Dim a2 As Single = xc1 * f2m - xc2 * f1m
        x0 = a1 / deter
        y0 = -a2 / deter
        Dim xr1 As Single = X1 - x0
        Dim xr2 As Single = X2 - x0
        Dim xr3 As Single = X3 - x0
        Dim yr1 As Single = Y1 - y0
        Dim yr2 As Single = Y2 - y0
        Dim yr3 As Single = Y3 - y0
        Dim d1 As Single = xr1 * xr1 + yr1 * yr1
        Dim d2 As Single = xr2 * xr2 + yr2 * yr2
        Dim d3 As Single = xr3 * xr3 + yr3 * yr3
        rsq = d1
        Return ' Solución General
    End Sub

    ''' <summary>
    ''' Point 4 is vertex 1, points 5 and 6 are the midpoints of sides 1-2 and 1-3, point 7 is
    ''' vertex 2, point 8 is the midpoint of side 2-3, and point 9 is vertex 3. T4(1), T4(2) and
    ''' T4(4) are the corner triangles at vertices 1, 2 and 3, and T4(3) is the middle one. Each has
    ''' a quarter of the parent's area, filled in by Llenar; T4 needs indices 1 to 4.
    ''' </summary>
    Public Sub Divide4(ByVal T As TIPO_Triangulo, ByRef T4() As TIPO_Triangulo)
        'Subrutina que divide un Triangulo (T) en cuatro triangulos más pequeños
        'Input: T -> Triangulo a dividir
        'Output: T4() -> Arreglo con los cuatro triangulos pequeños
        '             x1 y1 z1
        '             x2 y2 z2
        '             x3 y3 z3
        '             1------2------3     u          y     v
        '             a     b     c     u     y     v     Z
        '             \  T1  /\  T3 /     v     Z     u     x
        '              \    /  \   /      w     x     w     y
        '             d \  / e  \ / f
        '                \/  T2  \/
        '                 4------5
        '                   g     h
        '                   \ T4  /
        '                    \   /
        '                     \ /
        '                      6
        '                      i
        '                      w
        '             x4 y4 z4
        '             x5 y5 z5
        '             x6 y6 z6
        Dim x1, x2, x3 As Single, x4, x5, x6 As Single
        Dim y1, y2, y3 As Single, y4, y5, y6 As Single
        Dim z1, z2, z3 As Single, z4, z5, z6 As Single
        Dim BMenosA, CMenosA, EMenosD, FMenosD, HMenosG, IMenosG As Single
        x1 = T.CoorPto1.X
        x2 = T.CoorPto2.X
        x3 = T.CoorPto3.X
        y1 = T.CoorPto1.Y
        y2 = T.CoorPto2.Y
        y3 = T.CoorPto3.Y
        z1 = T.CoorPto1.Z
        z2 = T.CoorPto2.Z
        z3 = T.CoorPto3.Z
        BMenosA = x2 - x1
        CMenosA = x3 - x1
        EMenosD = y2 - y1
        FMenosD = y3 - y1
        HMenosG = z2 - z1
        IMenosG = z3 - z1
        x4 = x1
        x5 = x1 + BMenosA / 2
        x6 = x1 + CMenosA / 2
        y4 = y1
        y5 = y1 + EMenosD / 2
        y6 = y1 + FMenosD / 2
        z4 = z1
        z5 = z1 + HMenosG / 2
        z6 = z1 + IMenosG / 2
        Dim x7 As Single = x2
        Dim x8 As Single = x1 + (CMenosA + BMenosA) / 2
        Dim x9 As Single = x3
        Dim y7 As Single = y2
        Dim y8 As Single = y1 + (FMenosD + EMenosD) / 2
        Dim y9 As Single = y3
        Dim z7 As Single = z2
        Dim z8 As Single = z1 + (IMenosG + HMenosG) / 2
        Dim z9 As Single = z3
        T4(4).Llenar(x6, y6, z6, x8, y8, z8, x9, y9, z9)
        T4(3).Llenar(x5, y5, z5, x8, y8, z8, x6, y6, z6)
        T4(2).Llenar(x5, y5, z5, x7, y7, z7, x8, y8, z8)
        T4(1).Llenar(x4, y4, z4, x5, y5, z5, x6, y6, z6)
    End Sub

    ''' <summary>
    ''' Mean of the vertices, written as vertex 1 plus a third of the two edge offsets; Z is 0
    ''' whatever the heights. Example: (0,0), (3,0), (0,6) give (1,2).
    ''' </summary>
    Public Function CENTROI(ByVal Tr As TIPO_Triangulo) As Punto
        'Calcula el centroide de un triángulo
        'Output: Coordenadas X, Y del centroide del triángulo
        Dim CenTri As Punto
        Dim Xk2k1, Xk3k1, Yk2k1, Yk3k1 As Single
        Xk2k1 = Tr.CoorPto2.X - Tr.CoorPto1.X
        Xk3k1 = Tr.CoorPto3.X - Tr.CoorPto1.X
        Yk2k1 = Tr.CoorPto2.Y - Tr.CoorPto1.Y
        Yk3k1 = Tr.CoorPto3.Y - Tr.CoorPto1.Y
        CenTri.X = Tr.CoorPto1.X + (Xk2k1 + Xk3k1) / 3
        CenTri.Y = Tr.CoorPto1.Y + (Yk2k1 + Yk3k1) / 3
        CenTri.Z = 0
        Return CenTri
    End Function

    ''' <summary>
    ''' Same formula as TIPO_Triangulo.Llenar, but the area is returned instead of stored. With all
    ''' Z equal, as in IniciaGranizo where Z is 0, only the term u9 is nonzero.
    ''' </summary>
    Public Function AREA3D(ByVal Tri As TIPO_Triangulo) As Single
        Dim X1 As Single = Tri.CoorPto1.X
        Dim X2 As Single = Tri.CoorPto2.X
        Dim X3 As Single = Tri.CoorPto3.X
        Dim Y1 As Single = Tri.CoorPto1.Y
        Dim Y2 As Single = Tri.CoorPto2.Y
        Dim Y3 As Single = Tri.CoorPto3.Y
        Dim Z1 As Single = Tri.CoorPto1.Z
        Dim Z2 As Single = Tri.CoorPto2.Z
        Dim Z3 As Single = Tri.CoorPto3.Z
        Dim u1 As Single = DISTAN(Y1, X1, Y1, X2, 0) * Math.Sign(X2 - X1)
        Dim u2 As Single = DISTAN(Y1, X1, Y2, X1, 0) * Math.Sign(Y2 - Y1)
        Dim u3 As Single = DISTAN(Y1, X1, Y1, X3, 0) * Math.Sign(X3 - X1)
        Dim u4 As Single = DISTAN(Y1, X1, Y3, X1, 0) * Math.Sign(Y3 - Y1)
        Dim u5 As Single = Z2 - Z1
        Dim u6 As Single = Z3 - Z1
        Dim u7 As Single = u2 * u6 - u4 * u5
        Dim u8 As Single = u3 * u5 - u1 * u6
        Dim u9 As Single = u1 * u4 - u3 * u2
        Dim A As Double = u7 * u7 + u8 * u8 + u9 * u9
        AREA3D = 0.5 * Math.Sqrt(A)
        Return (AREA3D)
    End Function

    ''' <summary>
    ''' Planar distance after multiplying the X difference by 105.42 and the Y difference by 111.3,
    ''' with H added as a third perpendicular component. Example: a Y difference of 1 alone with H =
    ''' 0 gives 111.3.
    ''' </summary>
    Public Function DISTAN(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single,
                           ByVal H As Single) As Single
        'Calcula distancia entre dos puntos, se puede incluir una altura H
        'Input: H: altura en kilométros de un punto
        'Asume: Las coordenadas X = Longitud y Y=Latitud
        Dim dx, dy As Single, u As Double

        dx = (X2 - X1) * 105.42
        dy = (Y2 - Y1) * 111.3
        u = dx * dx + dy * dy + H * H
        DISTAN = CSng(Math.Sqrt(u))
        Return DISTAN
    End Function

    ''' <summary>
    ''' Picks points x1 and x2 as roots of a quadratic whose discriminant is kai, and weights that
    ''' sum to 1 with weighted mean M1. A negative kai returns all zeros, which CalPerGra then
    ''' carries as zero weights. For raw moments, M1^2 - M2 is minus the variance.
    ''' </summary>
    Public Sub DosCon(ByVal M1 As Double, ByVal M2 As Double, ByVal M3 As Double, ByRef x1 As Double,
                      ByRef x2 As Double, ByRef omega1 As Double, ByRef omega2 As Double)
        'Calcula dos concentraciones a partir de los tres primeros momentos de una distribución
        'Se usa para desarrollar la integración de tres puntos
        '   M1: Primer momento
        '   M2: Segundo momento como proporción del cuadrado de M1
        '   M3: Tercer momento como proporción del cubo de M1
        Dim kai As Double
        kai = M3 ^ 2 - 6 * M3 * M2 * M1 - 3 * (M2 ^ 2) * (M1 ^ 2) + 4 * (M1 ^ 3) * M3 + 4 * M2 ^ 3
        If kai >= 0 Then
            x1 = 0.5 * (-M3 + M2 * M1 + kai ^ 0.5) / (M1 ^ 2 - M2)
            x2 = 0.5 * (-M3 + M2 * M1 - kai ^ 0.5) / (M1 ^ 2 - M2)
            omega2 = (x1 - M1) / (x1 - x2)
            omega1 = -(x2 - M1) / (x1 - x2)
        Else
            x1 = 0
            x2 = 0
            omega1 = 0
            omega2 = 0
        End If
    End Sub

    ''' <summary>
    ''' Refines a triangle around the site recursively. A triangle is kept whole when its centroid
    ''' is far relative to its size (distance/size &gt; FACT_MIN) or when it is already small (size
    ''' &lt; TAM_MIN); otherwise it is split in four and each child is handled the same way. Size is
    ''' the square root of the area and each split halves it, so recursion ends once size falls
    ''' below TAM_MIN. Example: area 100 at distance 5 gives size 10 and ratio 0.5, so it splits
    ''' into four cells of size 5.
    ''' </summary>
    Public Sub DivRecRH(ByVal Tri As TIPO_Triangulo)
        Dim Centr As Punto
        Dim DistSitio, dxy, RayT As Single, TriPeq(4) As TIPO_Triangulo
        Dim kesce2 As Short
        Centr = CENTROI(Tri)
        ' Centroid first and site second, matching DISTAN's X, Y parameter order.
        DistSitio = DISTAN(Centr.X, Centr.Y, D_XSITIO, D_YSitio, 0)
        dxy = Math.Sqrt(Tri.area)
        RayT = DistSitio / dxy
        If RayT > FACT_MIN Or dxy < TAM_MIN Then
            If DistSitio < D_RMAX Then
                D_NTR = D_NTR + 1
                ReDim Preserve D_AREA(D_NTR), D_DIST(D_NTR)
                ' dxy*dxy equals Tri.area, so the stored value is the cell's own area.
                D_AREA(D_NTR) = dxy * dxy
                D_DIST(D_NTR) = DistSitio
            End If
        Else
            Divide4(Tri, TriPeq)
            For kesce2 = 1 To 4
                DivRecRH(TriPeq(kesce2))
            Next
        End If
    End Sub

End Module
