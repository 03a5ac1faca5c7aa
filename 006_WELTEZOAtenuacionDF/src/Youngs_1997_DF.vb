' Two serializable attenuation models compute a lognormal acceleration for a site from a
' hypocenter using the same period-indexed regression for rock or soil, then scale the median by a
' period-dependent site-effect curve. getAcceleration copies the two enumerated parameters into
' instance fields and gets two table indices with their periods from base-class helpers. It then
' evaluates SacaAcel at each index, interpolates the two results to the requested period, converts
' units, applies the site curve and truncates. Coefficient tables, parameter names and the site
' curve are shared fields filled once by each class's shared constructor. The two classes differ
' only in their short name, description and site-effect curve.
Imports WELTEZO.MiniGraph
Imports WELTEZO.AtenuacionDF.YoungsDF
Imports Crisis2008.Enumeraciones.Enumeraciones
Imports Crisis2008.NewAttenuation.AttenuationClasses
Imports Crisis2008.NewAttenuation.AttenuationInterfaces
Imports Crisis2008.NewAttenuation.DimensionClasses
Imports Crisis2008.NewAttenuation.Parameters
Imports Crisis.Geometry
Imports WELTEZO.RandomFunctions
Imports Crisis2008.Hipocentro
Imports System.Drawing
Imports System.Math

''' <summary>
''' Rock/soil regression whose median is multiplied by a 12-point site-effect curve spanning periods
''' 0.005 to 6. Parameters live in the inherited mvarParameters, keyed by the names in
''' mvarNombresParametros.
''' </summary>
<Serializable()> Public Class YoungsDF
    Inherits BaseAttenuation
    Implements IAttenuationModel

    ''' <summary>
    ''' Number of tabulated periods. Every period and coefficient array is declared with this upper
    ''' bound, so slot 0 exists but is never filled, and rows 1 to 12 hold the data.
    ''' </summary>
    Private Const NumPeriodo As Integer = 12
    ''' <summary>
    ''' Fault-location choice (0 or 1), refreshed from the parameter collection on each
    ''' getAcceleration call and read by SacaAcel as a multiplier on a fixed offset.
    ''' </summary>
    Private paramZt As Double
    ''' <summary>
    ''' Soil-type choice (0 rock, 1 soil), refreshed on each getAcceleration call; SacaAcel branches
    ''' on it to pick the coefficient set.
    ''' </summary>
    Private paramSoilType As Integer
    ''' <summary>
    ''' Parameter names at indices 1 and 2, shared by all instances; index 0 is unused. The shared
    ''' constructor fills them, and it runs before the first instance constructor, so the names are
    ''' set by the time New uses them.
    ''' </summary>
    Private Shared mvarNombresParametros(2) As String

    ''' <summary>
    ''' Registers the two enumerated parameters, both defaulting to choice 0, and fills the period
    ''' table that the base-class interpolation helpers use.
    ''' </summary>
    Public Sub New()

        mvarUserName = "Empty name"
        Dim tabla As Hashtable = New Hashtable

        ' One Hashtable is cleared and refilled for each parameter, so each ParEnumerated receives
        ' the choices current at its construction.
        tabla.Clear()
        tabla.Add(0, "Interface")
        tabla.Add(1, "Intraslab")
        Dim par1 As ParEnumerated = New ParEnumerated(mvarNombresParametros(1), tabla, 0)

        tabla.Clear()
        tabla.Add(0, "Rock")
        tabla.Add(1, "Soil")
        Dim par2 As ParEnumerated = New ParEnumerated(mvarNombresParametros(2), tabla, 0)

        ' Parameters are keyed by their Name, which must match mvarNombresParametros so that
        ' getAcceleration's Parameter lookups find them.
        mvarParameters.Add(par2.Name, par2)
        mvarParameters.Add(par1.Name, par1)

        ' Period k in this table pairs with row k of every coefficient array, so adding or
        ' reordering a period requires the same change in all ten coefficient arrays.
        ReDim mvarPeriodo(NumPeriodo)

        mvarPeriodo(1) = 0
        mvarPeriodo(2) = 0.075
        mvarPeriodo(3) = 0.1
        mvarPeriodo(4) = 0.2
        mvarPeriodo(5) = 0.3
        mvarPeriodo(6) = 0.4
        mvarPeriodo(7) = 0.5
        mvarPeriodo(8) = 0.75
        mvarPeriodo(9) = 1.0
        mvarPeriodo(10) = 1.5
        mvarPeriodo(11) = 2.0
        mvarPeriodo(12) = 3

    End Sub

    Public ReadOnly Property ShortName As String Implements IAttenuationModel.ShortName
        Get
            Return "Youngs et al. (1997) con efectos de sitio DF"
        End Get
    End Property

    ''' <summary>
    ''' Hypocentral distance also matches what SacaAcel actually computes, so callers and the
    ''' regression agree on the distance measure.
    ''' </summary>
    Public ReadOnly Property DistanceType As TipoDistancia Implements IAttenuationModel.DistanceType
        Get
            Return TipoDistancia.Hypocentral
        End Get
    End Property

    ''' <summary>
    ''' Returns a lognormal variable whose median has been converted with UnitsCoefficient and
    ''' scaled by the site curve, and which is truncated at SigmaTruncation. The parameter fields
    ''' must be set before SacaAcel runs, which is why they are read first. SiteInDegrees is not
    ''' used here.
    ''' </summary>
    Public Function getAcceleration(Period As Double, Site As PointType, SiteInDegrees As PointType, hypocenter As Hypocenter) As VariableAleatoria Implements IAttenuationModel.getAcceleration
        Dim cmPorSegCuad As Double = UnitsCoefficient
        Dim desvCort As Double = SigmaTruncation
        ' Value is converted to Double. With choice 1, SacaAcel adds 0.3846 (rock) or 0.3643
        ' (soil) to ln_y, which multiplies the median by about 1.47 or 1.44.
        paramZt = Parameter(mvarNombresParametros(1)).Value
        paramSoilType = Parameter(mvarNombresParametros(2)).Value
        Dim T1, T2 As Double
        Dim i1, i2 As Integer
        Dim Var1 As VariableAleatoria = New VariableAleatoria(TipoDistribucion.LogNormal)
        Dim Var2 As VariableAleatoria = New VariableAleatoria(TipoDistribucion.LogNormal)
        Dim VarFinal As VariableAleatoria = New VariableAleatoria(TipoDistribucion.LogNormal)

        'Saca los periodos de interpolacion de cada ley
        SacaPeriodosInterpolacion(Period, T1, T2, i1, i2)

        'Saca aceleraciones
        Var1 = SacaAcel(i1, Site, hypocenter)
        ' Both evaluations use the same site, hypocenter and parameter fields and differ only in
        ' the coefficient row, so the interpolation varies with period alone.
        Var2 = SacaAcel(i2, Site, hypocenter)

        'Interpola aceleraciones
        VarFinal = InterExtraPolate(Period, Var1, T1, Var2, T2)

        'Sigma truncado y devuelve el valor en cm/s2
        'Pasa a cm/s2
        VarFinal.Central = VarFinal.Central / cmPorSegCuad

        ' Only the median is scaled. Dispersion is unchanged, so the site factor shifts the
        ' lognormal distribution without widening it. The factor is read at the requested Period
        ' rather than at T1 or T2.
        VarFinal.Central = VarFinal.Central * mvarSiteEffects.GetY(Period)

        ' Restated after interpolation so that Trunca treats the result as lognormal whatever
        ' InterExtraPolate set.
        VarFinal.Tipo = TipoDistribucion.LogNormal

        ' Truncation comes last, after unit conversion and site scaling, so the cut-off applies to
        ' the final distribution.
        Return Trunca(VarFinal, desvCort)

    End Function

    ''' <summary>
    ''' getAcceleration does not check these distance and magnitude limits itself.
    ''' </summary>
    Public ReadOnly Property MinimumValidDistance As Double Implements IAttenuationModel.MinimumValidDistance
        Get
            Return 10
        End Get
    End Property

    Public ReadOnly Property MaximumValidDistance As Double Implements IAttenuationModel.MaximumValidDistance
        Get
            Return 500.0
        End Get
    End Property

    Public ReadOnly Property MaximumValidMagnitude As Double Implements IAttenuationModel.MaximumValidMagnitude
        Get
            Return 8.5
        End Get
    End Property

    Public ReadOnly Property MinimumValidMagnitude As Double Implements IAttenuationModel.MinimumValidMagnitude
        Get
            Return 5.0
        End Get
    End Property

    ''' <summary>
    ''' SacaAcel returns cm/s² by multiplying a value in g by 981, which agrees with this unit
    ''' string.
    ''' </summary>
    Public ReadOnly Property OriginalUnits As String Implements IAttenuationModel.OriginalUnits
        Get
            Return "cm/s/s"
        End Get
    End Property

    Public ReadOnly Property BriefDescription As String Implements IAttenuationModel.BriefDescription
        Get
            Dim cad As String = "Ground-motion prediction model for subduction zone earthquakes (interface and intraslab) determined with world-wide data. This version includes site effects for DF"
            Return cad
        End Get
    End Property


    Public ReadOnly Property ResidualDistribution As TipoDistribucion Implements IAttenuationModel.ResidualDistribution
        Get
            Return TipoDistribucion.LogNormal
        End Get
    End Property

    Public ReadOnly Property PhysicalDimension As Dimensione Implements IAttenuationModel.PhysicalDimension
        Get
            Return New Acceleration
        End Get
    End Property

    ''' <summary>
    ''' Evaluates the regression for coefficient row I. ln_y is the natural log of the median in g,
    ''' and Exp(ln_y)*981 converts it to cm/s². Example: rock, interface, row 1, magnitude 7, rh
    ''' 100, depth 50. Then denom = 100 + 1.7818*Exp(3.878) ≈ 186.1, and ln_y = 10.1398 -
    ''' 2.552*5.226 + 0.3035 ≈ -2.894. The median is about 0.0553 g, or 54.3 cm/s², with dispersion
    ''' 0.75.
    ''' </summary>
    Private Function SacaAcel(I As Integer, Site As PointType, hypocenter As Hypocenter) As VariableAleatoria
        Dim mag, rh, ln_y, prof, denom As Double
        Dim salida As VariableAleatoria = New VariableAleatoria(TipoDistribucion.LogNormal)
        mag = hypocenter.Magnitud
        ' Hypocentral distance, the same measure DistanceType reports.
        rh = hypocenter.GetDistance(Site, TipoDistancia.Hypocentral)
        ' Depth is obtained through the hypocenter for this site and enters ln_y linearly: 0.00607
        ' per unit on rock and 0.00648 on soil.
        prof = hypocenter.GetProf(Site)


        ' Choice 0 uses the rock arrays Coef_1 to Coef_5, and choice 1 uses the soil arrays
        ' Coef_B1 to Coef_B5. Each branch also has its own constants in the magnitude and distance
        ' terms.
        Select Case paramSoilType
            Case 0
                ' The magnitude-dependent term keeps denom well above zero near the source, so Log
                ' stays finite even when rh is small.
                denom = rh + 1.7818 * Exp(0.554 * mag)
                '71     GSH = 0.2418+1.414*XMSH
                ln_y = 0.2418 + 1.414 * mag
                '72     GSH = GSH+C1ROCK(I)+C2ROCK(I)*(10.-XM)**3.
                ln_y = ln_y + Coef_1(I) + Coef_2(I) * (10.0 - mag) ^ 3
                '73     GSH = GSH+C3ROCK(I)*ALOG(R)+.00607*H
                ln_y = ln_y + Coef_3(I) * Log(denom) + 0.00607 * prof
                '74     GSH = GSH+.3846*ZT
                ln_y = ln_y + 0.3846 * paramZt
                '76     SIGSH = 1.45-.1*XMSH
                salida.Dispersion = Coef_4(I) + Coef_5(I) * Min(mag, 8.0)

            ' Same structure as the rock branch, with different constants and the B coefficient
            ' arrays.
            Case 1
                ' At magnitude 7, 1.097*Exp(4.319) ≈ 82.4 is added to rh, slightly less than the
                ' 86.1 used on rock.
                denom = rh + 1.097 * Exp(0.617 * mag)
                '82     GSH = -0.6687+1.438*XMSH
                ln_y = -0.6687 + 1.438 * mag
                '83     GSH = GSH+C1SOIL(I)+C2SOIL(I)*(10.-XM)**3.
                ln_y = ln_y + Coef_B1(I) + Coef_B2(I) * (10.0 - mag) ^ 3
                '84     GSH = GSH+C3SOIL(I)*ALOG(R)+.00648*H
                ln_y = ln_y + Coef_B3(I) * Log(denom) + 0.00648 * prof
                '85     GSH = GSH+.3643*ZT
                ln_y = ln_y + 0.3643 * paramZt
                '87     SIGSH = 1.45-.1*XMSH
                salida.Dispersion = Coef_B4(I) + Coef_B5(I) * Min(mag, 8.0)

        End Select

        ' Exp keeps the median positive for any ln_y.
        salida.Central = Exp(ln_y) * 981
        salida.Tipo = TipoDistribucion.LogNormal

        Return salida

    End Function

    ''' <summary>
    ''' Rock coefficients indexed 1 to 12 in step with mvarPeriodo. Coef_4 and Coef_5 give
    ''' dispersion as Coef_4 + Coef_5*Min(mag, 8), so magnitude 7 gives 1.45 - 0.7 = 0.75 and any
    ''' magnitude of 8 or more gives 0.65 at short periods.
    ''' </summary>
    Private Shared Coef_1(NumPeriodo) As Double
    Private Shared Coef_2(NumPeriodo) As Double
    Private Shared Coef_3(NumPeriodo) As Double
    Private Shared Coef_4(NumPeriodo) As Double
    Private Shared Coef_5(NumPeriodo) As Double

    ''' <summary>
    ''' Soil coefficients, with the same indexing and the same dispersion form as the rock arrays.
    ''' </summary>
    Private Shared Coef_B1(NumPeriodo) As Double
    Private Shared Coef_B2(NumPeriodo) As Double
    Private Shared Coef_B3(NumPeriodo) As Double
    Private Shared Coef_B4(NumPeriodo) As Double
    Private Shared Coef_B5(NumPeriodo) As Double

    ''' <summary>
    ''' Runs once per class before any instance is created. It sets the parameter names, both
    ''' coefficient tables and the shared site-effect curve that every instance of this class reads.
    ''' </summary>
    Shared Sub New()

        ' These strings are the keys under which the instance constructor registers the parameters
        ' and getAcceleration looks them up, so renaming one here changes both.
        mvarNombresParametros(1) = "Fault location"
        mvarNombresParametros(2) = "Soil type"

        ' Row 1 goes with period 0. Its first two coefficients are zero, so the magnitude-cubed
        ' term drops out there.
        Coef_1(1) = 0.0
        Coef_2(1) = 0.0
        Coef_3(1) = -2.552
        Coef_4(1) = 1.45
        Coef_5(1) = -0.1
        Coef_1(2) = 1.275
        Coef_2(2) = 0.0
        Coef_3(2) = -2.707
        Coef_4(2) = 1.45
        Coef_5(2) = -0.1
        Coef_1(3) = 1.188
        Coef_2(3) = -0.0011
        Coef_3(3) = -2.655
        Coef_4(3) = 1.45
        Coef_5(3) = -0.1
        Coef_1(4) = 0.722
        Coef_2(4) = -0.0027
        Coef_3(4) = -2.528
        Coef_4(4) = 1.45
        Coef_5(4) = -0.1
        Coef_1(5) = 0.246
        Coef_2(5) = -0.0036
        Coef_3(5) = -2.454
        Coef_4(5) = 1.45
        Coef_5(5) = -0.1
        Coef_1(6) = -0.115
        Coef_2(6) = -0.0043
        Coef_3(6) = -2.401
        Coef_4(6) = 1.45
        Coef_5(6) = -0.1
        Coef_1(7) = -0.4
        Coef_2(7) = -0.0048
        Coef_3(7) = -2.36
        Coef_4(7) = 1.45
        Coef_5(7) = -0.1
        Coef_1(8) = -1.149
        Coef_2(8) = -0.0057
        Coef_3(8) = -2.286
        Coef_4(8) = 1.45
        Coef_5(8) = -0.1
        Coef_1(9) = -1.736
        Coef_2(9) = -0.0064
        Coef_3(9) = -2.234
        Coef_4(9) = 1.45
        Coef_5(9) = -0.1
        Coef_1(10) = -2.634
        Coef_2(10) = -0.0073
        Coef_3(10) = -2.16
        ' Coef_4 grows at the longer periods (1.5, 1.55, 1.65), which raises dispersion at rows 10
        ' to 12.
        Coef_4(10) = 1.5
        Coef_5(10) = -0.1
        Coef_1(11) = -3.328
        Coef_2(11) = -0.008
        Coef_3(11) = -2.107
        Coef_4(11) = 1.55
        Coef_5(11) = -0.1
        Coef_1(12) = -4.511
        Coef_2(12) = -0.0089
        Coef_3(12) = -2.033
        Coef_4(12) = 1.65
        Coef_5(12) = -0.1
        'B
        Coef_B1(1) = 0.0
        Coef_B2(1) = 0.0
        Coef_B3(1) = -2.329
        Coef_B4(1) = 1.45
        Coef_B5(1) = -0.1
        Coef_B1(2) = 2.4
        Coef_B2(2) = -0.0019
        Coef_B3(2) = -2.697
        Coef_B4(2) = 1.45
        Coef_B5(2) = -0.1
        Coef_B1(3) = 2.516
        Coef_B2(3) = -0.0019
        Coef_B3(3) = -2.697
        Coef_B4(3) = 1.45
        Coef_B5(3) = -0.1
        Coef_B1(4) = 1.549
        Coef_B2(4) = -0.0019
        Coef_B3(4) = -2.464
        Coef_B4(4) = 1.45
        Coef_B5(4) = -0.1
        Coef_B1(5) = 0.793
        Coef_B2(5) = -0.002
        Coef_B3(5) = -2.327
        Coef_B4(5) = 1.45
        Coef_B5(5) = -0.1
        Coef_B1(6) = 0.144
        Coef_B2(6) = -0.002
        Coef_B3(6) = -2.23
        Coef_B4(6) = 1.45
        Coef_B5(6) = -0.1
        Coef_B1(7) = -0.438
        Coef_B2(7) = -0.0035
        Coef_B3(7) = -2.14
        Coef_B4(7) = 1.45
        Coef_B5(7) = -0.1
        Coef_B1(8) = -1.704
        Coef_B2(8) = -0.0048
        Coef_B3(8) = -1.952
        Coef_B4(8) = 1.45
        Coef_B5(8) = -0.1
        Coef_B1(9) = -2.87
        Coef_B2(9) = -0.0066
        Coef_B3(9) = -1.785
        Coef_B4(9) = 1.45
        Coef_B5(9) = -0.1
        Coef_B1(10) = -5.101
        Coef_B2(10) = -0.0114
        Coef_B3(10) = -1.47
        Coef_B4(10) = 1.5
        Coef_B5(10) = -0.1
        Coef_B1(11) = -6.433
        Coef_B2(11) = -0.0164
        Coef_B3(11) = -1.29
        Coef_B4(11) = 1.55
        Coef_B5(11) = -0.1
        Coef_B1(12) = -6.672
        Coef_B2(12) = -0.0221
        Coef_B3(12) = -1.347
        Coef_B4(12) = 1.65
        Coef_B5(12) = -0.1
        'SITE EFFECTS
        Dim x(NumPeriodo) As Double
        ' Both arrays have bounds 0 to 12. Points are written from index 1, so slot 0 of each
        ' array stays 0.
        Dim y(NumPeriodo) As Double

        ' Abscissas are periods in ascending order from 0.005 to 6, and each ordinate is the
        ' factor by which getAcceleration multiplies the median at that period.
        x(1) = 0.005
        y(1) = 0.6
        x(2) = 0.1
        y(2) = 0.7
        x(3) = 0.2
        y(3) = 0.915416666666667
        x(4) = 0.3
        y(4) = 1.18666666666667
        x(5) = 0.5
        y(5) = 1.45833333333333
        x(6) = 1.0
        y(6) = 3.40291666666667
        x(7) = 1.5
        y(7) = 4.79291666666667
        x(8) = 2.0
        y(8) = 6.05208333333333
        x(9) = 3.0
        y(9) = 6.0
        x(10) = 4.0
        y(10) = 2.8
        x(11) = 5.0
        y(11) = 2.0
        x(12) = 6
        y(12) = 1.3
        ' One curve is shared by all instances of the class, so changing it affects every model
        ' object.
        mvarSiteEffects = New Curva(1, Color.Azure)
        mvarSiteEffects.SetValues(x, y, 0)


    End Sub

    Private Shared mvarSiteEffects As Curva

End Class


''' <summary>
''' Same regression, parameters, period table, coefficients and call sequence as YoungsDF. Only
''' ShortName, BriefDescription and the site-effect curve differ.
''' </summary>
<Serializable()> Public Class YoungsDFNormal
    Inherits BaseAttenuation
    Implements IAttenuationModel

    Private Const NumPeriodo As Integer = 12
    Private paramZt As Double
    Private paramSoilType As Integer
    ''' <summary>
    ''' Separate from YoungsDF's array. This class's own shared constructor fills it before the
    ''' instance constructor reads it.
    ''' </summary>
    Private Shared mvarNombresParametros(2) As String

    ''' <summary>
    ''' Registers the same two parameters and the same 12 periods as YoungsDF, so both classes
    ''' interpolate over identical tables.
    ''' </summary>
    Public Sub New()

        mvarUserName = "Empty name"
        Dim tabla As Hashtable = New Hashtable

        tabla.Clear()
        tabla.Add(0, "Interface")
        tabla.Add(1, "Intraslab")
        Dim par1 As ParEnumerated = New ParEnumerated(mvarNombresParametros(1), tabla, 0)

        tabla.Clear()
        tabla.Add(0, "Rock")
        tabla.Add(1, "Soil")
        Dim par2 As ParEnumerated = New ParEnumerated(mvarNombresParametros(2), tabla, 0)

        mvarParameters.Add(par2.Name, par2)
        mvarParameters.Add(par1.Name, par1)

        ReDim mvarPeriodo(NumPeriodo)

        mvarPeriodo(1) = 0
        mvarPeriodo(2) = 0.075
        mvarPeriodo(3) = 0.1
        mvarPeriodo(4) = 0.2
        mvarPeriodo(5) = 0.3
        mvarPeriodo(6) = 0.4
        mvarPeriodo(7) = 0.5
        mvarPeriodo(8) = 0.75
        mvarPeriodo(9) = 1.0
        mvarPeriodo(10) = 1.5
        mvarPeriodo(11) = 2.0
        mvarPeriodo(12) = 3

    End Sub

    Public ReadOnly Property ShortName As String Implements IAttenuationModel.ShortName
        Get
            Return "Youngs et al. (1997) con efectos de sitio DF para sismos normales"
        End Get
    End Property

    Public ReadOnly Property DistanceType As TipoDistancia Implements IAttenuationModel.DistanceType
        Get
            Return TipoDistancia.Hypocentral
        End Get
    End Property

    ''' <summary>
    ''' Same steps and ordering as YoungsDF.getAcceleration. The only result that differs is the
    ''' site factor applied to the median.
    ''' </summary>
    Public Function getAcceleration(Period As Double, Site As PointType, SiteInDegrees As PointType, hypocenter As Hypocenter) As VariableAleatoria Implements IAttenuationModel.getAcceleration
        Dim cmPorSegCuad As Double = UnitsCoefficient
        Dim desvCort As Double = SigmaTruncation
        paramZt = Parameter(mvarNombresParametros(1)).Value
        paramSoilType = Parameter(mvarNombresParametros(2)).Value
        Dim T1, T2 As Double
        Dim i1, i2 As Integer
        Dim Var1 As VariableAleatoria = New VariableAleatoria(TipoDistribucion.LogNormal)
        Dim Var2 As VariableAleatoria = New VariableAleatoria(TipoDistribucion.LogNormal)
        Dim VarFinal As VariableAleatoria = New VariableAleatoria(TipoDistribucion.LogNormal)

        'Saca los periodos de interpolacion de cada ley
        SacaPeriodosInterpolacion(Period, T1, T2, i1, i2)

        'Saca aceleraciones
        Var1 = SacaAcel(i1, Site, hypocenter)
        Var2 = SacaAcel(i2, Site, hypocenter)

        'Interpola aceleraciones
        VarFinal = InterExtraPolate(Period, Var1, T1, Var2, T2)

        'Sigma truncado y devuelve el valor en cm/s2
        'Pasa a cm/s2
        VarFinal.Central = VarFinal.Central / cmPorSegCuad

        ' Reads this class's 25-point curve, which covers periods 0 to 3.
        VarFinal.Central = VarFinal.Central * mvarSiteEffects.GetY(Period)

        VarFinal.Tipo = TipoDistribucion.LogNormal

        Return Trunca(VarFinal, desvCort)

    End Function

    ''' <summary>
    ''' These limits match YoungsDF. The regression here is unchanged, only the site scaling
    ''' differs.
    ''' </summary>
    Public ReadOnly Property MinimumValidDistance As Double Implements IAttenuationModel.MinimumValidDistance
        Get
            Return 10
        End Get
    End Property

    Public ReadOnly Property MaximumValidDistance As Double Implements IAttenuationModel.MaximumValidDistance
        Get
            Return 500.0
        End Get
    End Property

    Public ReadOnly Property MaximumValidMagnitude As Double Implements IAttenuationModel.MaximumValidMagnitude
        Get
            Return 8.5
        End Get
    End Property

    Public ReadOnly Property MinimumValidMagnitude As Double Implements IAttenuationModel.MinimumValidMagnitude
        Get
            Return 5.0
        End Get
    End Property

    Public ReadOnly Property OriginalUnits As String Implements IAttenuationModel.OriginalUnits
        Get
            Return "cm/s/s"
        End Get
    End Property

    Public ReadOnly Property BriefDescription As String Implements IAttenuationModel.BriefDescription
        Get
            Dim cad As String = "Ground-motion prediction model for subduction zone earthquakes (interface and intraslab) determined with world-wide data. This version includes site effects for DF and normal events"
            Return cad
        End Get
    End Property


    Public ReadOnly Property ResidualDistribution As TipoDistribucion Implements IAttenuationModel.ResidualDistribution
        Get
            Return TipoDistribucion.LogNormal
        End Get
    End Property

    Public ReadOnly Property PhysicalDimension As Dimensione Implements IAttenuationModel.PhysicalDimension
        Get
            Return New Acceleration
        End Get
    End Property

    ''' <summary>
    ''' Duplicate of YoungsDF.SacaAcel. Any change to the regression must be repeated in both
    ''' classes to keep them consistent.
    ''' </summary>
    Private Function SacaAcel(I As Integer, Site As PointType, hypocenter As Hypocenter) As VariableAleatoria
        Dim mag, rh, ln_y, prof, denom As Double
        Dim salida As VariableAleatoria = New VariableAleatoria(TipoDistribucion.LogNormal)
        mag = hypocenter.Magnitud
        rh = hypocenter.GetDistance(Site, TipoDistancia.Hypocentral)
        prof = hypocenter.GetProf(Site)


        ' Branching on soil type is the same as in YoungsDF: 0 uses the rock arrays, 1 uses the
        ' soil arrays.
        Select Case paramSoilType
            Case 0
                denom = rh + 1.7818 * Exp(0.554 * mag)
                '71     GSH = 0.2418+1.414*XMSH
                ln_y = 0.2418 + 1.414 * mag
                '72     GSH = GSH+C1ROCK(I)+C2ROCK(I)*(10.-XM)**3.
                ln_y = ln_y + Coef_1(I) + Coef_2(I) * (10.0 - mag) ^ 3
                '73     GSH = GSH+C3ROCK(I)*ALOG(R)+.00607*H
                ln_y = ln_y + Coef_3(I) * Log(denom) + 0.00607 * prof
                '74     GSH = GSH+.3846*ZT
                ln_y = ln_y + 0.3846 * paramZt
                '76     SIGSH = 1.45-.1*XMSH
                salida.Dispersion = Coef_4(I) + Coef_5(I) * Min(mag, 8.0)

            Case 1
                denom = rh + 1.097 * Exp(0.617 * mag)
                '82     GSH = -0.6687+1.438*XMSH
                ln_y = -0.6687 + 1.438 * mag
                '83     GSH = GSH+C1SOIL(I)+C2SOIL(I)*(10.-XM)**3.
                ln_y = ln_y + Coef_B1(I) + Coef_B2(I) * (10.0 - mag) ^ 3
                '84     GSH = GSH+C3SOIL(I)*ALOG(R)+.00648*H
                ln_y = ln_y + Coef_B3(I) * Log(denom) + 0.00648 * prof
                '85     GSH = GSH+.3643*ZT
                ln_y = ln_y + 0.3643 * paramZt
                '87     SIGSH = 1.45-.1*XMSH
                salida.Dispersion = Coef_B4(I) + Coef_B5(I) * Min(mag, 8.0)

        End Select

        ' Median in cm/s² before site scaling. It equals what YoungsDF would return for the same
        ' inputs.
        salida.Central = Exp(ln_y) * 981
        salida.Tipo = TipoDistribucion.LogNormal

        Return salida

    End Function

    ''' <summary>
    ''' Coefficient arrays are redeclared per class but filled with the same values as in YoungsDF.
    ''' </summary>
    Private Shared Coef_1(NumPeriodo) As Double
    Private Shared Coef_2(NumPeriodo) As Double
    Private Shared Coef_3(NumPeriodo) As Double
    Private Shared Coef_4(NumPeriodo) As Double
    Private Shared Coef_5(NumPeriodo) As Double

    Private Shared Coef_B1(NumPeriodo) As Double
    Private Shared Coef_B2(NumPeriodo) As Double
    Private Shared Coef_B3(NumPeriodo) As Double
    Private Shared Coef_B4(NumPeriodo) As Double
    Private Shared Coef_B5(NumPeriodo) As Double

    ''' <summary>
    ''' Sets names and coefficients identical to YoungsDF and builds a denser site-effect curve.
    ''' </summary>
    Shared Sub New()

        mvarNombresParametros(1) = "Fault location"
        mvarNombresParametros(2) = "Soil type"

        Coef_1(1) = 0.0
        Coef_2(1) = 0.0
        Coef_3(1) = -2.552
        Coef_4(1) = 1.45
        Coef_5(1) = -0.1
        Coef_1(2) = 1.275
        Coef_2(2) = 0.0
        Coef_3(2) = -2.707
        Coef_4(2) = 1.45
        Coef_5(2) = -0.1
        Coef_1(3) = 1.188
        Coef_2(3) = -0.0011
        Coef_3(3) = -2.655
        Coef_4(3) = 1.45
        Coef_5(3) = -0.1
        Coef_1(4) = 0.722
        Coef_2(4) = -0.0027
        Coef_3(4) = -2.528
        Coef_4(4) = 1.45
        Coef_5(4) = -0.1
        Coef_1(5) = 0.246
        Coef_2(5) = -0.0036
        Coef_3(5) = -2.454
        Coef_4(5) = 1.45
        Coef_5(5) = -0.1
        Coef_1(6) = -0.115
        Coef_2(6) = -0.0043
        Coef_3(6) = -2.401
        Coef_4(6) = 1.45
        Coef_5(6) = -0.1
        Coef_1(7) = -0.4
        Coef_2(7) = -0.0048
        Coef_3(7) = -2.36
        Coef_4(7) = 1.45
        Coef_5(7) = -0.1
        Coef_1(8) = -1.149
        Coef_2(8) = -0.0057
        Coef_3(8) = -2.286
        Coef_4(8) = 1.45
        Coef_5(8) = -0.1
        Coef_1(9) = -1.736
        Coef_2(9) = -0.0064
        Coef_3(9) = -2.234
        Coef_4(9) = 1.45
        Coef_5(9) = -0.1
        Coef_1(10) = -2.634
        Coef_2(10) = -0.0073
        Coef_3(10) = -2.16
        Coef_4(10) = 1.5
        Coef_5(10) = -0.1
        Coef_1(11) = -3.328
        Coef_2(11) = -0.008
        Coef_3(11) = -2.107
        Coef_4(11) = 1.55
        Coef_5(11) = -0.1
        Coef_1(12) = -4.511
        Coef_2(12) = -0.0089
        Coef_3(12) = -2.033
        Coef_4(12) = 1.65
        Coef_5(12) = -0.1
        'B
        Coef_B1(1) = 0.0
        Coef_B2(1) = 0.0
        Coef_B3(1) = -2.329
        Coef_B4(1) = 1.45
        Coef_B5(1) = -0.1
        Coef_B1(2) = 2.4
        Coef_B2(2) = -0.0019
        Coef_B3(2) = -2.697
        Coef_B4(2) = 1.45
        Coef_B5(2) = -0.1
        Coef_B1(3) = 2.516
        Coef_B2(3) = -0.0019
        Coef_B3(3) = -2.697
        Coef_B4(3) = 1.45
        Coef_B5(3) = -0.1
        Coef_B1(4) = 1.549
        Coef_B2(4) = -0.0019
        Coef_B3(4) = -2.464
        Coef_B4(4) = 1.45
        Coef_B5(4) = -0.1
        Coef_B1(5) = 0.793
        Coef_B2(5) = -0.002
        Coef_B3(5) = -2.327
        Coef_B4(5) = 1.45
        Coef_B5(5) = -0.1
        Coef_B1(6) = 0.144
        Coef_B2(6) = -0.002
        Coef_B3(6) = -2.23
        Coef_B4(6) = 1.45
        Coef_B5(6) = -0.1
        Coef_B1(7) = -0.438
        Coef_B2(7) = -0.0035
        Coef_B3(7) = -2.14
        Coef_B4(7) = 1.45
        Coef_B5(7) = -0.1
        Coef_B1(8) = -1.704
        Coef_B2(8) = -0.0048
        Coef_B3(8) = -1.952
        Coef_B4(8) = 1.45
        Coef_B5(8) = -0.1
        Coef_B1(9) = -2.87
        Coef_B2(9) = -0.0066
        Coef_B3(9) = -1.785
        Coef_B4(9) = 1.45
        Coef_B5(9) = -0.1
        Coef_B1(10) = -5.101
        Coef_B2(10) = -0.0114
        Coef_B3(10) = -1.47
        Coef_B4(10) = 1.5
        Coef_B5(10) = -0.1
        Coef_B1(11) = -6.433
        Coef_B2(11) = -0.0164
        Coef_B3(11) = -1.29
        Coef_B4(11) = 1.55
        Coef_B5(11) = -0.1
        Coef_B1(12) = -6.672
        Coef_B2(12) = -0.0221
        Coef_B3(12) = -1.347
        Coef_B4(12) = 1.65
        Coef_B5(12) = -0.1
        'SITE EFFECTS
        Dim x(25) As Double
        ' Both arrays have bounds 0 to 25, so they hold 25 filled points from index 1, and slot 0
        ' keeps its default of 0.
        Dim y(25) As Double

        ' Abscissas run from 0 to 3 in roughly even steps of about 0.122, and the ordinates give
        ' the site factor at each step.
        x(1) = 0.0
        y(1) = 0.669996266639507
        x(2) = 0.132245
        y(2) = 0.845647350291447
        x(3) = 0.25449
        y(3) = 0.944868901066157
        x(4) = 0.376735
        y(4) = 0.906779420988213
        x(5) = 0.49898
        y(5) = 0.945991930761483
        x(6) = 0.621224
        y(6) = 1.04518882510585
        x(7) = 0.743469
        y(7) = 1.23645600983464
        x(8) = 0.865714
        y(8) = 1.50579384294234
        x(9) = 0.987959
        y(9) = 1.60619290197688
        x(10) = 1.1102
        y(10) = 1.49110703328207
        x(11) = 1.23245
        y(11) = 1.39417734242002
        x(12) = 1.35469
        y(12) = 1.45404187461718
        x(13) = 1.47694
        y(13) = 1.70034723285822
        x(14) = 1.59918
        y(14) = 1.87395632562712
        x(15) = 1.72143
        y(15) = 1.86550015186473
        x(16) = 1.84367
        y(16) = 2.12087437983127
        x(17) = 1.96592
        y(17) = 2.21696260101254
        x(18) = 2.08816
        y(18) = 2.20086928161027
        x(19) = 2.21041
        y(19) = 2.13258768850881
        x(20) = 2.33265
        y(20) = 1.96396913473526
        x(21) = 2.4549
        y(21) = 2.04610304853898
        x(22) = 2.57714
        y(22) = 2.15020309481618
        x(23) = 2.69939
        y(23) = 2.36604361024904
        x(24) = 2.82163
        y(24) = 2.77585082209359
        x(25) = 3.0
        y(25) = 3.16179622014097
        ' Built once and shared by every YoungsDFNormal instance; YoungsDF keeps its own separate
        ' curve.
        mvarSiteEffects = New Curva(1, Color.Azure)
        mvarSiteEffects.SetValues(x, y, 0)


    End Sub

    ''' <summary>
    ''' Written only in the shared constructor and read in getAcceleration on every call.
    ''' </summary>
    Private Shared mvarSiteEffects As Curva

End Class
