' Models one risk's loss as a mixture on [0, exposure]. P0 is the chance of no loss, P1 is the
' chance of total loss, and the remaining probability is a beta shape fitted to the stored mean
' and standard deviation. BrutaANeta turns a gross loss into a net loss under a deductible, limit,
' retention and coinsurance, using truncated beta moments. AplicaCapas and its variants repeat
' that for each layer of a policy header and add the layers' moments, including cross terms.
' ObtenerABFicticia recovers the beta of the continuous part once P0 and P1 are removed, and
' ProbExcedencia and AplicaCapas depend on it. CombinaAmenazas merges several threats acting on
' the same risk.
Imports WELTEZO.RandomFunctions
Imports WELTEZO.RandomFunctions.VariableAleatoria
Imports WELTEZO.Seguro

<Serializable()> _
<CLSCompliant(True)> _
Public Class PerdidaIndividual
    ''' <summary>
    ''' Expected loss in money, on the same scale as mvarExpuesto.
    ''' </summary>
    Private mvarEsperanza As Double
    ''' <summary>
    ''' Standard deviation of the loss in money; AjustaIntegrabilidadNueva can lower it.
    ''' </summary>
    Private mvarSigma As Double
    ''' <summary>
    ''' Exposed value, the upper end of the loss range; every relative figure divides by it.
    ''' </summary>
    Private mvarExpuesto As Double
    ''' <summary>
    ''' Probability mass at zero loss; the parameterless constructor and Clear set it to 1, meaning
    ''' a certain zero loss.
    ''' </summary>
    Private mvarP0 As Double
    ''' <summary>
    ''' Probability mass at total loss, i.e. a loss equal to the whole exposure.
    ''' </summary>
    Private mvarP1 As Double


    ''' <summary>
    ''' Shared and writable by any caller; BrutaANeta treats relative means below Epsilon as no loss
    ''' and above 1 − Epsilon as total loss, and ObtenerABFicticia uses it for P0.
    ''' </summary>
    Public Shared Epsilon As Double = 0.0001


    ''' <summary>
    ''' Returns a deep copy of old through CopiaProfunda; the instance it is called on is not read.
    ''' </summary>
    Public Function SuperClon(ByVal old As PerdidaIndividual) As PerdidaIndividual
        Return CopiaProfunda.CopiaProfunda.SuperClon(Of PerdidaIndividual)(old)
    End Function

    ''' <summary>
    ''' Mean divided by sigma is not used here; it is sigma over mean, and it returns 0 unless both
    ''' mean and exposure are positive.
    ''' </summary>
    Public ReadOnly Property CoeficienteDeVariacion() As Double
        Get
            If mvarEsperanza > 0# And mvarExpuesto > 0# Then
                Return mvarSigma / mvarEsperanza
            Else
                Return 0#
            End If
        End Get
    End Property
    Public ReadOnly Property SigmaRelativa() As Double
        Get
            If mvarExpuesto > 0# Then
                Return mvarSigma / mvarExpuesto
            Else
                Return 0#
            End If
        End Get
    End Property
    ''' <summary>
    ''' Square of SigmaRelativa; ObtenerABFicticia adds EsperanzaRelativa² to it to get the relative
    ''' second moment.
    ''' </summary>
    Public ReadOnly Property VarianzaRelativa() As Double
        Get
            If mvarExpuesto > 0# Then
                Return (mvarSigma / mvarExpuesto) ^ 2
            Else
                Return 0#
            End If
        End Get
    End Property
    Public ReadOnly Property EsperanzaRelativa() As Double
        Get
            If mvarExpuesto > 0# Then
                Return mvarEsperanza / mvarExpuesto
            Else
                Return 0#
            End If
        End Get
    End Property
    Public ReadOnly Property Esperanza() As Double
        Get
            Return mvarEsperanza
        End Get
    End Property
    Public ReadOnly Property DesviacionEstandar() As Double
        Get
            Return mvarSigma
        End Get
    End Property
    Public ReadOnly Property Varianza() As Double
        Get
            Return mvarSigma ^ 2
        End Get
    End Property
    Public ReadOnly Property ValorExpuesto() As Double
        Get
            Return mvarExpuesto
        End Get
    End Property

    Public ReadOnly Property P0() As Double
        Get
            Return mvarP0
        End Get
    End Property

    Public ReadOnly Property P1() As Double
        Get
            Return mvarP1
        End Get
    End Property

    ''' <summary>
    ''' Scales mean and sigma by c but keeps exposure, P0 and P1 from p1, so the result's relative
    ''' mean changes with c.
    ''' </summary>
    Public Shared Operator *(ByVal p1 As PerdidaIndividual, ByVal c As Double) As PerdidaIndividual
        Dim renglon As New PerdidaIndividual()

        renglon.IgualaCon(p1)
        renglon.mvarEsperanza = p1.mvarEsperanza * c
        renglon.mvarSigma = p1.mvarSigma * c

        Return renglon

    End Operator

    ''' <summary>
    ''' Adds means, exposures and standard deviations directly, which matches fully correlated
    ''' losses. The combined P0 and P1 are the smaller of the two.
    ''' </summary>
    Public Shared Operator +(ByVal p1 As PerdidaIndividual, ByVal p2 As PerdidaIndividual) As PerdidaIndividual
        Dim renglon As New PerdidaIndividual()

        renglon.mvarEsperanza = p1.mvarEsperanza + p2.mvarEsperanza
        renglon.mvarSigma = p1.mvarSigma + p2.mvarSigma
        renglon.mvarExpuesto = p1.mvarExpuesto + p2.mvarExpuesto
        renglon.mvarP0 = Math.Min(p1.mvarP0, p2.mvarP0)
        renglon.mvarP1 = Math.Min(p1.mvarP1, p2.mvarP1)

        Return renglon

    End Operator

    ''' <summary>
    ''' Copies all five fields by value, so the target does not share state with newP afterwards.
    ''' </summary>
    Public Sub IgualaCon(ByVal newP As PerdidaIndividual)

        mvarEsperanza = newP.mvarEsperanza
        mvarSigma = newP.mvarSigma
        mvarExpuesto = newP.mvarExpuesto
        mvarP0 = newP.mvarP0
        mvarP1 = newP.mvarP1

    End Sub

    Public Sub New()
        mvarEsperanza = 0
        mvarSigma = 0
        mvarExpuesto = 0
        mvarP0 = 1
        mvarP1 = 0

    End Sub

    Public Sub New(ByVal Esperanza As Double, ByVal Sigma As Double, ByVal Expuesto As Double, ByVal P0 As Double, ByVal P1 As Double)
        mvarEsperanza = Esperanza
        mvarSigma = Sigma
        mvarExpuesto = Expuesto
        mvarP0 = P0
        mvarP1 = P1

    End Sub

    Public Sub Clear()
        mvarEsperanza = 0
        mvarSigma = 0
        mvarExpuesto = 0
        mvarP0 = 1
        mvarP1 = 0

    End Sub

    Public Shared Function Nula() As PerdidaIndividual
        Dim nueva As New PerdidaIndividual()
        Return nueva
    End Function

    ''' <summary>
    ''' A certain total loss: the mean equals the exposure, sigma is 0, P0 is 0 and P1 is 1.
    ''' </summary>
    Public Shared Function Total(ByVal expuesto As Double) As PerdidaIndividual
        Dim nueva As New PerdidaIndividual(expuesto, 0#, expuesto, 0, 1)

        Return nueva

    End Function

    ''' <summary>
    ''' Multiplies mean, sigma and exposure by the factor; P0 and P1 are kept because proportional
    ''' scaling moves no probability mass.
    ''' </summary>
    Public Function SacaRetenida(ByVal FactordeDeRetencion As Double) As PerdidaIndividual
        Return New PerdidaIndividual(mvarEsperanza * FactordeDeRetencion, mvarSigma * FactordeDeRetencion, mvarExpuesto * FactordeDeRetencion, mvarP0, mvarP1)
    End Function

    ''' <summary>
    ''' Inverse of SacaRetenida. A factor of zero or less returns Nula instead of dividing.
    ''' </summary>
    Public Function SacaTotal(ByVal FactorDeRetencion As Double) As PerdidaIndividual
        If FactorDeRetencion > 0 Then
            Return New PerdidaIndividual(mvarEsperanza / FactorDeRetencion, mvarSigma / FactorDeRetencion, mvarExpuesto / FactorDeRetencion, mvarP0, mvarP1)
        Else
            Return Nula()
        End If
    End Function

    ''' <summary>
    ''' Gross-to-net loss under one set of insurance conditions. Limit and deductible become
    ''' fractions of the exposure, and retention times (1 − coinsurance) scales the money results.
    ''' Example: exposure 100, limit 80, deductible 5% of an insurable 100, retention 50,
    ''' coinsurance 20 give LimiteRelativo 0.8, DeducibleRelativo 0.05, PonderadorComplemento 0.4,
    ''' and a net exposure of 100·0.75·0.4 = 30.
    ''' </summary>
    Public Function BrutaANeta(ByVal Seg As WELTEZO.Seguro.CondicionesDeSeguro) As PerdidaIndividual
        If mvarExpuesto <= 0 Or mvarEsperanza <= 0 Then Return Nula()

        Dim LimiteRelativo As Double, DeducibleRelativo As Double, Retencion As Double
        Dim coaseguro As Double, PonderadorComplemento As Double
        Dim ValorExpuestoNeto As Double, EsperanzaRelativa As Double
        Dim EsTotal As Boolean, EsNula As Boolean

        'comencemos calculando los parámetros de la distribución retenida
        '1ero los simples
        LimiteRelativo = Math.Min(Seg.Limite / mvarExpuesto, 1)
        DeducibleRelativo = Seg.Deducible / 100 * Seg.Asegurable / mvarExpuesto
        Retencion = Seg.Retencion / 100
        coaseguro = Seg.Coaseguro / 100
        PonderadorComplemento = (1 - coaseguro) * Retencion

        ' With no cap and no deductible, the net loss is only the gross loss scaled by
        ' PonderadorComplemento.
        If LimiteRelativo = 1 And DeducibleRelativo = 0 Then
            'No hay truncación
            Return Me.SacaRetenida(PonderadorComplemento)
        Else
            '1era verificación: Si la pérdida esp. relativa es menor que Epsilon prácticamente no hay pérdida
            EsperanzaRelativa = Me.EsperanzaRelativa()
            EsNula = (EsperanzaRelativa < Epsilon)
            If EsNula Then
                Return New PerdidaIndividual(0, 0, mvarExpuesto * PonderadorComplemento, 1, 0)
            Else
                EsTotal = (EsperanzaRelativa > (1 - Epsilon))
                If EsTotal Then
                    Return Total(mvarExpuesto * PonderadorComplemento)
                Else
                    'Empezamos con la Bruta a Neta
                    ValorExpuestoNeto = Me.ValorExpuesto() * (LimiteRelativo - DeducibleRelativo) * PonderadorComplemento
                    ' A zero sigma means a point mass at the mean, so the net loss is zero, full,
                    ' or the mean minus the deductible. Example above with a mean of 30: relative
                    ' 0.3 lies between 0.05 and 0.8, giving 100·0.25·0.4 = 10.
                    If mvarSigma = 0# Then 'El caso especial de la esperanza sin var.
                        Dim EsperanzaRelativaBruta As Double, EsperanzaNetaRelativa As Double
                        Dim VarianzaRelativaBruta As Double

                        EsperanzaRelativaBruta = mvarEsperanza / mvarExpuesto  'la esperanza ya es relativa por ser degenerada
                        VarianzaRelativaBruta = 0
                        If EsperanzaRelativaBruta <= DeducibleRelativo Then
                            '¿Que sucede si no hay varianza?
                            Return New PerdidaIndividual(0, 0, ValorExpuestoNeto, 1, 0)
                        ElseIf EsperanzaRelativaBruta >= LimiteRelativo Then
                            '¿Que sucede si no hay varianza?
                            Return New PerdidaIndividual(ValorExpuestoNeto, 0, ValorExpuestoNeto, 0, 1)
                        Else
                            'funciona igual que una beta sin varianza
                            EsperanzaNetaRelativa = Me.ValorExpuesto() * (EsperanzaRelativaBruta - DeducibleRelativo) * PonderadorComplemento
                            Return New PerdidaIndividual(EsperanzaNetaRelativa, 0, ValorExpuestoNeto, 0, 0)
                        End If
                    Else 'Hay varianza, trabajamos con la beta truncada
                        Dim alfa As Double, beta As Double
                        'Ahora calculamos los parámetros de la Beta, una vez con la Esperanza Relativa
                        ObtenerAyBdeBeta(mvarEsperanza / mvarExpuesto, mvarSigma / mvarExpuesto, alfa, beta)
                        If alfa <= 0 Or beta <= 0 Then
                            Throw New Exception(My.Resources.Textos.ParamA_BMenores)
                        End If

                        ' With GAMMLN as the log-gamma, exp(L1 + alfa·ln x + beta·ln(1−x)) is the
                        ' step in the incomplete-beta recurrence from alfa to alfa+1. L2 is the
                        ' same step from alfa+1 to alfa+2.
                        Dim L1 As Double  'La usamos porque hay términos repetidos
                        L1 = GAMMLN(alfa + beta) - GAMMLN(alfa + 1) - GAMMLN(beta)
                        Dim L2 As Double  'La usamos porque hay términos repetidos
                        L2 = Math.Log(alfa + beta) + L1 - Math.Log(alfa + 1)
                        Dim beta1 As Double
                        ' Probability that the relative loss stays at or below the deductible; it
                        ' is returned as the net P0.
                        beta1 = BetaAcumulada(alfa, beta, DeducibleRelativo)
                        Dim t1 As Double, t0 As Double  'La usamos porque hay términos repetidos
                        If DeducibleRelativo > 0 Then
                            ' t1 is BetaAcumulada(alfa+1, beta, d) computed by the recurrence; if
                            ' rounding makes it negative it is computed directly. t0 does the same
                            ' for alfa+2. With no deductible all three terms coincide at x = 0.
                            t1 = beta1 - Math.Exp(L1 + alfa * Math.Log(DeducibleRelativo) + beta * Math.Log(1 - DeducibleRelativo))
                            If t1 < 0 Then
                                t1 = BetaAcumulada(alfa + 1, beta, DeducibleRelativo)
                            End If
                            t0 = t1 - Math.Exp(L2 + (alfa + 1) * Math.Log(DeducibleRelativo) + beta * Math.Log(1 - DeducibleRelativo))
                            If t0 < 0 Then
                                t0 = BetaAcumulada(alfa + 2, beta, DeducibleRelativo)
                            End If
                        Else
                            t1 = beta1
                            t0 = t1
                        End If
                        Dim beta2 As Double
                        ' Probability that the relative loss stays at or below the limit; 1 −
                        ' beta2 is returned as the net P1, the chance the cap is reached.
                        beta2 = BetaAcumulada(alfa, beta, LimiteRelativo)
                        Dim t2 As Double, t3 As Double  'La usamos porque hay términos repetidos
                        ' Same recurrence at the limit. When the limit is the whole exposure, ln(1
                        ' − LimiteRelativo) would be undefined, so t2 and t3 reuse beta2.
                        If LimiteRelativo < 1 Then
                            t2 = beta2 - Math.Exp(L1 + alfa * Math.Log(LimiteRelativo) + beta * Math.Log(1 - LimiteRelativo))
                            If t2 < 0 Then
                                t2 = BetaAcumulada(alfa + 1, beta, LimiteRelativo)
                            End If
                            t3 = t2 - Math.Exp(L2 + (alfa + 1) * Math.Log(LimiteRelativo) + beta * Math.Log(1 - LimiteRelativo))
                            If t3 < 0 Then
                                t3 = BetaAcumulada(alfa + 2, beta, LimiteRelativo)
                            End If
                        Else
                            t2 = beta2
                            t3 = t2
                        End If
                        Dim EsperanzaRetenida As Double
                        ' Partial mean of the loss between deductible and limit: E[X·1(d<X≤L)]
                        ' equals alfa/(alfa+beta) times the alfa+1 cumulative difference.
                        EsperanzaRetenida = (t2 - t1) * alfa / (alfa + beta)
                        Dim EsperanzaTransferida As Double
                        ' d·P(d<X≤L), which is subtracted so that each loss in the band pays X −
                        ' d.
                        EsperanzaTransferida = DeducibleRelativo * (beta2 - beta1)
                        Dim EsperanzaAHumana As Double
                        ' (L − d)·P(X > L): losses beyond the limit pay the full band width.
                        EsperanzaAHumana = (LimiteRelativo - DeducibleRelativo) * (1 - beta2)
                        Dim Varianza As Double
                        ' Partial second moment E[X²·1(d<X≤L)] taken from the alfa+2 cumulative
                        ' difference.
                        Varianza = alfa * (alfa + 1) / ((alfa + beta) * (alfa + beta + 1)) * (t3 - t0)

                        'Ahora hacemos los ajustes para que varianza ³ 0 y para que el valor esperado sea positivo
                        Dim ValorEsp As Double, ValorSig As Double
                        ' Net mean is E[min(max(X−d,0), L−d)]. It is floored at 0 because
                        ' cancellation in the terms above can go slightly negative.
                        ValorEsp = Math.Max(EsperanzaRetenida - EsperanzaTransferida + EsperanzaAHumana, 0.0#)
                        ' Despite its name this is the net variance: the second moment of the
                        ' clipped payout, expanded from the partial moments, minus the squared
                        ' mean. It is floored at 0 before taking the square root.
                        ValorSig = Math.Max(Varianza - 2 * DeducibleRelativo * EsperanzaRetenida + DeducibleRelativo * EsperanzaTransferida + (LimiteRelativo - DeducibleRelativo) * EsperanzaAHumana - ValorEsp ^ 2, 0.0#)

                        'Ahora los llevando a los montos reales
                        Dim ValorEspRelativo As Double = +ValorEsp
                        If ValorEspRelativo < Epsilon Then
                            Return New PerdidaIndividual(0, 0, ValorExpuestoNeto, 1, 0)
                        ElseIf ValorEspRelativo > 1 - Epsilon Then
                            Return New PerdidaIndividual(ValorExpuestoNeto, 0, ValorExpuestoNeto, 0, 1)
                        Else
                            ' Converts back to money using the gross exposure and the retention
                            ' factor; the returned exposure is already net.
                            ValorEsp = +ValorEsp * Me.ValorExpuesto() * PonderadorComplemento
                            ValorSig = Math.Sqrt(ValorSig) * Me.ValorExpuesto() * PonderadorComplemento
                            Dim ResPerdida As New PerdidaIndividual()
                            ResPerdida.IgualaCon(New PerdidaIndividual(ValorEsp, ValorSig, ValorExpuestoNeto, beta1, 1 - beta2))
                            Return ResPerdida
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' A beta on [0, E] with mean m needs variance below m(E − m). Sigma is capped at the square
    ''' root of 95% of that bound. Example: m 20, E 100 gives a cap of √1520 ≈ 38.99.
    ''' </summary>
    Public Sub AjustaIntegrabilidadNueva()
        Dim sigmaCota As Double
        sigmaCota = Math.Sqrt(0.95 * mvarEsperanza * (mvarExpuesto - mvarEsperanza))
        If mvarSigma > sigmaCota Then
            mvarSigma = sigmaCota
        End If
    End Sub

    ''' <summary>
    ''' Beta parameters of the continuous part once the point masses P0 (at 0) and P1 (at 1) are
    ''' removed. The continuous part has weight PTest = 1 − P0 − P1. It returns (0, 0) when there is
    ''' no loss, when P0 is essentially 1, when PTest ≤ 0, or when the moments leave no room for
    ''' spread.
    ''' </summary>
    Public Sub ObtenerABFicticia(ByRef a1 As Double, ByRef b1 As Double)
        If mvarExpuesto <= 0 Or mvarEsperanza <= 0 Then
            a1 = 0#
            b1 = 0#
        ElseIf Me.P0 > 1 - Epsilon Then
            a1 = 0#
            b1 = 0#
        Else
            ' A relative mean below P1 would leave the continuous part a negative mean.
            If Me.EsperanzaRelativa < Me.P1 Then
                Throw New Exception(My.Resources.Textos.ProblemasEnFicticia)
            End If

            'Al ser la más pequeña de todas las distribuciones P(.) <= Fa,b(.), de aquí surgió al arqueo con Saporta
            Dim PTest As Double
            PTest = 1 - P0() - P1()

            If PTest <= 0 Then
                a1 = 0#
                b1 = 0#
                Return
            End If

            'obtenemos los momentos relativos de la esperanza y la varianza
            Dim EspRelativa As Double
            Dim varTest As Double
            'Tengo que empezar por un chequeo de consistencia por las dudas
            EspRelativa = Me.VarianzaRelativa + Math.Pow(Me.EsperanzaRelativa, 2)

            ' The smallest second moment reachable with a degenerate continuous part. Example:
            ' mean 0.3, P0 0.2, P1 0.1 gives PTest 0.7 and varTest 0.1 + 0.04/0.7 ≈ 0.157. A
            ' relative sigma of 0.2 (second moment 0.13) falls under it; 0.3 (0.18) does not.
            varTest = P1() + ((Me.EsperanzaRelativa - P1()) ^ 2) / PTest

            If EspRelativa <= varTest Then
                'Cuando sucede esto , es prob. Que no exista beta ficticia que lo pueda explicar si s < 0
                If Me.DesviacionEstandar() > 0 Then
                    a1 = 0.0#
                    b1 = 0.0#
                Else
                    a1 = 0.0#
                    b1 = 0.0#
                End If
            Else
                'obtenemos la esperanza y la varianza relativa de la ficticia
                Dim EsperanzaRelativaFictcia As Double, VarianzaRelativaFicticia As Double
                Dim AproximaSD As Double

                ' Solves mean = P1 + PTest·m_f and second moment = P1 + PTest·s_f for the
                ' continuous part. Example with sigma 0.3: m_f ≈ 0.286, s_f ≈ 0.114, variance ≈
                ' 0.033.
                EsperanzaRelativaFictcia = (Me.EsperanzaRelativa - Me.mvarP1) / PTest
                VarianzaRelativaFicticia = (EspRelativa - Me.mvarP1) / PTest

                'hay que añadir un chequeo extra para que no de varianza negativa
                'por ahí me hace andar en U para el otro lado y en lugar de hacerlo grande lo hace chico
                AproximaSD = VarianzaRelativaFicticia - EsperanzaRelativaFictcia ^ 2
                ' A non-positive variance is replaced by a tiny one (0.1% of the mean, squared) so
                ' ObtenerAyBdeBeta still gets a spread.
                If AproximaSD <= 0 Then
                    AproximaSD = (0.001 * EsperanzaRelativaFictcia) ^ 2
                End If

                ObtenerAyBdeBeta(EsperanzaRelativaFictcia, Math.Sqrt(AproximaSD), a1, b1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' P(loss &gt; value) from the mixture: 1 − [P0 + PTest·F(value/exposure)]. A coefficient of
    ''' variation under 0.0001 is treated as a point mass at the mean, so the answer is 1 below the
    ''' mean and 0 from it on.
    ''' </summary>
    Public Function ProbExcedencia(ByVal ValorEnPesos As Double) As Double
        Dim ValorRelativo As Double, a As Double, b As Double
        If Me.ValorExpuesto() <= 0 Then Return 0.0#
        If Me.Esperanza() <= 0 Then Return 0.0#
        If Me.CoeficienteDeVariacion() < 0.0001 Then
            If ValorEnPesos < mvarEsperanza Then
                Return 1
            Else
                Return 0
            End If
        Else
            ObtenerABFicticia(a, b)

            ValorRelativo = ValorEnPesos / mvarExpuesto
            If ValorRelativo >= 1.0# Then
                Return 0.0#
            Else
                ' With no continuous part, only the total-loss mass can exceed a value below the
                ' exposure.
                If a = 0 And b = 0 Then
                    Return mvarP1
                Else
                    Return 1 - (mvarP0 + (1 - mvarP0 - mvarP1) * BetaAcumulada(a, b, ValorRelativo))
                End If

            End If

        End If
    End Function

    ''' <summary>
    ''' Layer-by-layer gross-to-net with a beta fitted straight to the gross moments. Layer i spans
    ''' Capas(i−1).Limite to Capas(i).Limite. It is priced by BrutaANeta with the lower bound passed
    ''' as a percentage of the exposure. Retained and coinsurance-complement shares are summed
    ''' together with their cross-layer covariances. EsperanzasPorCapa receives each layer's
    ''' retained mean, indexed from 1.
    ''' </summary>
    Public Function AplicaCapasViejo(ByVal CabPol As WELTEZO.Seguro.CabezaPoliza, ByRef EsperanzasPorCapa() As Double) As PerdidaIndividualMultiple
        ReDim EsperanzasPorCapa(CabPol.NumCapas)

        If mvarEsperanza = 0 Or mvarExpuesto = 0 Then
            Return New PerdidaIndividualMultiple
        End If

        'calcular la perdida retenida
        Dim perdidaretenida As Double = 0, perdidahumana As Double = 0
        Dim EsperanzaRelativa As Double = mvarEsperanza / mvarExpuesto
        Dim SigmaRelativa As Double = mvarSigma / mvarExpuesto
        Dim alfa As Double, beta As Double, alfaMas1 As Double
        ObtenerAyBdeBeta(EsperanzaRelativa, SigmaRelativa, alfa, beta)
        alfaMas1 = alfa + 1

        'ahora me armo un perdida individual, de ahi puedo ir haciendo sacacapas rapidamente
        Dim esperanzaRetenida As Double = 0, esperanzaHumana As Double = 0
        Dim a1 As Double = 0, a2 As Double = 0
        Dim limiterelativo(CabPol.NumCapas) As Double, retencion(CabPol.NumCapas) As Double, complementocoaseguro(CabPol.NumCapas) As Double

        Dim numcapasreales As Integer = CabPol.NumCapas

        ' Stops at the first layer whose limit reaches the exposure and clips it to 1; higher
        ' layers cannot be touched.
        For i As Integer = 0 To CabPol.NumCapas
            limiterelativo(i) = CabPol.Capas(i).Limite / mvarExpuesto
            If (limiterelativo(i) >= 1) Then
                limiterelativo(i) = 1
                numcapasreales = i
                Exit For
            End If
        Next i

        For i As Integer = 1 To numcapasreales
            complementocoaseguro(i) = 1 - CabPol.Capas(i).Coaseguro / 100
            retencion(i) = (CabPol.Capas(i).Retencion / 100) * complementocoaseguro(i)

            Const maei As Double = 100.0# 'No supongo ningún maei para y la empresa asegura al 100%

            Dim delta As Double
            delta = CabPol.Capas(i - 1).Limite / mvarExpuesto * 100

            Dim CondSegCapa As New WELTEZO.Seguro.CondicionesDeSeguro(mvarExpuesto, CabPol.Capas(i).Limite, delta, 0, maei, False)
            Dim pcapa As PerdidaIndividual = BrutaANeta(CondSegCapa)

            ' These sums add each layer's net exposure, weighted by share, and become the result's
            ' exposures.
            esperanzaRetenida += pcapa.mvarExpuesto * retencion(i)
            esperanzaHumana += pcapa.mvarExpuesto * complementocoaseguro(i)

            Dim EsperanzaCapa As Double = pcapa.mvarEsperanza * retencion(i) * (1 - mvarP0 - mvarP1)
            EsperanzasPorCapa(i) = EsperanzaCapa
            perdidaretenida += EsperanzaCapa

            Dim DcapaH As Double = pcapa.mvarEsperanza * complementocoaseguro(i) * (1 - mvarP0 - mvarP1)
            perdidahumana += DcapaH

            ' Layer second moment E[Y²] = σ² + μ², weighted by squared share and by the
            ' continuous-part probability.
            Dim ecpa As Double = (pcapa.mvarSigma ^ 2 + pcapa.mvarEsperanza ^ 2)
            a1 += ecpa * retencion(i) ^ 2 * (1 - mvarP0 - mvarP1)
            a2 += ecpa * complementocoaseguro(i) ^ 2 * (1 - mvarP0 - mvarP1)
        Next i

        ' Cross terms for each pair i < j: the relative width of layer i times the relative
        ' expected loss into layer j, built from cumulative betas at layer j's bounds. The result
        ' is scaled to money by exposure² and doubled.
        For i As Integer = 1 To numcapasreales - 1
            Dim s1 As Double

            s1 = limiterelativo(i) - limiterelativo(i - 1)

            For j As Integer = i + 1 To numcapasreales

                Dim s2 As Double
                s2 = limiterelativo(j) - limiterelativo(j - 1)

                Dim c1 As Double, c2 As Double, c3 As Double
                c3 = s1 * EsperanzaRelativa * (BetaAcumulada(alfaMas1, beta, limiterelativo(j)) - BetaAcumulada(alfaMas1, beta, limiterelativo(j - 1)))
                c2 = s1 * (limiterelativo(j - 1) * (BetaAcumulada(alfa, beta, limiterelativo(j)) - BetaAcumulada(alfa, beta, limiterelativo(j - 1))))
                c1 = s1 * s2 * (1 - BetaAcumulada(alfa, beta, limiterelativo(j)))
                Dim caux As Double, KVar As Double
                caux = (c3 - c2 + c1)
                KVar = caux * (mvarExpuesto ^ 2)

                a1 += 2 * retencion(i) * retencion(j) * KVar * (1 - mvarP0 - mvarP1)
                a2 += 2 * complementocoaseguro(i) * complementocoaseguro(j) * KVar * (1 - mvarP0 - mvarP1)
            Next j
        Next i

        ' Second moment minus squared mean. It is floored at 1e−10 so Math.Sqrt never gets a
        ' negative or zero argument.
        Dim VarP As Double = a1 - perdidaretenida ^ 2
        If VarP < 1E-10 Then VarP = 1.0E-10
        Dim VarHU As Double = a2 - perdidahumana ^ 2
        If VarHU < 1E-10 Then VarHU = 1.0E-10

        Dim probP0 As Double, probP1 As Double

        'P0, P1 no va
        If CabPol.Capas(0).Limite = 0.0# Then
            probP0 = mvarP0
            probP1 = (1 - BetaAcumulada(alfa, beta, CabPol.Capas(CabPol.NumCapas).Limite / mvarExpuesto)) * (1 - mvarP0)
        Else
            probP0 = BetaAcumulada(alfa, beta, CabPol.Capas(0).Limite / mvarExpuesto)
            probP1 = 1 - BetaAcumulada(alfa, beta, CabPol.Capas(CabPol.NumCapas).Limite / mvarExpuesto)
        End If

        Dim PerdidasOutput As New WELTEZO.LossFunctions.PerdidaIndividualMultiple
        ' The result object's Retenida carries the retained figures and Total carries the
        ' coinsurance-complement figures; Humana is left empty.
        PerdidasOutput.mvarRetenida = New PerdidaIndividual(perdidaretenida, Math.Sqrt(VarP), esperanzaRetenida, probP0, probP1)
        PerdidasOutput.mvarTotal = New PerdidaIndividual(perdidahumana, Math.Sqrt(VarHU), esperanzaHumana, probP0, probP1)
        PerdidasOutput.mvarHumana = New PerdidaIndividual
        Return PerdidasOutput

    End Function

    ''' <summary>
    ''' Net loss after the policy's layers, using the P0/P1 mixture. It first copies layers into a
    ''' temporary header, stopping at and clipping to the exposure the first one that reaches it.
    ''' Each layer's factor is retention × (1 − coinsurance). EsperanzaCapa receives each layer's
    ''' net mean, indexed from 1.
    ''' </summary>
    Public Function AplicaCapas(ByVal CabPol As CabezaPoliza, ByRef EsperanzaCapa() As Double) As PerdidaIndividual
        ReDim EsperanzaCapa(CabPol.NumCapas)
        If Esperanza = 0 Or ValorExpuesto = 0 Then Return Me.Nula()

        Dim factorCapa(CabPol.NumCapas) As Double
        Dim TempCabeza As New CabezaPoliza(TiposPoliza.PrimerRiesgo, "TEMPORAL", "TEMPORAL", False)
        For i As Integer = 1 To CabPol.NumCapas
            factorCapa(i) = CabPol.Capas(i).Retencion / 100 * (1 - CabPol.Capas(i).Coaseguro / 100)
            If CabPol.Capas(i).Limite >= mvarExpuesto Then
                Dim CapaAux As New Capa
                CapaAux.Llena(mvarExpuesto, CabPol.Capas(i).Retencion, CabPol.Capas(i).Coaseguro, 0)
                TempCabeza.AgregaCapa(CapaAux)
                Exit For
            End If
            Dim CapaIn As New Capa
            CapaIn.Llena(CabPol.Capas(i).Limite, CabPol.Capas(i).Retencion, CabPol.Capas(i).Coaseguro, 0)
            TempCabeza.AgregaCapa(CapaIn)
        Next i

        ' A near-total gross loss maps to a total loss of the header's indemnifiable value. A
        ' zero-spread loss is passed straight through the header's own BrutaANeta.
        If Me.EsperanzaRelativa > 0.99999 Then
            Return Me.Total(TempCabeza.ValorIndemnizableARetencionDePoliza())
        ElseIf Me.DesviacionEstandar <= 0 Then
            Dim MontoEsperanzaNeta As Double = TempCabeza.BrutaANeta(Esperanza, QuienPaga.Social)
            Return New PerdidaIndividual(MontoEsperanzaNeta, 0.0#, TempCabeza.ValorIndemnizableARetencionDePoliza(), 0.0#, 0.0#)
        Else
            'LIMITES RELATIVOS
            'permite agregar el extra monto del máximo
            Dim alfa As Double = 0.0#, beta As Double = 0.0#
            Me.ObtenerABFicticia(alfa, beta)
            ' (0, 0) from ObtenerABFicticia means no continuous part, so without a total-loss
            ' chance the result is a certain zero loss.
            If alfa = 0 And beta = 0 And P1() = 0 Then 'no necesita las ficticias
                Return New PerdidaIndividual(0.0#, 0.0#, TempCabeza.ValorIndemnizableARetencionDePoliza(), 1, 0.0#)
            Else
                'para no tener overflow
                Dim mediarel As Double = If(alfa + beta > 0, alfa / (alfa + beta), 0.0#)
                Dim sigmarel As Double = If(alfa + beta > 0, Math.Sqrt(alfa * beta / (alfa + beta) ^ 2 / (alfa + beta + 1)), 0.0#)

                ' A unit-exposure loss with the fitted beta; each layer is then evaluated on the
                ' relative scale and scaled back by mvarExpuesto.
                Dim FictGeneral As PerdidaIndividual = New PerdidaIndividual(mediarel, sigmarel, 1, 0, 0)

                'ahora tengo que aplicar los límites a la beta,
                Dim Esperanza As Double = 0, Varianza As Double = 0, Dman As Double = 0
                For i As Integer = 1 To TempCabeza.NumCapas
                    Dim Delta As Double = TempCabeza.Capas(i - 1).Limite / mvarExpuesto * 100
                    Dim LimiteRelativo As Double = TempCabeza.Capas(i).Limite / mvarExpuesto
                    Dim CondSegCapa As New WELTEZO.Seguro.CondicionesDeSeguro(1, LimiteRelativo, Delta, 0, 100, False)

                    Dim Neta As PerdidaIndividual = FictGeneral.BrutaANeta(CondSegCapa)
                    Dim delta2 As Double = LimiteRelativo - Delta / 100
                    ' Layer mean mixes the continuous part with the total-loss mass. A total loss
                    ' fills the layer's whole relative width delta2, since Delta is a percentage.
                    Dim EspCapa As Double = ((1 - P0() - P1()) * Neta.Esperanza + P1() * delta2) * mvarExpuesto
                    Dim VarCapa As Double = ((1 - P0() - P1()) * (Neta.Varianza + Neta.Esperanza ^ 2) + P1() * delta2 ^ 2) * mvarExpuesto ^ 2

                    EsperanzaCapa(i) = EspCapa * factorCapa(i)
                    Esperanza += EspCapa * factorCapa(i)
                    'Esta parte es la importante
                    'el +covar*2
                    Varianza = Varianza + VarCapa * factorCapa(i) ^ 2 + 2 * Dman * factorCapa(i) * EspCapa
                    ' After the loop Dman is the total weighted width of all layers, which becomes
                    ' the result's exposure.
                    Dman += TempCabeza.AnchoCapa(i) * factorCapa(i)
                Next

                Dim varneta As Double = Math.Max(Varianza - Esperanza ^ 2, 0)

                'IMPORTANTE
                Dim MontoTope As Double = TempCabeza.Capas(TempCabeza.NumCapas).Limite
                Dim probP1 As Double = Me.ProbExcedencia(MontoTope)

                'recordar que el porcentaje de excedente retenido de un total es PBruta, y os porcentajes se hacen en relativo
                Dim MontoCritico As Double = TempCabeza.PBrutaCritica()
                ' P0 is the chance the gross loss stays at or below the header's PBrutaCritica
                ' amount; P1 is the chance it exceeds the top layer limit.
                Dim probP0 As Double = 1 - Me.ProbExcedencia(MontoCritico)

                Dim ResPerd As New PerdidaIndividual(Esperanza, Math.Sqrt(varneta), Dman, probP0, probP1)

                Return ResPerd
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs AplicaCapas twice on rebuilt headers of the same layers. The first run fills
    ''' EsperanzaCapa and goes into Retenida. The second run uses a throwaway array and goes into
    ''' Total. Humana is left empty.
    ''' </summary>
    Public Function AplicaCapasMultiple(ByVal CabPol As CabezaPoliza, ByRef EsperanzaCapa() As Double) As PerdidaIndividualMultiple
        'primer paso saca capas real
        Dim CabGeneral As New CabezaPoliza(CabPol.Tipo, "Temporal", "Temporal", False)
        For i As Integer = 1 To CabPol.NumCapas
            Dim nuevaCapa As New Capa
            nuevaCapa.Llena(CabPol.Capas(i).Limite, CabPol.Capas(i).Retencion, CabPol.Capas(i).Coaseguro, 0.0#)
            CabGeneral.AgregaCapa(nuevaCapa)
        Next

        Dim PerdidaReal As PerdidaIndividual = AplicaCapas(CabGeneral, EsperanzaCapa)

        CabGeneral = New CabezaPoliza(CabPol.Tipo, "Temporal", "Temporal", False)
        For i As Integer = 1 To CabPol.NumCapas
            Dim nuevaCapa As New Capa
            If CabPol.Tipo = TiposPoliza.PrimerRiesgo And i = 1 Then
                nuevaCapa.Llena(CabPol.Capas(i).Limite, 0.0#, CabPol.Capas(i).Coaseguro, 0.0#)
            Else
                nuevaCapa.Llena(CabPol.Capas(i).Limite, 100#, CabPol.Capas(i).Coaseguro, 0.0#)
            End If
            nuevaCapa.Llena(CabPol.Capas(i).Limite, 100#, CabPol.Capas(i).Coaseguro, 0.0#)
            CabGeneral.AgregaCapa(nuevaCapa)
        Next

        Dim Dummy(0) As Double
        Dim PerdidaHtotal As PerdidaIndividual = Me.AplicaCapas(CabGeneral, Dummy)

        Return New PerdidaIndividualMultiple(PerdidaHtotal, PerdidaReal, New PerdidaIndividual())
    End Function

    ''' <summary>
    ''' Divides mean and sigma by exposure and sets exposure to 1, keeping P0 and P1.
    ''' </summary>
    Public Function ToRelative() As PerdidaIndividual
        Return New PerdidaIndividual(Me.EsperanzaRelativa, Me.SigmaRelativa, 1.0#, Me.mvarP0, Me.mvarP1)
    End Function

    ''' <summary>
    ''' Merges 1-based per-threat losses on one risk; a single entry is returned unchanged. The
    ''' combined relative mean treats threats as independent triggers. The spread is taken from the
    ''' threat with the largest money mean. Everything is re-expressed on the largest exposure, with
    ''' P0 and P1 reset to 0.
    ''' </summary>
    Public Shared Function CombinaAmenazas(ByVal PorAmenaza() As PerdidaIndividual) As PerdidaIndividual
        Dim MaxExpuesto As Double, tamA As Integer
        tamA = UBound(PorAmenaza)
        If tamA = 1 Then Return PorAmenaza(1)

        MaxExpuesto = 0.0#
        Dim PRelativas(tamA) As PerdidaIndividual
        For i As Integer = 1 To tamA
            MaxExpuesto = Math.Max(MaxExpuesto, PorAmenaza(i).mvarExpuesto)
            PRelativas(i) = PorAmenaza(i).ToRelative
        Next

        Dim acuXpi As Double = 0.0#, desvHum As Double = 0.0#, Imax As Integer = 0, Xmax As Double = -1.0E+20
        For i As Integer = 1 To tamA
            ' Running union probability: acc + e − acc·e equals 1 − Π(1 − e_i). Example: 0.2 then
            ' 0.3 gives 0.2 + 0.3 − 0.06 = 0.44, which is 1 − 0.8·0.7.
            acuXpi += PRelativas(i).mvarEsperanza - acuXpi * PRelativas(i).mvarEsperanza
            If PorAmenaza(i).mvarEsperanza > Xmax Then Xmax = PorAmenaza(i).mvarEsperanza : Imax = i
        Next

        ' The combined relative sigma is that threat's coefficient of variation times the combined
        ' relative mean.
        If Imax > 0 Then desvHum += (PorAmenaza(Imax).CoeficienteDeVariacion * acuXpi) ^ 2


        Dim ReExpresada As New PerdidaIndividual(acuXpi * MaxExpuesto, Math.Sqrt(desvHum) * MaxExpuesto, MaxExpuesto, 0, 0)

        Return ReExpresada

    End Function

End Class
