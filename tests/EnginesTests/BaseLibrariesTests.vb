Imports WELTEZO.RandomFunctions
Imports WELTEZO.CopiaProfunda
Imports Crisis.Geometry
Imports WELTEZO.Herramientas
Imports WELTEZO.MetadatosCAPRA
Imports WELTEZO.MiniGraph
Imports Xunit

''' <summary>
''' Covers random variables and their concentrations, deep copies, date text, the ruin table,
''' metadata serialisation and curve interpolation.
''' </summary>
Public Class BaseLibrariesTests
    ' --- WELTEZO.RandomFunctions ---

    <Fact>
    Public Sub LognormalIntensityExceedanceAndTruncation()
        ' as an attenuation model returns it: median and standard deviation of the logarithm
        Dim V As New VariableAleatoria(TipoDistribucion.LogNormal)
        ' The median is 100 and the dispersion 0.6 is the deviation of ln X, so ProbEx at the
        ' median is 0.5.
        V.Central = 100 : V.Dispersion = 0.6
        Assert.Equal(0.5, V.ProbEx(100), 9)
        ' At 100·e^0.6 the standard normal variable is (ln X − ln 100)/0.6 = 1, so the exceedance
        ' is 1 − Φ(1) ≈ 0.1587.
        Assert.Equal(1 - VariableAleatoria.FNorAc(1), V.ProbEx(100 * System.Math.Exp(0.6)), 9)
        Assert.Equal(0.1586553, 1 - VariableAleatoria.FNorAc(1), 6)
        ' An intensity of zero counts as always exceeded.
        Assert.Equal(1.0, V.ProbEx(0))
        ' truncated one dispersion above the median: nothing exceeds it, the rest is rescaled
        V.Truncada = True : V.Xmin = 0 : V.Xmax = 100 * System.Math.Exp(0.6)
        Assert.Equal(0.0, V.ProbEx(V.Xmax))
        Assert.Equal((VariableAleatoria.FNorAc(1) - 0.5) / VariableAleatoria.FNorAc(1), V.ProbEx(100), 9)
    End Sub

    <Fact>
    Public Sub TruncatedGaussianMagnitudeAsTheCharacteristicSeismicity()
        Dim Dt As New VariableAleatoria(1)
        ' The results below pin these values: mean 7.5, deviation 0.5, and limits at 7 and 8.
        Dt.Llena(7.5, 0.5, 7.0, 8.0, 0, 1, True)
        Assert.Equal(TipoDistribucion.Normal, Dt.Tipo)
        Assert.Equal(1.0, Dt.ProbEx(6.9))
        ' The limits are symmetric about the mean, so exactly half of the truncated mass lies
        ' above 7.5.
        Assert.Equal(0.5, Dt.ProbEx(7.5), 9)
        Assert.Equal(0.0, Dt.ProbEx(8.0))
        Dim Sin As New VariableAleatoria(1) With {.Central = 7.5, .Dispersion = 0.5}
        ' Without truncation, 7.0 is one deviation below the mean, and the mass between 7 and 8 is
        ' Φ(1) − Φ(−1) ≈ 0.683.
        Assert.Equal(1 - VariableAleatoria.FNorAc(-1), Sin.ProbEx(7.0), 9)
        Assert.Equal(VariableAleatoria.FNorAc(1) - VariableAleatoria.FNorAc(-1), Sin.ProbNoEx(8.0) - Sin.ProbNoEx(7.0), 9)
    End Sub

    <Fact>
    Public Sub BetaLossFromMeanAndDeviation()
        Dim a, b As Double
        ' Beta(2,2): mean 1/2, variance 1/20
        VariableAleatoria.ObtenerAyBdeBeta(0.5, System.Math.Sqrt(0.05), a, b)
        Assert.Equal(2.0, a, 9) : Assert.Equal(2.0, b, 9)
        ' The Beta(2,2) distribution function is 3x² − 2x³, so at 0.25 it is 0.1875 − 0.03125 =
        ' 0.15625.
        Assert.Equal(0.15625, VariableAleatoria.BetaAcumulada(a, b, 0.25), 9)
        ' GAMMLN(5) is ln Γ(5) = ln 4! = ln 24.
        Assert.Equal(System.Math.Log(24), VariableAleatoria.GAMMLN(5), 9)
        Dim V As New VariableAleatoria
        V.Llena(0.5, System.Math.Sqrt(0.05), 0, 1, 1, TipoDistribucion.Beta_C_Tru, False)
        Assert.Equal(1 - 0.15625, V.ProbEx(0.25), 9)
        ' on a range other than [0, 1]
        V.Llena(5, 10 * System.Math.Sqrt(0.05), 0, 10, 1, TipoDistribucion.BetaGeneralizada, False)
        ' Mean and deviation are scaled by 10 onto [0, 10], so 2.5 maps to 0.25 and gives the same
        ' probability.
        Assert.Equal(1 - 0.15625, V.ProbEx(2.5), 9)
        ' no beta has this mean and deviation
        VariableAleatoria.ObtenerAyBdeBeta(0.5, 0.6, a, b)
        ' Here the variance is 0.36, above m(1−m) = 0.25, so the factor 0.25/0.36 − 1 is negative
        ' and a = b ≈ −0.153.
        Assert.True(a <= 0 And b <= 0)
    End Sub

    <Fact>
    Public Sub TwoConcentrationsAndTheirCombinationKeepMeanAndDeviation()
        Dim V As New VariableAleatoria(TipoDistribucion.Normal) With {.Central = 10, .Dispersion = 2}
        Dim C() As ProbabilityConcentration = V.SacaDosConcentraciones()
        ' The two points sit at mean ± deviation; the arrays start at index 1.
        Assert.Equal(8.0, C(1).Value) : Assert.Equal(12.0, C(2).Value)
        Assert.Equal(10.0, ProbabilityConcentration.MomentosDeConcentraciones(C, 1), 9)
        ' With equal weights the second moment is 0.5·64 + 0.5·144 = 104, which equals mean² +
        ' variance = 100 + 4.
        Assert.Equal(104.0, ProbabilityConcentration.MomentosDeConcentraciones(C, 2), 9)
        Dim L As New VariableAleatoria(TipoDistribucion.LogNormal) With {.Central = 10, .Dispersion = 0.5}
        C = L.SacaDosConcentraciones()
        ' For the lognormal the points are the median times e^(±dispersion).
        Assert.Equal(10 * System.Math.Exp(-0.5), C(1).Value, 9)
        Assert.Equal(10 * System.Math.Exp(0.5), C(2).Value, 9)
        ' losses at the two points, weighted as the evaluation does
        Dim vec(2) As VariableAleatoria
        vec(1) = New VariableAleatoria(TipoDistribucion.Beta) With {.Central = 0.1, .Dispersion = 0.05, .Peso = 0.25}
        vec(2) = New VariableAleatoria(TipoDistribucion.Beta) With {.Central = 0.3, .Dispersion = 0.1, .Peso = 0.75}
        Dim F As VariableAleatoria = VariableAleatoria.CombinaMedia(vec)
        ' The weighted mean is 0.25·0.1 + 0.75·0.3 = 0.25.
        Assert.Equal(0.25, F.Central, 9)
        ' Each part contributes variance plus mean squared, so m2 = 0.003125 + 0.075 = 0.078125
        ' and the deviation is sqrt(0.015625) = 0.125.
        Dim m2 As Double = 0.25 * (0.05 ^ 2 + 0.01) + 0.75 * (0.01 + 0.09)
        Assert.Equal(System.Math.Sqrt(m2 - 0.0625), F.Dispersion, 9)
        Assert.Equal(TipoDistribucion.Beta, F.Tipo)
    End Sub

    ' --- WELTEZO.CopiaProfunda ---

    <Fact>
    Public Sub SuperClonCopiesTheWholeGraph()
        Dim P As New Poligono(3)
        P.AddVertice(1, New PointType(0, 0, 0)) : P.AddVertice(2, New PointType(1, 0, 0)) : P.AddVertice(3, New PointType(0, 1, 0))
        P.Nombra("zona")
        Dim H As New Hashtable From {{"a", P}, {"b", P}}
        ' One polygon is stored under two keys, so the copy must duplicate it once and keep both
        ' keys on the same new object.
        Dim C As Hashtable = CopiaProfunda.SuperClon(Of Hashtable)(H)
        Dim Q As Poligono = CType(C("a"), Poligono)
        Q.Vertice(2).x = 5
        Q.AddVertice(4, New PointType(9, 9, 9))
        Assert.Equal(1.0, P.Vertice(2).x)
        Assert.Equal(3, P.Nver)
        Assert.Equal("zona", Q.NombrePol)
        ' a shared object stays shared inside the copy
        Assert.Same(C("a"), C("b"))
        Assert.NotSame(P, Q)
    End Sub

    ' --- WELTEZO.Herramientas ---

    <Fact>
    Public Sub DatesTravelThroughTextWhateverTheCulture()
        ' The culture is restored in Finally so that later tests on this thread see the original
        ' one.
        Dim Antes As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Dim F As New Date(2021, 3, 5, 14, 7, 9)
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
            Dim Texto As String = CHerramientas.FechaToString(F)
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-MX")
            ' Text written under en-US must read back under es-MX to the exact second.
            Assert.Equal(F, CHerramientas.StringToDate(Texto))
            ' day first, as the field tables give their limits
            Assert.Equal(New Date(2021, 3, 5), CHerramientas.StringToDate(" 05/03/2021 "))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Antes
        End Try
    End Sub

    <Fact>
    Public Sub RuinTableHasAColumnPerYear()
        Dim T As Data.DataTable = CHerramientas.CrearTablaProbabilidadQuiebra(New ArrayList From {10, 50})
        Dim Fila As Data.DataRow = T.NewRow
        Fila("Tr (Años)") = 100.0
        Fila("PML Tot. (%)") = "1.50 %"
        Fila(50 & " Años") = 0
        T.Rows.Add(Fila)
        ' Two fixed columns plus one per year in the list; the year columns start at index 2 and
        ' are named "N Años".
        Assert.Equal(4, T.Columns.Count)
        Assert.Equal("10 Años", T.Columns(2).ColumnName)
    End Sub

    ' --- WELTEZO.MetadatosCAPRA ---

    <Fact>
    Public Sub MetadataTravelsInsideAHazardFileHeader()
        Dim M As New MetaDatosCAPRA
        M.Title = "Sismo" : M.Organization = "Org" : M.ZipCode = "01000"
        ' bounds widen from a new record as AddScenario does
        M.WestBound = System.Math.Min(M.WestBound, -100.0) : M.EastBound = System.Math.Max(M.EastBound, -98.0)
        ' Min and Max widen the default bounds; the values read back below show that the defaults
        ' lay inside these limits.
        M.SouthBound = System.Math.Min(M.SouthBound, 18.0) : M.NorthBound = System.Math.Max(M.NorthBound, 20.0)
        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)
        M.escribirBinario(bw)
        ' Reading this short back right after leerBinario checks that the reader stops exactly at
        ' the end of the metadata.
        bw.Write(CShort(7))
        ms.Position = 0
        Dim br As New IO.BinaryReader(ms)
        Dim L As New MetaDatosCAPRA
        Assert.True(L.leerBinario(br))
        Assert.Equal(7S, br.ReadInt16)
        Assert.Equal(-100.0, L.WestBound) : Assert.Equal(20.0, L.NorthBound)
        Assert.Equal("Sismo", L.Title) : Assert.Equal("01000", L.ZipCode) : Assert.Equal("", L.Abstract)
        Assert.Equal(M.DateToString, L.DateToString)
        ' a stream that holds no metadata
        Assert.False(L.leerBinario(New IO.BinaryReader(New IO.MemoryStream(New Byte() {3, 65, 66, 67}))))
        Assert.False(L.leerBinario(New IO.BinaryReader(New IO.MemoryStream())))
        ' the copy is independent
        Dim C As MetaDatosCAPRA = M.SuperClon()
        C.Title = "otro"
        Assert.Equal("Sismo", M.Title)
        ' and it goes into the XML index of an AME
        Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(MetaDatosCAPRA))
        Dim sw As New IO.StringWriter
        xs.Serialize(sw, M)
        Dim X As MetaDatosCAPRA = CType(xs.Deserialize(New IO.StringReader(sw.ToString)), MetaDatosCAPRA)
        Assert.Equal("Org", X.Organization) : Assert.Equal(-98.0, X.EastBound)
    End Sub

    ' --- WELTEZO.MiniGraph ---

    <Fact>
    Public Sub CurveInterpolatesBothWays()
        ' site effects against period: rising then falling
        Dim S As New Curva(1, System.Drawing.Color.Azure)
        ' Index 0 of the arrays goes unused, leaving the points (0,1), (1,3) and (2,2). GetY
        ' interpolates linearly, so 0.5 gives 2, and it clamps outside the range to 1 and 2.
        S.SetValues({0.0, 0.0, 1.0, 2.0}, {0.0, 1.0, 3.0, 2.0}, 0)
        Assert.Equal(3, S.NumPuntos)
        Assert.Equal(2.0, S.GetY(0.5), 9)
        Assert.Equal(2.5, S.GetY(1.5), 9)
        Assert.Equal(1.0, S.GetY(-1.0))
        Assert.Equal(2.0, S.GetY(5.0))
        ' loss against exceedance rate, read backwards: the loss for a rate
        Dim PML As New Curva
        ' The points are (10, 0.1), (20, 0.01) and (40, 0.001). GetX is linear in the rate, so
        ' 0.055 lies halfway between 0.1 and 0.01 and gives 15. Rates above 0.1 or below 0.001
        ' clamp to 10 and 40.
        PML.SetValues({0.0, 10.0, 20.0, 40.0}, {0.0, 0.1, 0.01, 0.001})
        Assert.Equal(15.0, PML.GetX(0.055), 9)
        Assert.Equal(30.0, PML.GetX(0.0055), 9)
        Assert.Equal(10.0, PML.GetX(0.5))
        Assert.Equal(40.0, PML.GetX(0.0001))
        Assert.Equal(10.0, PML.Xmin) : Assert.Equal(0.1, PML.Ymax) : Assert.Equal(0.001, PML.Ymin)
    End Sub

    <Fact>
    Public Sub CurveFromAStartPointAndTheChartEnd()
        Dim C As New Curva(2, System.Drawing.Color.Black)
        ' Starting at index 2 keeps only (50, 2) and (500, 3).
        C.SetValues({0.0, 5.0, 50.0, 500.0}, {0.0, 1.0, 2.0, 3.0}, 2)
        Assert.Equal(2, C.NumPuntos)
        Assert.Equal(50.0, C.X(1))
        Dim G As New MiniGRAPH(2, System.Drawing.Color.DarkOrange, System.Drawing.Color.Beige, "0", "0.00", "Tr", "Loss")
        ' An empty graph has Xhi 0. After D is added, Xhi follows the largest x of any curve,
        ' which is 2000.
        Assert.Equal(0.0, G.Xhi)
        G.AddCurva(C)
        Dim D As New Curva
        D.SetValues({0.0, 1000.0, 2000.0}, {0.0, 1.0, 0.0})
        G.AddCurva(D)
        Assert.Equal(2000.0, G.Xhi)
    End Sub
End Class
