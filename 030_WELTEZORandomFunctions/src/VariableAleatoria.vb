Imports MathNet.Numerics

''' <summary>
''' Random variable given by its type, a central value and a dispersion. A value type: arrays
''' and locals are used without New. For LogNormal, Central is the median and Dispersion the
''' standard deviation of the logarithm; for the other types they are the mean and the standard
''' deviation. Truncada limits the variable to [Xmin, Xmax] (no upper limit when Xmax &lt;= Xmin).
''' The Beta types live on [Xmin, Xmax], or on [0, 1] when no range is set.
''' </summary>
<Serializable()>
Public Structure VariableAleatoria
    Public Tipo As TipoDistribucion
    Public Central As Double
    Public Dispersion As Double
    Public Truncada As Boolean
    Public Xmin As Double
    Public Xmax As Double
    ''' <summary>Weight of this variable when several are combined (CombinaMedia).</summary>
    Public Peso As Double

    Sub New(ByVal newTipo As TipoDistribucion)
        Tipo = newTipo
    End Sub

    ''' <summary>
    ''' Fills the variable. Varianza is taken as the dispersion as it is given (the callers pass a
    ''' standard deviation). Minimo and maximo are the range; Trunca limits the variable to it.
    ''' </summary>
    Public Sub Llena(ByVal Media As Double, ByVal Varianza As Double, ByVal Minimo As Double, ByVal maximo As Double, ByVal OrdenMomento As Integer,
                     Optional ByVal TipoDist As TipoDistribucion = TipoDistribucion.Beta, Optional ByVal Trunca As Boolean = False)
        Tipo = TipoDist
        Central = Media
        Dispersion = Varianza
        Xmin = Minimo
        Xmax = maximo
        Truncada = Trunca
    End Sub

    ''' <summary>Probability that the variable exceeds X.</summary>
    Public Function ProbEx(ByVal X As Double) As Double
        Return 1.0# - ProbNoEx(X)
    End Function

    ''' <summary>Probability that the variable does not exceed X (distribution function).</summary>
    Public Function ProbNoEx(ByVal X As Double) As Double
        Dim Lo As Double = Double.NegativeInfinity, Hi As Double = Double.PositiveInfinity
        If Truncada Or Tipo = TipoDistribucion.Truncada Or Tipo = TipoDistribucion.lognormal_t Then
            Lo = Xmin
            If Xmax > Xmin Then Hi = Xmax
        ElseIf Tipo = TipoDistribucion.TruncadaEnCero Then
            Lo = 0.0#
        End If
        If X < Lo Then Return 0.0#
        If X >= Hi Then Return 1.0#
        If Double.IsInfinity(Lo) And Double.IsInfinity(Hi) Then Return Acumulada(X)
        Dim FLo As Double = If(Double.IsInfinity(Lo), 0.0#, Acumulada(Lo))
        Dim FHi As Double = If(Double.IsInfinity(Hi), 1.0#, Acumulada(Hi))
        '   Nothing of the distribution falls in the range: all of it sits at the central value
        If FHi - FLo <= 0.0# Then Return If(X < Central, 0.0#, 1.0#)
        Return System.Math.Min(1.0#, System.Math.Max(0.0#, (Acumulada(X) - FLo) / (FHi - FLo)))
    End Function

    Private Function Acumulada(ByVal X As Double) As Double
        '   Distribution function of the untruncated variable
        If Dispersion <= 0.0# Or Tipo = TipoDistribucion.Fija Or Tipo = TipoDistribucion.Indefinida Then
            Return If(X < Central, 0.0#, 1.0#)
        End If
        Select Case Tipo
            Case TipoDistribucion.LogNormal, TipoDistribucion.lognormal_t
                If X <= 0.0# Then Return 0.0#
                Return FNorAc(System.Math.Log(X / Central) / Dispersion)
            Case TipoDistribucion.Uniforme
                Dim a As Double = Central - System.Math.Sqrt(3.0#) * Dispersion
                Return System.Math.Min(1.0#, System.Math.Max(0.0#, (X - a) / (2.0# * System.Math.Sqrt(3.0#) * Dispersion)))
            Case TipoDistribucion.Triangular
                '   Symmetric triangle about the mean, half-width sqrt(6) times the dispersion
                Dim h As Double = System.Math.Sqrt(6.0#) * Dispersion
                Dim u As Double = (X - Central) / h
                If u <= -1.0# Then Return 0.0#
                If u >= 1.0# Then Return 1.0#
                Return If(u < 0.0#, (1.0# + u) ^ 2 / 2.0#, 1.0# - (1.0# - u) ^ 2 / 2.0#)
            Case TipoDistribucion.Beta, TipoDistribucion.BetaPert, TipoDistribucion.BetaGeneralizada, TipoDistribucion.Beta_C_Tru
                Dim Lo As Double = 0.0#, Ancho As Double = 1.0#
                If Xmax > Xmin Then Lo = Xmin : Ancho = Xmax - Xmin
                Dim a As Double, b As Double
                ObtenerAyBdeBeta((Central - Lo) / Ancho, Dispersion / Ancho, a, b)
                If a <= 0.0# Or b <= 0.0# Then Return If(X < Central, 0.0#, 1.0#)
                Return BetaAcumulada(a, b, (X - Lo) / Ancho)
            Case Else
                '   Normal, Gaussiana, Truncada and TruncadaEnCero
                Return FNorAc((X - Central) / Dispersion)
        End Select
    End Function

    ''' <summary>
    ''' Two values with half the probability each that keep the central value and the
    ''' dispersion: Central * exp(-/+ Dispersion) for LogNormal, Central -/+ Dispersion otherwise.
    ''' Elements 1 (lower) and 2 (upper).
    ''' </summary>
    Public Function SacaDosConcentraciones() As ProbabilityConcentration()
        Dim C(2) As ProbabilityConcentration
        Dim d As Double = If(Tipo = TipoDistribucion.Indefinida, 0.0#, Dispersion)
        If Tipo = TipoDistribucion.LogNormal Or Tipo = TipoDistribucion.lognormal_t Then
            C(1).Value = Central * System.Math.Exp(-d)
            C(2).Value = Central * System.Math.Exp(d)
        Else
            C(1).Value = Central - d
            C(2).Value = Central + d
        End If
        C(1).Weight = 0.5#
        C(2).Weight = 0.5#
        Return C
    End Function

    ''' <summary>
    ''' Mixture of the variables, each by its Peso: the mean of the central values and the
    ''' dispersion from the mean of the second moments. Variables of weight 0 add nothing.
    ''' </summary>
    Public Shared Function CombinaMedia(ByVal Variables() As VariableAleatoria) As VariableAleatoria
        Dim R As New VariableAleatoria
        Dim Suma As Double = 0.0#, M1 As Double = 0.0#, M2 As Double = 0.0#
        For Each V As VariableAleatoria In Variables
            If V.Peso <> 0.0# Then
                If Suma = 0.0# Then R.Tipo = V.Tipo
                Suma += V.Peso
                M1 += V.Peso * V.Central
                M2 += V.Peso * (V.Dispersion ^ 2 + V.Central ^ 2)
            End If
        Next
        If Suma = 0.0# Then Return R
        R.Peso = Suma
        R.Central = M1 / Suma
        R.Dispersion = System.Math.Sqrt(System.Math.Max(0.0#, M2 / Suma - R.Central ^ 2))
        Return R
    End Function

    ''' <summary>Standard normal distribution function.</summary>
    Public Shared Function FNorAc(ByVal X As Double) As Double
        Return 0.5# * SpecialFunctions.Erfc(-X / System.Math.Sqrt(2.0#))
    End Function

    ''' <summary>Regularized incomplete beta function I_x(a, b).</summary>
    Public Shared Function BetaAcumulada(ByVal a As Double, ByVal b As Double, ByVal X As Double) As Double
        If X <= 0.0# Then Return 0.0#
        If X >= 1.0# Then Return 1.0#
        Return SpecialFunctions.BetaRegularized(a, b, X)
    End Function

    ''' <summary>Natural logarithm of the gamma function.</summary>
    Public Shared Function GAMMLN(ByVal X As Double) As Double
        Return SpecialFunctions.GammaLn(X)
    End Function

    ''' <summary>
    ''' Parameters a and b of the beta distribution on [0, 1] with the given mean and standard
    ''' deviation. Both come out 0 or less when no beta has them.
    ''' </summary>
    Public Shared Sub ObtenerAyBdeBeta(ByVal Media As Double, ByVal Desviacion As Double, ByRef a As Double, ByRef b As Double)
        If Desviacion <= 0.0# Then
            a = 0.0# : b = 0.0#
            Return
        End If
        Dim c As Double = Media * (1.0# - Media) / Desviacion ^ 2 - 1.0#
        a = Media * c
        b = (1.0# - Media) * c
    End Sub
End Structure
