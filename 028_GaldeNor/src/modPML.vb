''' <summary>
''' Fits a beta distribution to each scenario's loss and then searches for the loss whose annual
''' exceedance rate matches each return period. It does this separately for retained, total,
''' ground-up and ceded losses. PMLNuevo covers every hazard flagged in Banpel, and PMLPeligro
''' covers one hazard. Both first store the beta parameters A and B on every scenario through
''' IteraParametros, and only then call NuaBeta, because NuaBeta reads those fields. NuaBeta inverts
''' BetaAnu, which sums scenario frequency times exceedance probability. sacaTR fills the return
''' periods, and SacaPeores picks the scenarios with the largest retained expected loss.
''' </summary>
Module modPML
    '===========================================================================================
    Public Sub PMLNuevo(NMAX As Integer, perdida() As RES_PEL, Tr() As Double, Nt As Long, PML() As TIPO_PRIMAS, ByRef Banpel() As Boolean, TipoEspecifico As Byte, ValorTipoEspecifico As Double)
        '=============================================================================================
        'Esta funcion esta orientada a la solucion de problemas de valores extremos y en general lo que busca es extraer
        'percentiles de las distribuciones de perdida.
        'En este problema tenemos probabilidades de excedencia y lo que buscamos son las perdidas que se exceden, Por eso
        'primero es necesario:
        '1.- Transformar la distribucion de perdida a distribuciones beta
        '2.- Combinar las distribuciones de perdidas excedidas para cada escenario
        '3.- Calcular los percentiles inversos, para tener las perdidas buscadas.
        Dim E As Single, Var As Single, Ln As Double, Lp As Double, EL As Double
        Dim NumEX As Long, ID As Long, Rate As Double
        Dim DExpoMax As Double = 0, Yobj As Double, N As Integer, aj As Integer
        Dim Texp As Double, PMLK As Double, RetEX As Double, TotEX As Double
        Dim CesEX As Double, GUpEX As Double, PP0 As Double, PP1 As Double

        'Realizamos las iteraciones
        For N = 1 To UBound(perdida)
            ' Hazards whose Banpel flag is False keep whatever A and B they already had, and they
            ' do not raise DExpoMax. Index 0 of perdida is never visited because N starts at 1.
            If Banpel(N) Then
                'hay datos procesables
                NMAX = perdida(N).NESC
                For aj = 1 To NMAX
                    ' Each scenario is processed four times in the same way: retained, total,
                    ' ceded and ground-up. Only the source array changes between the blocks.
                    Texp = perdida(N).EsceRetenido(aj).Exp 'TEXP ES SIEMPRE UNO
                    E = CSng(perdida(N).EsceRetenido(aj).EP)
                    PP0 = perdida(N).EsceRetenido(aj).PP0
                    PP1 = perdida(N).EsceRetenido(aj).PP1
                    Var = CSng(perdida(N).EsceRetenido(aj).Var)

                    'ROUTINE TO CALCULATE BETA PARAMETERS AND FILL IN ALPHA, BETA, TEXP AND EL()

                    If DExpoMax < Texp Then DExpoMax = Texp

                    ' Beta parameters are fitted only when the scenario has exposure, is not
                    ' almost certainly zero (PP0 < 1), has a non-negligible expected loss and has
                    ' positive variance. In every other case A = B = 0, and BetaAnu treats that as
                    ' a scenario with no exceedance.
                    If Texp > 0 Then
                        If PP0 < 1 And E > 0.0000001 Then
                            If Var > 0 Then
                                IteraParametros(perdida(N).EsceRetenido(aj), Ln, Lp)
                            Else
                                Ln = 0
                                Lp = 0
                            End If
                        Else
                            Ln = 0
                            Lp = 0
                        End If
                    Else
                        Ln = 0
                        Lp = 0
                    End If

                    ' Writing A and B back onto the scenario is what lets NuaBeta and BetaAnu
                    ' evaluate it later without refitting.
                    perdida(N).EsceRetenido(aj).A = Ln
                    perdida(N).EsceRetenido(aj).B = Lp

                    ' Same fit as above, this time for total loss.
                    Texp = perdida(N).EsceTotal(aj).Exp 'TEXP ES SIEMPRE UNO
                    E = CSng(perdida(N).EsceTotal(aj).EP)
                    PP0 = perdida(N).EsceTotal(aj).PP0
                    PP1 = perdida(N).EsceTotal(aj).PP1
                    Var = CSng(perdida(N).EsceTotal(aj).Var)

                    'ROUTINE TO CALCULATE BETA PARAMETERS AND FILL IN ALPHA, BETA, TEXP AND EL()

                    If DExpoMax < Texp Then DExpoMax = Texp

                    If Texp > 0 Then
                        If PP0 < 1 And E > 0.0000001 Then
                            If Var > 0 Then
                                IteraParametros(perdida(N).EsceTotal(aj), Ln, Lp)
                            Else
                                Ln = 0
                                Lp = 0
                            End If
                        Else
                            Ln = 0
                            Lp = 0
                        End If
                    Else
                        Ln = 0
                        Lp = 0
                    End If
                    perdida(N).EsceTotal(aj).A = Ln
                    perdida(N).EsceTotal(aj).B = Lp

                    ' Same fit for the ceded layer.
                    Texp = perdida(N).EsceCesion(aj).Exp 'TEXP ES SIEMPRE UNO
                    E = CSng(perdida(N).EsceCesion(aj).EP)
                    PP0 = perdida(N).EsceCesion(aj).PP0
                    PP1 = perdida(N).EsceCesion(aj).PP1
                    Var = CSng(perdida(N).EsceCesion(aj).Var)

                    'ROUTINE TO CALCULATE BETA PARAMETERS AND FILL IN ALPHA, BETA, TEXP AND EL()
                    If DExpoMax < Texp Then DExpoMax = Texp

                    If Texp > 0 Then
                        If PP0 < 1 And E > 0.0000001 Then
                            If Var > 0 Then
                                IteraParametros(perdida(N).EsceCesion(aj), Ln, Lp)
                            Else
                                Ln = 0
                                Lp = 0
                            End If
                        Else
                            Ln = 0
                            Lp = 0
                        End If
                    Else
                        Ln = 0
                        Lp = 0
                    End If
                    perdida(N).EsceCesion(aj).A = Ln
                    perdida(N).EsceCesion(aj).B = Lp

                    ' Same fit for the ground-up layer.
                    Texp = perdida(N).EsceGUP(aj).Exp 'TEXP ES SIEMPRE UNO
                    E = CSng(perdida(N).EsceGUP(aj).EP)
                    PP0 = perdida(N).EsceGUP(aj).PP0
                    PP1 = perdida(N).EsceGUP(aj).PP1
                    Var = CSng(perdida(N).EsceGUP(aj).Var)

                    'ROUTINE TO CALCULATE BETA PARAMETERS AND FILL IN ALPHA, BETA, TEXP AND EL()

                    If DExpoMax < Texp Then DExpoMax = Texp

                    If Texp > 0 Then
                        If PP0 < 1 And E > 0.0000001 Then
                            If Var > 0 Then
                                IteraParametros(perdida(N).EsceGUP(aj), Ln, Lp)
                            Else
                                Ln = 0
                                Lp = 0
                            End If
                        Else
                            Ln = 0
                            Lp = 0
                        End If
                    Else
                        Ln = 0
                        Lp = 0
                    End If
                    perdida(N).EsceGUP(aj).A = Ln
                    perdida(N).EsceGUP(aj).B = Lp

                Next

            End If
        Next

        'Los parametros de la distribución empiezan a combinarse para generar los PML para los periodos de retorno
        '1, 2, 5, 10 ,15 ,20, 25 30 35 40 45 50,75,100,150,200,250,500,1000,1500,2500,5000,10000,25000 y 50000

        For NumEX = 1 To Nt
            ' A return period converts to an annual exceedance rate. For example, Tr = 100 gives
            ' Rate = 0.01, and NuaBeta then searches for the loss exceeded 0.01 times per year.
            Rate = 1 / Tr(NumEX)

            ' DExpoMax, the largest exposure seen in the fitting pass, is the upper end of
            ' NuaBeta's search. If no hazard was flagged it stays 0.
            PML(NumEX) = NuaBeta(Rate, perdida, DExpoMax)
            PML(NumEX).TR = Tr(NumEX)

        Next

        Yobj = 0.0#

        'Calcula el TCE usando el contenido de los escenarios retenidos

        If TipoEspecifico = 1 Then 'digito uno es TCE
            '   PML ESPECIFICOS
            Tr(7) = ValorTipoEspecifico
            ' Type 1: ValorTipoEspecifico is a return period. It overwrites slot 7 of both Tr and
            ' PML, replacing whatever standard period was there.
            Yobj = 1.0# / Tr(7)
            PML(7) = NuaBeta(Yobj, perdida, DExpoMax)
            PML(7).TR = Tr(7)

        ElseIf TipoEspecifico = 2 Then

            For N = 1 To UBound(perdida)
                ' Type 2: ValorTipoEspecifico is a loss. Its annual exceedance rate over retained
                ' losses is summed across hazards, and the rate is then turned back into a return
                ' period and a full PML row.
                Yobj = Yobj + BetaAnu(ValorTipoEspecifico, perdida(N).EsceRetenido, perdida(N).NESC, perdida(N).Frec)
            Next
            ' If no scenario exceeds the given loss, Yobj is 0, and Double division gives an
            ' infinite return period rather than an error.
            Tr(7) = 1 / Yobj
            PML(7) = NuaBeta(Yobj, perdida, DExpoMax)
            PML(7).TR = Tr(7)


        ElseIf TipoEspecifico = 3 Then
            'CALCULA EL TCE usando el contenido de los escenarios totales
            'PML ESPECIFICOS
            For N = 1 To UBound(perdida)
                ' Type 3 matches type 2 except that the rate comes from total losses instead of
                ' retained ones.
                Yobj = Yobj + BetaAnu(ValorTipoEspecifico, perdida(N).EsceTotal, perdida(N).NESC, perdida(N).Frec)
            Next
            Tr(7) = 1 / Yobj
            PML(7) = NuaBeta(Yobj, perdida, DExpoMax)
            PML(7).TR = Tr(7)
        End If '   PML ALGUNOS VALORES
    End Sub

    '====================================================================================================
    Public Sub PMLPeligro(Kpel As Integer, perdidas() As RES_PEL, Tr() As Double, Nt As Long, PML() As TIPO_PRIMAS, ByRef Banpel() As Boolean, TipoEspecifico As Byte, ValorTipoEspecifico As Double)
        '===============================================================================================
        Dim E As Single, Var As Single, Ln As Double, Lp As Double, EL As Double
        Dim NumEX As Long, ID As Long, Rate As Double
        Dim DExpoMax As Double = 0, Yobj As Double, N As Integer, aj As Integer
        Dim Texp As Double, PMLK As Double, RetEX As Double, TotEX As Double
        Dim CesEX As Double, GUpEX As Double, PP0 As Double, PP1 As Double
        ' Declaring Perdida(1) gives indices 0 and 1. The chosen hazard goes into index 1, so
        ' NuaBeta's and BetaAnu's loops from 1 to UBound see exactly that hazard; index 0 is never
        ' read.
        Dim Perdida(1) As RES_PEL


        'Realizamos las iteraciones
        Perdida(1) = perdidas(Kpel)
        ' The fitting below mirrors PMLNuevo's four layer blocks, applied only to the selected
        ' hazard.
        If Banpel(Kpel) Then
            'hay datos procesables
            For aj = 1 To Perdida(1).NESC
                Texp = Perdida(1).EsceRetenido(aj).Exp 'TEXP ES SIEMPRE UNO
                E = CSng(Perdida(1).EsceRetenido(aj).EP)
                PP0 = Perdida(1).EsceRetenido(aj).PP0
                PP1 = Perdida(1).EsceRetenido(aj).PP1
                Var = CSng(Perdida(1).EsceRetenido(aj).Var)

                'ROUTINE TO CALCULATE BETA PARAMETERS AND FILL IN ALPHA, BETA, TEXP AND EL()

                If DExpoMax < Texp Then DExpoMax = Texp

                If Texp > 0 Then
                    If PP0 < 1 And E > 0.0000001 Then
                        If Var > 0 Then
                            IteraParametros(Perdida(1).EsceRetenido(aj), Ln, Lp)
                        Else
                            Ln = 0
                            Lp = 0
                        End If
                    Else
                        Ln = 0
                        Lp = 0
                    End If
                Else
                    Ln = 0
                    Lp = 0
                End If

                Perdida(1).EsceRetenido(aj).A = Ln
                Perdida(1).EsceRetenido(aj).B = Lp

                Texp = Perdida(1).EsceTotal(aj).Exp 'TEXP ES SIEMPRE UNO
                E = CSng(Perdida(1).EsceTotal(aj).EP)
                PP0 = Perdida(1).EsceTotal(aj).PP0
                PP1 = Perdida(1).EsceTotal(aj).PP1
                Var = CSng(Perdida(1).EsceTotal(aj).Var)

                'ROUTINE TO CALCULATE BETA PARAMETERS AND FILL IN ALPHA, BETA, TEXP AND EL()

                If DExpoMax < Texp Then DExpoMax = Texp

                If Texp > 0 Then
                    If PP0 < 1 And E > 0.0000001 Then
                        If Var > 0 Then
                            IteraParametros(Perdida(1).EsceTotal(aj), Ln, Lp)
                        Else
                            Ln = 0
                            Lp = 0
                        End If
                    Else
                        Ln = 0
                        Lp = 0
                    End If
                Else
                    Ln = 0
                    Lp = 0
                End If
                Perdida(1).EsceTotal(aj).A = Ln
                Perdida(1).EsceTotal(aj).B = Lp

                Texp = Perdida(1).EsceCesion(aj).Exp 'TEXP ES SIEMPRE UNO
                E = CSng(Perdida(1).EsceCesion(aj).EP)
                PP0 = Perdida(1).EsceCesion(aj).PP0
                PP1 = Perdida(1).EsceCesion(aj).PP1
                Var = CSng(Perdida(1).EsceCesion(aj).Var)

                'ROUTINE TO CALCULATE BETA PARAMETERS AND FILL IN ALPHA, BETA, TEXP AND EL()
                If DExpoMax < Texp Then DExpoMax = Texp

                If Texp > 0 Then
                    If PP0 < 1 And E > 0.0000001 Then
                        If Var > 0 Then
                            IteraParametros(Perdida(1).EsceCesion(aj), Ln, Lp)
                        Else
                            Ln = 0
                            Lp = 0
                        End If
                    Else
                        Ln = 0
                        Lp = 0
                    End If
                Else
                    Ln = 0
                    Lp = 0
                End If
                Perdida(1).EsceCesion(aj).A = Ln
                Perdida(1).EsceCesion(aj).B = Lp

                Texp = Perdida(1).EsceGUP(aj).Exp 'TEXP ES SIEMPRE UNO
                E = CSng(Perdida(1).EsceGUP(aj).EP)
                PP0 = Perdida(1).EsceGUP(aj).PP0
                PP1 = Perdida(1).EsceGUP(aj).PP1
                Var = CSng(Perdida(1).EsceGUP(aj).Var)

                'ROUTINE TO CALCULATE BETA PARAMETERS AND FILL IN ALPHA, BETA, TEXP AND EL()

                If DExpoMax < Texp Then DExpoMax = Texp

                If Texp > 0 Then
                    If PP0 < 1 And E > 0.0000001 Then
                        If Var > 0 Then
                            IteraParametros(Perdida(1).EsceGUP(aj), Ln, Lp)
                        Else
                            Ln = 0
                            Lp = 0
                        End If
                    Else
                        Ln = 0
                        Lp = 0
                    End If
                Else
                    Ln = 0
                    Lp = 0
                End If
                Perdida(1).EsceGUP(aj).A = Ln
                Perdida(1).EsceGUP(aj).B = Lp

            Next

        End If


        'Los parametros de la distribución empiezan a combinarse para generar los PML para los periodos de retorno
        '1, 2, 5, 10 ,15 ,20, 25 30 35 40 45 50,75,100,150,200,250,500,1000,1500,2500,5000,10000,25000 y 50000

        For NumEX = 1 To Nt
            Rate = 1 / Tr(NumEX)

            PML(NumEX) = NuaBeta(Rate, Perdida, DExpoMax)
            PML(NumEX).TR = Tr(NumEX)

        Next

        Yobj = 0.0#

        'Calcula el TCE usando el contenido de los escenarios retenidos

        If TipoEspecifico = 1 Then 'digito uno es TCE
            '   PML ESPECIFICOS
            Tr(7) = ValorTipoEspecifico
            Yobj = 1.0# / Tr(7)
            PML(7) = NuaBeta(Yobj, Perdida, DExpoMax)
            PML(7).TR = Tr(7)

        ElseIf TipoEspecifico = 2 Then

            For N = 1 To UBound(Perdida)
                Yobj = Yobj + BetaAnu(ValorTipoEspecifico, Perdida(N).EsceRetenido, Perdida(N).NESC, Perdida(N).Frec)
            Next
            Tr(7) = 1 / Yobj
            PML(7) = NuaBeta(Yobj, Perdida, DExpoMax)
            PML(7).TR = Tr(7)

        ElseIf TipoEspecifico = 3 Then
            'CALCULA EL TCE usando el contenido de los escenarios totales
            'PML ESPECIFICOS
            For N = 1 To UBound(Perdida)
                Yobj = Yobj + BetaAnu(ValorTipoEspecifico, Perdida(N).EsceTotal, Perdida(N).NESC, Perdida(N).Frec)
            Next
            Tr(7) = 1 / Yobj
            PML(7) = NuaBeta(Yobj, Perdida, DExpoMax)
            PML(7).TR = Tr(7)
        End If '   PML ALGUNOS VALORES

    End Sub
    '===============================================================================================
    Public Sub IteraParametros(perdida As DIST_PERDIDA, ByRef a1 As Double, ByRef b1 As Double)
        'ARREGLO PARA INCLUIR LAS PRIMAS DE PELIGRO - POLIZAS

        Dim med As Double = perdida.EP / perdida.Exp, varianza As Double = perdida.Var / perdida.Exp / perdida.Exp,
            SegMoment As Double, Cvnormal As Double, cv As Double,
          aPro As Double, MediaOriginal As Double, MediaTransformada As Double, beta_objetivo As Double, g_objetivo As Double,
         a_objetivo As Double, Varianza_Transformada As Double,
         Cvtrans As Double

        ' Mean and variance are first divided by exposure, so the moments describe loss as a
        ' fraction of exposure. The second moment is E[X^2] = Var + mean^2.
        SegMoment = varianza + med * med


        ' Cvnormal holds the squared coefficient of variation. With probability PP0 at zero,
        ' Cauchy-Schwarz gives Var/mean^2 >= PP0/(1-PP0). Values below that bound are raised to
        ' 1.1 times the bound so the moments stay consistent.
        Cvnormal = varianza / med / med
        If Cvnormal < perdida.PP0 / (1 - perdida.PP0) Then
            Cvnormal = 1.1 * perdida.PP0 / (1 - perdida.PP0)
            varianza = Cvnormal * med ^ 2
            SegMoment = varianza + med ^ 2
        End If

        ' Removing the point masses at 0 (PP0) and at full loss (PP1) would give a negative
        ' continuous mean or second moment, or divide by a weight near zero. In those cases no
        ' beta is fitted.
        If med < perdida.PP1 Or SegMoment < perdida.PP1 Or perdida.PP0 + perdida.PP1 > 0.99999 Then
            a1 = 0
            b1 = 0
            Exit Sub
        End If


        ' The loss is treated as a mixture: 0 with probability PP0, 1 with probability PP1, and a
        ' continuous part with weight w = 1-PP0-PP1. Then E[X] = PP1 + w*E[Y], so E[Y] = (mean -
        ' PP1)/w. Example: mean 0.2, PP0 0.2, PP1 0.02 gives 0.18/0.78 = 0.2308.
        aPro = (med - perdida.PP1) / (1 - perdida.PP0 - perdida.PP1)
        MediaOriginal = aPro

        ' Despite its name, this holds the continuous part's second moment, E[Y^2] = (E[X^2] -
        ' PP1)/w. Continuing the example with variance 0.04: (0.08 - 0.02)/0.78 = 0.0769.
        MediaTransformada = (SegMoment - perdida.PP1) / (1 - perdida.PP0 - perdida.PP1)
        ' Var[Y] = E[Y^2] - E[Y]^2, which in the example is 0.0769 - 0.0533 = 0.0237, so the
        ' standard deviation is about 0.154.
        Varianza_Transformada = MediaTransformada - MediaOriginal * MediaOriginal
        Cvtrans = Varianza_Transformada / MediaOriginal / MediaOriginal


        ' A negative value can occur after the PP0 bump. For example, mean 0.2, variance 0.01, PP0
        ' 0.5 and PP1 0.05 give 0.0756 - 0.1111 < 0, and the scenario is then left unfitted.
        If Varianza_Transformada < 0 Then a1 = 0 : b1 = 0 : Exit Sub

        ' ObtenerAyB receives the continuous part's mean and standard deviation, not its variance.
        ObtenerAyB(MediaOriginal, Math.Sqrt(Varianza_Transformada), a1, b1)
    End Sub
    '==================================================================================
    Public Function BetaAnu(X As Double, perdida() As DIST_PERDIDA, Nesc As Integer, Frec() As Double) As Double
        '==================================================================================
        Dim Beta As Double = 0.0#
        Dim PEP As Double
        Dim Alfa As Double, betaf As Double, PP0 As Double, PP1 As Double, Texp As Double, y As Double, yi As Double
        Dim k As Integer

        For k = 1 To Nesc
            ' Scenarios with zero exposure add nothing to the rate.
            If perdida(k).Exp > 0 Then
                Alfa = perdida(k).A
                betaf = perdida(k).B
                PP0 = perdida(k).PP0
                PP1 = perdida(k).PP1
                Texp = perdida(k).Exp
                ' y is the loss X as a fraction of this scenario's exposure. A loss at or above
                ' the exposure (y >= 1) cannot be exceeded, so the scenario contributes nothing.
                y = X / Texp

                If y < 1.0# Then
                    ' A = B = 0 marks a scenario that IteraParametros did not fit. Its exceedance
                    ' probability is taken as 0.
                    If Alfa = 0.0# And betaf = 0.0# Then
                        PEP = 0.0#
                    Else
                        yi = Betai(Alfa, betaf, y)
                        If yi > 1.0# Then yi = 1.0#
                        ' The cumulative probability is PP0 plus the continuous weight times
                        ' Betai's value, capped at 1. One minus that is the probability of
                        ' exceeding y. Example: PP0 0.2, PP1 0.02, yi 0.5 gives CDF 0.59 and PEP
                        ' 0.41.
                        PEP = 1.0# - (PP0 + (1 - PP0 - PP1) * yi)
                    End If
                    ' Weighting by the scenario's annual frequency turns probabilities into an
                    ' annual exceedance rate. With Frec 0.01 the example adds 0.0041.
                    Beta += Frec(k) * PEP
                End If
            End If
        Next

        BetaAnu = Beta

    End Function
    '===========================================================================================================
    Public Function NuaBeta(Yobj As Double, perdida() As RES_PEL, Lim As Double) As TIPO_PRIMAS
        '===========================================================================================================
        'SE PARTE DE LA BASE QUE YA SE TIENEN LAS DISTRIBUCIONES BETA QUE REPRESENTAN CADA FRECUENCIA DE EXCEDENCIA
        Dim BetaX As Double
        Dim Valx0 As Double
        Dim Valx1 As Double
        Dim y0 As Double = 0.0#
        Dim y1 As Double
        Dim y2 As Double
        Dim d1 As Double
        Dim d2 As Double
        Dim N As Single
        'CALCULA PERIODO DE RETORNO RETENIDO

        Valx0 = 0.00000001
        'CALCULA TCE PERDIDA RETENIDA
        For N = 1 To UBound(perdida)
            ' The rate at a near-zero loss is the highest rate any loss can reach, and it forms
            ' the lower end of the bracket.
            y0 = y0 + BetaAnu(Valx0, perdida(N).EsceRetenido, perdida(N).NESC, perdida(N).Frec)
        Next

        ' The upper end of the bracket is the largest exposure Lim, paired with an almost-zero
        ' rate of 1e-20, so the bracket spans the target rate.
        Valx1 = Lim
        y1 = 1.0E-20
        ' A target rate higher than the maximum achievable rate means even the smallest loss is
        ' exceeded less often than required. The layer's PML is then set to the near-zero floor.
        If Yobj > y0 Then
            'perdidas menores de tres puntos
            NuaBeta.Retenida = 0.00000001
        Else
            d2 = Lim
            Do
                ' The next loss guess interpolates linearly between the bracket ends in log-rate.
                ' Example: y0 0.1, y1 1e-20, Yobj 0.01, Lim 1 give about (-2.303)/(-43.749) =
                ' 0.0526.
                BetaX = Valx0 + (Math.Log(Yobj) - Math.Log(y0)) * (Valx1 - Valx0) / (Math.Log(y1) - Math.Log(y0))
                ' Guesses beyond Lim are pulled just below 1.
                If BetaX > Lim Then BetaX = 0.9999999

                y2 = 0.0#
                For N = 1 To UBound(perdida)
                    y2 = y2 + BetaAnu(BetaX, perdida(N).EsceRetenido, perdida(N).NESC, perdida(N).Frec)
                Next
                ' A zero rate would make the next logarithm undefined. It is replaced with a value
                ' slightly below the upper bracket's rate.
                If y2 = 0.0# Then
                    y2 = 0.9 * y1
                End If
                ' d2 does double duty: on entry it holds the previous guess (Lim on the first
                ' pass) for the relative step size, then the relative rate error, and it is reset
                ' to the guess before the next pass. The loop stops when either quantity falls
                ' below 1e-8.
                d1 = Math.Abs(BetaX - d2) / d2
                d2 = Math.Abs(y2 - Yobj) / Yobj
                If d2 < 0.00000001 Or d1 < 0.00000001 Then Exit Do
                d2 = BetaX
                ' When the new rate is on the same side of the target as y0, it replaces the lower
                ' end; otherwise it replaces the upper end. This keeps the target bracketed.
                If (y2 - Yobj) * (y0 - Yobj) > 0 Then
                    y0 = y2
                    Valx0 = BetaX
                Else
                    y1 = y2
                    Valx1 = BetaX
                End If
            Loop
            ' The result never exceeds the largest exposure.
            If BetaX > Lim Then BetaX = Lim
            NuaBeta.Retenida = BetaX
        End If

        'CALCULA TCE PERDIDA total

        y0 = 0.0#
        ' Total, ground-up and ceded losses repeat the same bracketed search independently, each
        ' starting from its own maximum rate.
        Valx0 = 0.00000001
        For N = 1 To UBound(perdida)
            y0 = y0 + BetaAnu(Valx0, perdida(N).EsceTotal, perdida(N).NESC, perdida(N).Frec)
        Next

        Valx1 = Lim
        y1 = 1.0E-20
        If Yobj > y0 Then
            'perdidas menores de tres puntos
            NuaBeta.Total = 0.00000001
        Else
            d2 = Lim
            Do
                BetaX = Valx0 + (Math.Log(Yobj) - Math.Log(y0)) * (Valx1 - Valx0) / (Math.Log(y1) - Math.Log(y0))
                If BetaX > Lim Then BetaX = 0.9999999

                y2 = 0.0#
                For N = 1 To UBound(perdida)
                    y2 = y2 + BetaAnu(BetaX, perdida(N).EsceTotal, perdida(N).NESC, perdida(N).Frec)
                Next
                If y2 = 0.0# Then
                    y2 = 0.9 * y1
                End If
                d1 = Math.Abs(BetaX - d2) / d2
                d2 = Math.Abs(y2 - Yobj) / Yobj
                If d2 < 0.00000001 Or d1 < 0.00000001 Then Exit Do
                d2 = BetaX
                If (y2 - Yobj) * (y0 - Yobj) > 0 Then
                    y0 = y2
                    Valx0 = BetaX
                Else
                    y1 = y2
                    Valx1 = BetaX
                End If
            Loop
            If BetaX > Lim Then BetaX = Lim
            NuaBeta.Total = BetaX
        End If


        'CALCULA TCE PERDIDA GUP

        y0 = 0.0#
        Valx0 = 0.00000001
        For N = 1 To UBound(perdida)
            y0 = y0 + BetaAnu(Valx0, perdida(N).EsceGUP, perdida(N).NESC, perdida(N).Frec)
        Next

        Valx1 = Lim
        y1 = 1.0E-20
        If Yobj > y0 Then
            'perdidas menores de tres puntos
            NuaBeta.GroundUp = 0.00000001
        Else
            d2 = Lim
            Do
                BetaX = Valx0 + (Math.Log(Yobj) - Math.Log(y0)) * (Valx1 - Valx0) / (Math.Log(y1) - Math.Log(y0))
                If BetaX > Lim Then BetaX = 0.9999999

                y2 = 0.0#
                For N = 1 To UBound(perdida)
                    y2 = y2 + BetaAnu(BetaX, perdida(N).EsceGUP, perdida(N).NESC, perdida(N).Frec)
                Next
                If y2 = 0.0# Then
                    y2 = 0.9 * y1
                End If
                d1 = Math.Abs(BetaX - d2) / d2
                d2 = Math.Abs(y2 - Yobj) / Yobj
                If d2 < 0.00000001 Or d1 < 0.00000001 Then Exit Do
                d2 = BetaX
                If (y2 - Yobj) * (y0 - Yobj) > 0 Then
                    y0 = y2
                    Valx0 = BetaX
                Else
                    y1 = y2
                    Valx1 = BetaX
                End If
            Loop
            If BetaX > Lim Then BetaX = Lim
            NuaBeta.GroundUp = BetaX
        End If

        'CALCULA TCE PERDIDA cesion

        y0 = 0.0#
        Valx0 = 0.00000001
        For N = 1 To UBound(perdida)
            y0 = y0 + BetaAnu(Valx0, perdida(N).EsceCesion, perdida(N).NESC, perdida(N).Frec)
        Next

        Valx1 = Lim
        y1 = 1.0E-20
        If Yobj > y0 Then
            'perdidas menores de tres puntos
            NuaBeta.Cesion = 0.00000001
        Else
            d2 = Lim
            Do
                BetaX = Valx0 + (Math.Log(Yobj) - Math.Log(y0)) * (Valx1 - Valx0) / (Math.Log(y1) - Math.Log(y0))
                If BetaX > Lim Then BetaX = 0.9999999

                y2 = 0.0#
                For N = 1 To UBound(perdida)
                    y2 = y2 + BetaAnu(BetaX, perdida(N).EsceCesion, perdida(N).NESC, perdida(N).Frec)
                Next
                If y2 = 0.0# Then
                    y2 = 0.9 * y1
                End If
                d1 = Math.Abs(BetaX - d2) / d2
                d2 = Math.Abs(y2 - Yobj) / Yobj
                If d2 < 0.00000001 Or d1 < 0.00000001 Then Exit Do
                d2 = BetaX
                If (y2 - Yobj) * (y0 - Yobj) > 0 Then
                    y0 = y2
                    Valx0 = BetaX
                Else
                    y1 = y2
                    Valx1 = BetaX
                End If
            Loop
            If BetaX > Lim Then BetaX = Lim
            NuaBeta.Cesion = BetaX
        End If

    End Function

    ''' <summary>
    ''' Fills the standard return periods, in years, into TR starting at index 1.
    ''' </summary>
    Public Sub sacaTR(TR() As Double)
        ' The third period is 250 when VersionCaduca is 11 or 15, and 200 otherwise.
        TR(1) = 50 : TR(2) = 100 : TR(3) = CDbl(IIf(VersionCaduca = 11 Or VersionCaduca = 15, 250, 200)) : TR(4) = 500
        TR(5) = 1000 : TR(6) = 1500 : TR(7) = 2500
        ' With VersionJalnoZo set, all 25 periods overwrite the seven defaults, so TR must then
        ' hold indices up to 25.
        If VersionJalnoZo Then
            TR(1) = 1 : TR(2) = 2 : TR(3) = 5 : TR(4) = 10 : TR(5) = 15
            TR(6) = 20 : TR(7) = 25 : TR(8) = 30 : TR(9) = 35 : TR(10) = 40
            TR(11) = 45 : TR(12) = 50 : TR(13) = 75 : TR(14) = 100 : TR(15) = 150
            TR(16) = 200 : TR(17) = 250 : TR(18) = 500 : TR(19) = 1000 : TR(20) = 1500
            TR(21) = 2500 : TR(22) = 5000 : TR(23) = 10000 : TR(24) = 25000 : TR(25) = 50000
        End If
    End Sub

    '====================================================================================================
    Public Sub SacaPeores(Perdida() As RES_PEL, Npeores As Integer, IndPeores() As Integer, BanPeligro() As Boolean)
        'ORDENA LAS N PERDIDAS MAS GRANDES PARA EL ANALISIS TOP PERDIDAS
        '====================================================================================================
        Dim j, k, nesc, NumPunt As Long
        Dim Endx As Single
        Dim BufferP() As Double = {0}, PerMax As Double, PerMas As Double, Kmas As Long
        Dim NumTotalEsc As Double

        ' Unlike the PML routines, this loop starts at hazard index 0.
        k = UBound(Perdida)
        PerMax = 1000
        NumTotalEsc = 0.0#
        PerMas = 0.0#
        ' The retained expected losses of every flagged hazard are laid end to end in BufferP from
        ' index 1. IndPeores receives the same running index, so IndPeores must be sized for the
        ' total scenario count.
        For NumPunt = 0 To k

            If BanPeligro(NumPunt) Then
                PerMas = NumTotalEsc
                NumTotalEsc = NumTotalEsc + Perdida(NumPunt).NESC
                ReDim Preserve BufferP(NumTotalEsc)
                ' PerMas is the count before this hazard, so scenario aj of the hazard lands at
                ' PerMas + aj.
                For nesc = PerMas + 1 To NumTotalEsc
                    BufferP(nesc) = Perdida(NumPunt).EsceRetenido(nesc - PerMas).EP
                    IndPeores(nesc) = nesc

                Next
            End If
        Next

        ' The first Npeores slots act as the current top list. Each later scenario replaces the
        ' smallest member if it is larger. Example: losses 5, 1, 7, 3 with Npeores 2 leave slots
        ' {5, 7} with indices {1, 3}. The result is not sorted.
        For j = Npeores + 1 To NumTotalEsc
            Endx = 1.0E+20
            For k = 1 To Npeores
                If BufferP(k) < Endx Then
                    Endx = BufferP(k)
                    Kmas = k
                End If
            Next
            If BufferP(j) > Endx Then
                BufferP(Kmas) = BufferP(j)
                IndPeores(Kmas) = j
            End If
        Next
        If Npeores > NumTotalEsc Then Npeores = NumTotalEsc

    End Sub

End Module
