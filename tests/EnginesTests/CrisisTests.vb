Imports Crisis.Attenuation.Attenuation
Imports Crisis.GeneralFunctions
Imports Crisis.Geometry
Imports Crisis2008.Hipocentro
Imports Crisis2008.NewAttenuation.Parameters
Imports WELTEZO.AtenuacionDF
Imports WELTEZO.RandomFunctions
Imports Xunit

Public Class CrisisTests

    Private Shared Function Archivo(ByVal Nombre As String, ByVal Contenido As String) As String
        Dim Ruta As String = IO.Path.Combine(IO.Path.GetTempPath(), "crisis_" & Guid.NewGuid.ToString("N") & "_" & Nombre)
        IO.File.WriteAllText(Ruta, Contenido)
        Return Ruta
    End Function

    <Fact>
    Public Sub DescifraSplitsTheNumbersOfADataLine()
        ' The threshold line of a hazard data file (commas) and the distance line of a table (blanks).
        Dim v(10) As Object
        Assert.Equal(9, Text.Descifra("200, 0.5, 1.0, 100,200,500, 1000, 2000, 1", v))
        Assert.Equal(200.0, CDbl(v(1)))
        Assert.Equal(0.5, CDbl(v(2)))
        Assert.Equal(1, CInt(v(9)))
        Assert.Equal(4, Text.Descifra("   5.0" & vbTab & " 500   21  2  ", v))
        Assert.Equal(500.0, CDbl(v(2)))
        Assert.Equal(21, CInt(v(3)))
        ' A longer line than the array grows it
        Dim w(2) As Object
        Assert.Equal(4, Text.Descifra("1 2 3 4", w))
        Assert.Equal(4.0, CDbl(w(4)))
    End Sub

    <Fact>
    Public Sub AInterpolaFindsTheIntensityOfARateAtAndBetweenNodes()
        Dim x() As Double = {0, Math.Log(10), Math.Log(100), Math.Log(1000)}
        Dim y() As Double = {0, 0.1, 0.01, 0.001}
        Dim i As Integer
        Assert.Equal(100.0, Interpolation.AInterpola(x, y, 3, 0.01, i), 9)
        Assert.Equal(10.0, Interpolation.AInterpola(x, y, 3, 0.1, i), 9)
        ' Halfway in log rate is halfway in log intensity
        Assert.Equal(Math.Sqrt(100 * 1000), Interpolation.AInterpola(x, y, 3, 0.001 * Math.Sqrt(10), i), 6)
        Assert.Equal(2, i)
        ' Beyond the curve: no intensity reaches a larger rate; smaller rates stop at the last level
        Assert.Equal(0.0, Interpolation.AInterpola(x, y, 3, 0.5, i))
        Assert.Equal(1000.0, Interpolation.AInterpola(x, y, 3, 0.00001, i), 9)
    End Sub

    <Fact>
    Public Sub TableModelGivesIntensityAndDispersionForMagnitudeAndDistance()
        ' Magnitudes 4.5 and 8, distances 10 and 100 km; two periods with one sigma each.
        Dim Tabla As String = Archivo("tabla.atn",
            "4.5, 8.0, 2" & vbCrLf &
            "10, 100, 2" & vbCrLf &
            "0.0, 0.5" & vbCrLf & "100, 10" & vbCrLf & "1000, 100" & vbCrLf &
            "1.0, 0.6" & vbCrLf & "50, 5" & vbCrLf & "500, 50" & vbCrLf)
        Dim Ord(2) As Ordenadas
        Ord(1).Llena(1, 1000, 0.0, "gal")
        Ord(2).Llena(1, 1000, 1.0, "gal")
        Dim Modelo As New ModeloAtenuacion
        Modelo.NombreModelo = Tabla
        Assert.Equal("", Modelo.LeeTablaAtenuacion(Ord))
        Assert.Equal(2, Modelo.NumPeriodos)
        ' Middle of the cell in magnitude, log distance and period: the geometric mean of the corners.
        Dim A As VariableAleatoria = Modelo.Calaca(0.5, 6.25, Math.Sqrt(1000), 0)
        Assert.Equal(Math.Sqrt(100 * 50), A.Central, 6)
        Assert.Equal(0.55, A.Dispersion, 9)
        Assert.Equal(TipoDistribucion.LogNormal, A.Tipo)
        Assert.False(A.Truncada)
        ' At a node the table value comes back
        Assert.Equal(1000.0, Modelo.Calaca(0.0, 8.0, 10, 0).Central, 6)
        IO.File.Delete(Tabla)
        ' A table of one period serves the periods above it too
        Dim Uno As String = Archivo("uno.atn", "4.5, 8.0, 2" & vbCrLf & "10, 100, 2" & vbCrLf & "0.0, 0.5" & vbCrLf & "100, 10" & vbCrLf & "1000, 100" & vbCrLf)
        Dim Corto As New ModeloAtenuacion
        Corto.NombreModelo = Uno
        Corto.LeeTablaAtenuacion(Ord)
        Assert.Equal(1000.0, Corto.Calaca(1.0, 8.0, 10, 0).Central, 6)
        IO.File.Delete(Uno)
    End Sub

    <Fact>
    Public Sub BuiltInYoungsModelIsReadyWithoutATable()
        Dim Modelo As New ModeloAtenuacion
        Modelo.Initialize(0, 0, 0)
        Modelo.TipoBuiltIn = 4
        Modelo.CoefUnidades = 1
        ' Rock, interface event; magnitude 7 at 50 km with the focus 30 km deep
        Dim A As VariableAleatoria = Modelo.Calaca(0.0, 7.0, 50.0, 30.0)
        Assert.Equal(106.84, A.Central, 1)
        Assert.Equal(1.45 - 0.1 * 7, A.Dispersion, 9)
    End Sub

    <Fact>
    Public Sub PoissonRatesOfEachPeriodStandAloneAndKeepTheModelTruncation()
        ' One focus 40 km from the site and 30 km deep; magnitudes 4 to 8; Youngs cut at 500 gal.
        ' Both ordinates have the same period, so they must get the same rates.
        Ordenadas.SetNA(3)
        Dim Ord(2) As Ordenadas
        Ord(1).Llena(10, 1000, 0.0, "gal")
        Ord(2).Llena(10, 1000, 0.0, "gal")
        Dim Modelo As New ModeloAtenuacion
        Modelo.Initialize(0, 0, 0)
        Modelo.TipoBuiltIn = 4
        Modelo.CoefUnidades = 1
        Modelo.WAmaxBI = 500
        Dim Focos As New Crisis.GeneralClasses.SubRecursiva
        Focos.Focos = {Nothing, New Crisis.GeneralClasses.Clases.ParamJB(New Triangulo, New PointType(0, 0, 30), 40, 50, 0, 1)}
        Dim Fuente As New Crisis.GeneralClasses.Clases.RegionSismo(1, 0)
        Fuente.DatPoiss.Lambda0 = 1 : Fuente.DatPoiss.EBeta = 2 : Fuente.DatPoiss.M0 = 4
        Fuente.DatPoiss.Emu = 8 : Fuente.DatPoiss.M1 = 8 : Fuente.DatPoiss.M2 = 8
        Fuente.SacaConcentracionesMu(4, 8)
        Fuente.SacaConcentracionesBeta()
        Dim Malla As New Crisis.GeneralClasses.Clases.MallaCalculo
        Malla.LlenaMalla(Enumerations.TipoSitios.Rectangulo, 0, 4, 20, 20, 25, 0.2, "")
        Dim Sitio As New PointType(40, 0, 0)
        Dim Solo As Crisis.GeneralClasses.Clases.HazardResults = Fuente.GetPoissonRates(Sitio, Ord, Modelo, Focos, 2, Malla, 0, 0)
        ' With epsilon output, column 0 keeps the rates of the model as it is
        Dim ConEps As Crisis.GeneralClasses.Clases.HazardResults = Fuente.GetPoissonRates(Sitio, Ord, Modelo, Focos, 2, Malla, 1, 0)
        Assert.True(Solo.AnuEsp(2, 1, 0) > 0)
        For io As Integer = 1 To 3
            Assert.Equal(Solo.AnuEsp(io, 1, 0), Solo.AnuEsp(io, 2, 0), 12)
            Assert.Equal(Solo.AnuEsp(io, 1, 0), ConEps.AnuEsp(io, 1, 0), 12)
        Next
    End Sub

    <Fact>
    Public Sub TriangularRegionsOfEachSourceTypeSplitTheSourceIntoFoci()
        ' A line source of two vertices gives four segment foci, an area triangle four triangles
        ' and a source of two points one focus at each. Magnitudes 5 to 7 in one bin, so each
        ' source's rates add up to Lambda0.
        Dim Modelo As New Crisis.GeneralClasses.HazardModel
        For Each Tipo As Enumerations.TipoSource In {Enumerations.TipoSource.Line, Enumerations.TipoSource.Area, Enumerations.TipoSource.Point}
            Dim Fuente As New Crisis.GeneralClasses.Clases.RegionSismo(If(Tipo = Enumerations.TipoSource.Area, 3, 2), 0)
            Fuente.TipoFuente = Tipo
            Fuente.Vertices.AddVertice(1, New PointType(-99, 19, 0))
            Fuente.Vertices.AddVertice(2, New PointType(-98, 19, 0))
            If Tipo = Enumerations.TipoSource.Area Then Fuente.Vertices.AddVertice(3, New PointType(-98, 20, 0))
            Fuente.Model = Enumerations.TipoProceso.Poisson
            Fuente.DatPoiss.Lambda0 = 1 : Fuente.DatPoiss.EBeta = 2 : Fuente.DatPoiss.M0 = 5 : Fuente.DatPoiss.Emu = 7
            Fuente.Activa = True
            Modelo.AddRegion(Fuente)
        Next
        Dim Esc() As Crisis.GeneralClasses.Clases.EscenarioSismico = Modelo.GeneraRegionesTriangularesNuevo(1)
        Assert.Equal(10, UBound(Esc))
        ' The line's foci are its quarters, from west to east
        For k As Integer = 1 To 4
            Assert.Equal(-99 + 0.25 * (k - 1), Esc(k).RegTri.Vertices.Vertice(1).x, 9)
            Assert.Equal(-99 + 0.25 * k, Esc(k).RegTri.Vertices.Vertice(2).x, 9)
            Assert.Equal(-99 + 0.25 * (k - 0.5), Esc(k).Foco.Centroide.x, 9)
        Next
        Assert.Equal(1.0, Esc(1).FrecuenciaAnual + Esc(2).FrecuenciaAnual + Esc(3).FrecuenciaAnual + Esc(4).FrecuenciaAnual, 6)
        ' The area's first focus is the corner triangle at its first vertex
        Assert.Equal(-99.0, Esc(5).RegTri.Tri(1).Vertice(1).x, 9)
        Assert.Equal(-98.5, Esc(5).RegTri.Tri(1).Vertice(2).x, 9)
        Assert.Equal(1.0, Esc(5).FrecuenciaAnual + Esc(6).FrecuenciaAnual + Esc(7).FrecuenciaAnual + Esc(8).FrecuenciaAnual, 2)
        ' The points keep their degrees, as the other foci do
        Assert.Equal(-98.0, Esc(10).Foco.Centroide.x, 9)
        Assert.Equal(19.0, Esc(10).RegTri.Vertices.Vertice(1).y, 9)
        Assert.Equal(0.5, Esc(10).FrecuenciaAnual, 6)
    End Sub

    <Fact>
    Public Sub SiteListFileKeepsCityAndStateApart()
        Dim Sitios As String = Archivo("sitios.txt", "1" & vbCrLf & """Acapulco"",""Guerrero"",-99.88,16.85" & vbCrLf)
        Dim L As New Crisis.GeneralClasses.Clases.Lista
        Assert.True(L.LeeArchSitios(Sitios))
        Assert.Equal("Acapulco", L(1).Ciudad)
        Assert.Equal("Guerrero", L(1).Estado)
        Assert.Equal(16.85, L(1).Posicion.y, 9)
        IO.File.Delete(Sitios)
    End Sub

    <Fact>
    Public Sub LaguerConcentrationsKeepTheGammaMoments()
        ' Gamma with shape 4 and rate 2: mean 2, second moment 5, third moment 15
        Dim C() As ProbabilityConcentration = Crisis.Math.Math.LAGUER(2, 4.0, 2.0)
        Assert.Equal(2, UBound(C))
        Assert.Equal(1.0, C(1).Weight + C(2).Weight, 9)
        Assert.Equal(2.0, ProbabilityConcentration.MomentosDeConcentraciones(C, 1), 9)
        Assert.Equal(5.0, ProbabilityConcentration.MomentosDeConcentraciones(C, 2), 9)
        Assert.Equal(15.0, ProbabilityConcentration.MomentosDeConcentraciones(C, 3), 9)
    End Sub

    <Fact>
    Public Sub MagnitudeIntegralsAndAngles()
        ' Simpson is exact for a cubic: the integral of x^3 on [0, 2] is 4
        Dim F() As Double = {0, 0, 0.125, 1, 3.375, 8}
        Assert.Equal(4.0, Crisis.Math.Math.SimpsonTercioVector(F, 5, 0.5), 12)
        ' The magnitude density integrates to 1 between M0 and Mu
        Dim D(21) As Double
        For i As Integer = 1 To 21
            D(i) = Crisis.Math.Math.PM(4 + (i - 1) * 0.2, 4.0, 2.0, 8.0)
        Next
        Assert.Equal(1.0, Crisis.Math.Math.SimpsonTercioVector(D, 21, 0.2), 3)
        ' Part of a linear curve between two magnitudes, clipped to the sampled range
        Dim L() As Double = {0, 0, 1, 2}
        Assert.Equal(0.5 * (0.5 + 1.5), Crisis.Math.Math.CalContriV(4.5, 5.5, L, 4.0, 1.0, 3), 12)
        Assert.Equal(2.0, Crisis.Math.Math.CalContriV(3.0, 9.0, L, 4.0, 1.0, 3), 12)
        Assert.Equal(1.5 * Math.PI, Crisis.Math.Math.Atn2(0, -1), 12)
    End Sub

    <Fact>
    Public Sub DeldivideSplitsACounterClockwisePolygon()
        ' Pentagon (0,0) (2,0) (3,2) (1,3) (-1,2): three triangles covering its area of 8
        Dim xy(3, 5) As Double
        Dim P() As Double = {0, 0, 2, 0, 3, 2, 1, 3, -1, 2}
        Dim Ixy(5) As Short
        For k As Integer = 1 To 5
            xy(1, k) = P(2 * k - 2)
            xy(2, k) = P(2 * k - 1)
            Ixy(k) = CShort(k)
        Next
        Dim Ixy3(3, 5) As Short
        Dim M As Integer
        Crisis.Math.Math.Deldivide(5, Ixy, xy, M, Ixy3)
        Assert.Equal(3, M)
        Dim Suma As Double = 0
        For t As Integer = 1 To M
            Dim a As Integer = Ixy3(1, t), b As Integer = Ixy3(2, t), c As Integer = Ixy3(3, t)
            Dim Area As Double = 0.5 * ((xy(1, b) - xy(1, a)) * (xy(2, c) - xy(2, a)) - (xy(1, c) - xy(1, a)) * (xy(2, b) - xy(2, a)))
            Assert.True(Area > 0)
            Suma += Area
        Next
        Assert.Equal(8.0, Suma, 9)
    End Sub

    <Fact>
    Public Sub ParametersKeepTheirDefaultApartFromAnAssignedValue()
        Dim p As New ParPrimitive("PISOS", TipoParametro.TInteger, "3", 1, 99)
        Assert.Equal(3, CInt(p.Value))
        Assert.False(p.hasBeenSet)
        p.Value = 5
        Dim Copia As New ParPrimitive(p)
        Assert.True(Copia.hasBeenSet)
        Assert.Equal(5, CInt(Copia.Value))
        ' Field checks compare these names as text
        Assert.Equal("TInteger", Copia.ParameterType.ToString)
        Dim Opciones As New Hashtable From {{0, "Rock"}, {1, "Soil"}}
        Dim e As New ParEnumerated("Soil type", Opciones, 0)
        Opciones.Clear()
        Assert.Equal(2, e.getOptions.Count)
    End Sub

    <Fact>
    Public Sub SubductionTableModelGivesIntensityAndDispersionAtASite()
        ' Header lines, magnitudes 6 and 8, distances 10 and 100 km of hypocentral type (code 2),
        ' and two periods with one sigma and a truncation of 3 sigmas each.
        Dim Tabla As String = Archivo("subduccion.atn",
            "# : DESCRIPTION : Test table" & vbCrLf & "# : UNITS : gal" & vbCrLf & "# : DIMENSION : Acceleration" & vbCrLf & vbCrLf &
            "6.0 8.0 2" & vbCrLf & "10 100 2 2" & vbCrLf &
            "0.5 0.6 3" & vbCrLf & "200 20" & vbCrLf & "2000 200" & vbCrLf &
            "1.5 0.8 3" & vbCrLf & "100 10" & vbCrLf & "1000 100" & vbCrLf)
        Dim Modelo As New TableDFSubduccion
        Modelo.Parameter("Attenuation Table").Value = Tabla
        Assert.Empty(Modelo.Validate())
        Assert.Equal(100.0, Modelo.MaximumValidDistance, 9)
        ' Focus 30 km below a point 10 km from the site: hypocentral distance sqrt(1000)
        Dim Foco As New Hypocenter(New PointType(0, 0, 30), 7.0)
        Dim A As VariableAleatoria = Modelo.getAcceleration(1.0, New PointType(10, 0, 0), New PointType(-99, 19, 0), Foco)
        ' Middle of the cell in both periods (200 and 100), halfway in period, times the site
        ' amplification of the subduction curve at 1 s.
        Dim Esperado As Double = Math.Sqrt(200 * 100) * 3.40291666666667
        Assert.Equal(Esperado, A.Central, 6)
        Assert.Equal(0.7, A.Dispersion, 9)
        Assert.True(A.Truncada)
        Assert.Equal(Esperado * Math.Exp(3 * 0.7), A.Xmax, 6)
        Assert.Equal("Test table. Includes DF site effects for subduction events", Modelo.BriefDescription)
        IO.File.Delete(Tabla)
    End Sub

    <Fact>
    Public Sub YoungsDFIsTheBuiltInYoungsModelTimesTheSiteCurve()
        Dim Modelo As New YoungsDF
        Modelo.Parameter("Soil type").Value = 1
        Modelo.Parameter("Fault location").Value = 1
        Dim Foco As New Hypocenter(New PointType(0, 0, 30), 7.0)
        Dim A As VariableAleatoria = Modelo.getAcceleration(1.0, New PointType(40, 0, 0), New PointType(0, 0, 0), Foco)

        Dim Referencia As New ModeloAtenuacion
        Referencia.Initialize(0, 0, 0)
        Referencia.TipoBuiltIn = 4
        Referencia.Parametros(1) = 1
        Referencia.Parametros(2) = 1
        Referencia.CoefUnidades = 1
        Dim R As VariableAleatoria = Referencia.Calaca(1.0, 7.0, 50.0, 30.0)
        Assert.Equal(R.Central * 3.40291666666667, A.Central, 6)
        Assert.Equal(R.Dispersion, A.Dispersion, 9)
        Assert.Equal(10.0, CType(Modelo, Crisis2008.NewAttenuation.AttenuationInterfaces.IAttenuationModel).MinimumValidDistance)
    End Sub


    <Fact>
    Public Sub GridIsDrawnWithNorthUpAndTheColourScale()
        ' 2 x 2 grid on [0, 10] x [0, 10]: 0 at the south-west corner, 100 at the north-east one
        Dim Malla As New WELTEZO.FileTypes.ModGRN(WELTEZO.FileTypes.Enumeraciones.TipoVariable.TipoDouble, 2, 2, 0, 10, 0, 10, 0, 100)
        Malla.SetZValue(1, 1, 0.0)
        Malla.SetZValue(2, 1, 50.0)
        Malla.SetZValue(1, 2, 50.0)
        Malla.SetZValue(2, 2, 100.0)
        Dim Zoom As New BoundingBox
        Zoom.Xmin = 0 : Zoom.Xmax = 20 : Zoom.Ymin = 0 : Zoom.Ymax = 10
        Dim G As New Crisis.Graph2.GraficaWELTEZO(Zoom, 20, 10, System.Drawing.Color.White, System.Drawing.SystemFonts.DefaultFont)
        Dim Escala As Crisis.Graph2.ColorStructure = Crisis.Graph2.ColorStructure.DefaultStructure(255)
        G.DibujaGRN(Malla, Escala, Crisis.Graph2.COMPONENTE.PURA)
        ' The bottom-left pixel is low (blue), the top pixel at the grid's right edge high (red)
        Assert.Equal(System.Drawing.Color.Blue.ToArgb, Escala.GetColor(0, 100, 0).ToArgb)
        Assert.Equal(System.Drawing.Color.Red.ToArgb, Escala.GetColor(100, 100, 0).ToArgb)
        Assert.True(G.BM.GetPixel(0, 9).B = 255 And G.BM.GetPixel(0, 9).R = 0)
        Assert.True(G.BM.GetPixel(9, 0).R = 255 And G.BM.GetPixel(9, 0).B = 0)
        ' Outside the grid the background stays
        Assert.Equal(System.Drawing.Color.White.ToArgb, G.BM.GetPixel(15, 5).ToArgb)
    End Sub

End Class
