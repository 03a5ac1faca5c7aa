' Estimates probable maximum losses, retained and total, for a set of return periods from
' per-scenario loss moments. First, each flagged peril's scenario moments are turned into beta
' shape parameters and written back into the scenario records' a and B fields. Then a root search
' finds the loss whose annual exceedance rate, summed over scenarios and perils, equals one over
' each return period. The exceedance rate is computed from those stored parameters through an
' incomplete beta function, so the parameter pass must run first.
Namespace RH_Mex.Utils
Module modPML


    ''' <summary>
    ''' Lim collects the largest scenario exposure and bounds every later search. Slot 7 may then be
    ''' replaced by TipoEspecifico: 1 reads ValorTipoEspecifico as a return period, while 2 and 3
    ''' read it as a loss and derive its return period from the retained or the total rate.
    ''' </summary>
    Public Sub PMLNuevo(ByVal NMAX As Integer, ByVal perdida() As RES_PEL, ByVal Tr() As Double, ByVal Nt As Long, ByVal PML() As TIPO_PRIMAS,
                            ByRef Banpel() As Boolean, ByVal TipoEspecifico As Byte, ByVal ValorTipoEspecifico As Double)

        Dim Sdv As Single, EP As Single
        Dim Media As Double, VARIANZA As Double
        Dim i As Integer, YOBJ As Double, Lim As Double, j As Integer, k As Long
        Dim Pr0 As Double, Pr1 As Double, SumTR As Double
        Lim = 0
        For i = 1 To UBound(perdida)
            If Banpel(i) Then
                For j = 1 To perdida(i).NESC
                    Media = perdida(i).EsceRetenido(j).Exp
                    EP = perdida(i).EsceRetenido(j).EP
                    Pr0 = perdida(i).EsceRetenido(j).PP0
                    Pr1 = perdida(i).EsceRetenido(j).PP1
                    Sdv = perdida(i).EsceRetenido(j).Var
                    ' Lim is updated before any zeroing, so it is the largest Exp over all
                    ' processed scenarios.
                    If Lim < Media Then Lim = Media
                    ' Parameters stay zero when exposure is not positive, PP0 is 1 or more, the
                    ' expected loss is negligible or the variance is not positive; BetaAnu then
                    ' counts no exceedance for the scenario.
                    If Media > 0 Then
                        If Pr0 < 1 And EP > 0.0000001 Then
                            If Sdv > 0 Then
                                ' IteraParametros writes the first shape parameter into VARIANZA
                                ' and the second into Media, so Media is reused here as an output.
                                IteraParametros(perdida(i).EsceRetenido(j), VARIANZA, Media)
                            Else
                                Media = 0
                                VARIANZA = 0
                            End If
                        Else
                            Media = 0
                            VARIANZA = 0
                        End If
                    Else
                        Media = 0
                        VARIANZA = 0
                    End If
                    perdida(i).EsceRetenido(j).a = VARIANZA
                    perdida(i).EsceRetenido(j).B = Media
                    Media = perdida(i).EsceTotal(j).Exp
                    EP = perdida(i).EsceTotal(j).EP
                    Pr0 = perdida(i).EsceTotal(j).PP0
                    Pr1 = perdida(i).EsceTotal(j).PP1
                    Sdv = perdida(i).EsceTotal(j).Var
                    If Lim < Media Then Lim = Media
                    If Media > 0 Then
                        If Pr0 < 1 And EP > 0.0000001 Then
                            If Sdv > 0 Then
                                IteraParametros(perdida(i).EsceTotal(j), VARIANZA, Media)
                            Else
                                Media = 0
                                VARIANZA = 0
                            End If
                        Else
                            Media = 0
                            VARIANZA = 0
                        End If
                    Else
                        Media = 0
                        VARIANZA = 0
                    End If
                    perdida(i).EsceTotal(j).a = VARIANZA
                    perdida(i).EsceTotal(j).B = Media
                Next j
            End If
        Next i
        For k = 1 To Nt
            ' The target is an annual exceedance rate; Tr = 100 means the loss exceeded 0.01 times
            ' a year.
            YOBJ = 1 / Tr(k)
            PML(k) = NuaBeta(YOBJ, perdida, Lim)
            PML(k).TR = Tr(k)
        Next

        SumTR = 0
        ' Slot 7 is overwritten, so Tr and PML need at least seven entries.
        If TipoEspecifico = 1 Then
            Tr(7) = ValorTipoEspecifico
            YOBJ = 1 / Tr(7)
            PML(7) = NuaBeta(YOBJ, perdida, Lim)
            PML(7).TR = Tr(7)
        ElseIf TipoEspecifico = 2 Then
            For i = 1 To UBound(perdida)
                ' Every peril from index 1 is summed, regardless of Banpel, to get the rate at
                ' which the given loss is exceeded; its inverse is the return period.
                SumTR = SumTR + BetaAnu(ValorTipoEspecifico, perdida(i).EsceRetenido, perdida(i).NESC, perdida(i).Frec)
            Next
            Tr(7) = 1 / SumTR
            PML(7) = NuaBeta(SumTR, perdida, Lim)
            PML(7).TR = Tr(7)
        ElseIf TipoEspecifico = 3 Then
            For i = 1 To UBound(perdida)
                SumTR = SumTR + BetaAnu(ValorTipoEspecifico, perdida(i).EsceTotal, perdida(i).NESC, perdida(i).Frec)
            Next
            Tr(7) = 1 / SumTR
            PML(7) = NuaBeta(SumTR, perdida, Lim)
            PML(7).TR = Tr(7)
        End If

    End Sub

    ''' <summary>
    ''' The loss ratio (loss over exposure) is treated as a point mass PP0 at zero, a mass PP1 at
    ''' full loss and a beta part in between; this fits that beta part to the ratio's moments.
    ''' </summary>
    Public Sub IteraParametros(ByVal perdida As DIST_PERDIDA, ByRef a1 As Double, ByRef b1 As Double)
        Dim MediaX As Double, VariX As Double
        Dim VarianzaX As Double, AlfaX As Double
        Dim BetaX As Double, ePX As Double
        MediaX = perdida.EP / perdida.Exp
        VariX = perdida.Var / perdida.Exp / perdida.Exp
        VarianzaX = VariX + MediaX * MediaX
        ' AlfaX is the squared coefficient of variation. A variable that is zero with probability
        ' PP0 cannot have it below PP0/(1-PP0), so smaller values are raised to 1.1 times that
        ' bound.
        AlfaX = VariX / MediaX / MediaX
        If AlfaX < perdida.PP0 / (1 - perdida.PP0) Then
            AlfaX = 1.1 * perdida.PP0 / (1 - perdida.PP0)
            VariX = AlfaX * (MediaX ^ 2)
            VarianzaX = VariX + (MediaX ^ 2)
        End If
        If MediaX < perdida.PP1 Or VarianzaX < perdida.PP1 Or perdida.PP0 + perdida.PP1 > 0.99999 Then
            a1 = 0 : b1 = 0 : Exit Sub
        End If
        ' The full-loss mass adds PP1 to both the mean and the second moment; removing it and
        ' dividing by the remaining probability gives the beta part's moments. Example: mean 0.1,
        ' second moment 0.05, PP0 0.5, PP1 0.01 give 0.1837 and 0.0816, variance 0.0479.
        ePX = (MediaX - perdida.PP1) / (1 - perdida.PP0 - perdida.PP1)
        Dim V1 As Double, Alfa As Double
        V1 = (VarianzaX - perdida.PP1) / (1 - perdida.PP0 - perdida.PP1)
        Alfa = V1 - ePX * ePX
        BetaX = Alfa / ePX / ePX
        ' A negative conditional variance cannot be matched, so the scenario gets zero parameters.
        If Alfa < 0 Then
            a1 = 0 : b1 = 0 : Exit Sub
        End If
        ObtenerAyB(ePX, Math.Sqrt(Alfa), a1, b1)
    End Sub

    ''' <summary>
    ''' Returns the Frec-weighted annual rate at which loss X is exceeded. At or above full exposure
    ''' a scenario adds nothing. Below it, the chance of exceedance is 1 - (PP0 + (1-PP0-PP1)*I).
    ''' Example: PP0 0.5, PP1 0.01, I 0.6 and Frec 0.02 add 0.00412.
    ''' </summary>
    Function BetaAnu(ByVal X As Double, ByVal perdida() As DIST_PERDIDA, ByVal Nesc As Integer, ByVal Frec() As Double) As Double
        Dim M As Double
        Dim j As Integer, Aa As Double, B As Double, PP0 As Double, PP1 As Double
        Dim EXPandB As Double, Z As Double, media As Double, Yres As Double
        Dim iescenaX As Integer
        Dim Alfa As Double, Beta As Double
        Dim Pr0 As Double, Pr1 As Double

        M = 0
        For iescenaX = 1 To Nesc

            If perdida(iescenaX).Exp > 0 Then
                Alfa = perdida(iescenaX).a : Beta = perdida(iescenaX).B
                Pr0 = perdida(iescenaX).PP0 : Pr1 = perdida(iescenaX).PP1
                media = perdida(iescenaX).Exp
                EXPandB = X / media

                If EXPandB < 1 Then

                    If Alfa = 0 And Beta = 0 Then
                        Yres = 0
                    Else
                        Dim BetPR As Double = Betai(Alfa, Beta, EXPandB)
                        If BetPR > 1 Then BetPR = 1
                        Yres = 1 - (Pr0 + (1 - Pr0 - Pr1) * BetPR)
                    End If


                    M = M + Frec(iescenaX) * Yres

                End If

            End If

        Next

        BetaAnu = M


    End Function

    ''' <summary>
    ''' Retained and total losses are searched separately. The search brackets the loss between
    ''' 1e-8, whose summed rate Y is the highest reachable, and Lim, given rate 1e-20. It then
    ''' interpolates linearly in log rate (false position).
    ''' </summary>
    Function NuaBeta(ByVal Yobj As Double, ByVal perdida() As RES_PEL, ByVal Lim As Double) As TIPO_PRIMAS
        Dim b As Double, a As Double, C As Double, Cnuevo As Double
        Dim Y As Double, Yrea As Double, YrealM1 As Double
        Dim errorRelativo As Double
        Dim j As Single
        Y = 0
        b = 1.0E-08
        For j = 1 To UBound(perdida)
            Y = BetaAnu(b, perdida(j).EsceRetenido, perdida(j).NESC, perdida(j).Frec) + Y
        Next
        C = Lim
        a = 0.00000000000000000001
        ' A target above the rate at near-zero loss cannot be reached, so retained becomes 1e-8
        ' and only the total search runs.
        If Yobj > Y Then
            NuaBeta.Retenida = 1.0E-08
            GoTo Total
        End If
        YrealM1 = Lim
        Do
            ' Example: Y = 0.1, Yobj = 0.01, Lim = 1000 gives 2.303/43.75 of the bracket, about
            ' 52.6.
            Cnuevo = b + (System.Math.Log(Yobj) - System.Math.Log(Y)) * (C - b) / (System.Math.Log(a) - System.Math.Log(Y))
            If Cnuevo > Lim Then Cnuevo = 0.9999999
            Yrea = 0
            For j = 1 To UBound(perdida)
                Yrea = BetaAnu(Cnuevo, perdida(j).EsceRetenido, perdida(j).NESC, perdida(j).Frec) + Yrea
            Next
            ' A zero rate would make the logarithm undefined; 0.9*a keeps it finite and below the
            ' high-end rate.
            If Yrea = 0 Then Yrea = 0.9 * a
            'SE MODIFICA EL CRITERIO DE CONVERGENCIA PARA OBTENER MAS DECIMALES: 20/06/04
            errorRelativo = Math.Abs(Cnuevo - YrealM1) / YrealM1
            ' The loop ends only when the rate is within 1e-8 relative of Yobj or the loss moves
            ' less than 1e-8 relative.
            If Math.Abs(Yrea - Yobj) / Yobj < 0.00000001 Or errorRelativo < 0.00000001 Then Exit Do
            YrealM1 = Cnuevo
            ' The end whose rate lies on the same side of Yobj as Yrea is replaced, keeping Yobj
            ' between Y and a.
            If (Yrea - Yobj) * (Y - Yobj) > 0 Then Y = Yrea : b = Cnuevo Else a = Yrea : C = Cnuevo
        Loop
        If Cnuevo > Lim Then Cnuevo = Lim
        NuaBeta.Retenida = Cnuevo

Total:
        Y = 0
        b = 1.0E-08
        For j = 1 To UBound(perdida)
            Y = BetaAnu(b, perdida(j).EsceTotal, perdida(j).NESC, perdida(j).Frec) + Y
        Next
        C = Lim
        a = 0.00000000000000000001
        If Yobj > Y Then
            NuaBeta.Total = 1.0E-08
            Exit Function
        End If

        YrealM1 = Lim
        Do
            Cnuevo = b + (System.Math.Log(Yobj) - System.Math.Log(Y)) * (C - b) / (System.Math.Log(a) - System.Math.Log(Y))
            If Cnuevo > Lim Then Cnuevo = 0.9999999
            Yrea = 0
            For j = 1 To UBound(perdida)
                Yrea = BetaAnu(Cnuevo, perdida(j).EsceTotal, perdida(j).NESC, perdida(j).Frec) + Yrea
            Next
            If Yrea = 0 Then Yrea = 0.9 * a
            'SE MODIFICA EL CRITERIO DE CONVERGENCIA PARA OBTENER MAS DECIMALES: 20/06/04
            errorRelativo = Math.Abs(Cnuevo - YrealM1) / YrealM1
            If Math.Abs(Yrea - Yobj) / Yobj < 0.00000001 Or errorRelativo < 0.00000001 Then Exit Do
            YrealM1 = Cnuevo
            If (Yrea - Yobj) * (Y - Yobj) > 0 Then Y = Yrea : b = Cnuevo Else a = Yrea : C = Cnuevo
        Loop
        If Cnuevo > Lim Then Cnuevo = Lim
        NuaBeta.Total = Cnuevo

    End Function

    ''' <summary>
    ''' Slot 7 is the one PMLNuevo may replace. The caller's array is filled in place, because
    ''' arrays are reference types even when passed ByVal.
    ''' </summary>
    Sub sacaTR(ByVal TR() As Double)

        TR(1) = 50
        TR(2) = 100
        TR(3) = 200
        TR(4) = 500
        TR(5) = 1000
        TR(6) = 1500
        TR(7) = 2500
    End Sub

    ''' <summary>
    ''' Scenarios of flagged perils, from peril index 0, are numbered consecutively.
    ''' IndPeores(1..Npeores) receives the numbers of the Npeores largest retained expected losses,
    ''' unordered. IndPeores must hold the total scenario count.
    ''' </summary>
    Sub SacaPeores(ByVal Perdida() As RES_PEL, ByVal Npeores As Integer, ByVal IndPeores() As Integer, ByVal BanPeligro() As Boolean)
        ' SE SACAN LOS N PEORES DE LA REGION
        Dim IescN As Long, Jesc As Long, Indice As Long
        Dim SECOND As Single, PRIMERO As Double
        Dim TEMP() As Double = New Double(0) {}
        Dim Regiones As Double
        Dim Tot_Esc As Double
        Dim NumPelMX As Double
        NumPelMX = UBound(Perdida)
        Regiones = 1000
        Tot_Esc = 0 : PRIMERO = 0
        For IescN = 0 To NumPelMX
            If BanPeligro(IescN) Then
                PRIMERO = Tot_Esc
                Tot_Esc = Tot_Esc + Perdida(IescN).NESC
                ReDim Preserve TEMP(Tot_Esc)
                For Jesc = PRIMERO + 1 To Tot_Esc
                    TEMP(Jesc) = Perdida(IescN).EsceRetenido(Jesc - PRIMERO).EP
                    IndPeores(Jesc) = Jesc
                Next Jesc
            End If
        Next IescN
        ' Se sacan los Tr peores
        For IescN = Npeores + 1 To Tot_Esc
            ' Each later scenario replaces the smallest of the first Npeores slots if larger.
            ' Example: 5,1,7,3 with Npeores 2 keep 5 and 7, indices 1 and 3.
            SECOND = 10 ^ 20
            For Jesc = 1 To Npeores
                If TEMP(Jesc) < SECOND Then SECOND = TEMP(Jesc) : Indice = Jesc
            Next Jesc
            If TEMP(IescN) > SECOND Then TEMP(Indice) = TEMP(IescN) : IndPeores(Indice) = IescN
        Next IescN

        If Npeores > Tot_Esc Then
            Npeores = Tot_Esc
        End If


    End Sub

    ''' <summary>
    ''' Computes the log-gamma for positive XX with a six-term Lanczos series, so Betai can form the
    ''' beta normaliser without overflow.
    ''' </summary>
    Function GAMMLN(ByVal XX As Double) As Double
        Dim x As Double, tmp As Double, ser As Double
        Dim j As Integer
        Dim COF(6) As Double
        COF(1) = 76.18009173 : COF(2) = -86.50532033 : COF(3) = 24.01409822
        COF(4) = -1.231739516 : COF(5) = 0.00120858003 : COF(6) = -0.00000536382
        x = XX - 1
        tmp = x + 5.5
        tmp = (x + 0.5) * System.Math.Log(tmp) - tmp
        ser = 1
        j = 1
        Do
            x = x + 1
            ser = ser + COF(j) / x
            j = j + 1
            If j > 6 Then Exit Do
        Loop
        GAMMLN = tmp + System.Math.Log(2.50662827465 * ser)
    End Function

    ''' <summary>
    ''' Computes the regularised incomplete beta I_X(a,B). X at or outside 0 and 1 returns directly,
    ''' before any logarithm.
    ''' </summary>
    Function Betai(ByVal a As Double, ByVal B As Double, ByVal X As Double) As Double
        Dim bt As Double

        If X >= 1 Then
            Betai = 1
            Exit Function
        End If
        If X <= 0 Then
            Betai = 0
            Exit Function
        End If

        bt = System.Math.Exp(GAMMLN(a + B) - GAMMLN(a) - GAMMLN(B) + a * System.Math.Log(X) + B * System.Math.Log(1 - X))
        ' The continued fraction converges fast below (a+1)/(a+B+2); above it, I_X(a,B) = 1 -
        ' I_{1-X}(B,a) is used instead.
        If X < (a + 1) / (a + B + 2) Then
            Betai = bt * BETACF(a, B, X) / a
            Exit Function
        Else
            Betai = 1 - bt * BETACF(B, a, 1 - X) / B
            Exit Function
        End If
    End Function
    ''' <summary>
    ''' Runs a forward recurrence, two terms per pass, dividing by Z each pass to keep values
    ''' bounded. It stops when the change is under 1e-5 absolute or after 99 passes, returning the
    ''' latest estimate.
    ''' </summary>
    Function BETACF(ByVal a As Double, ByVal B As Double, ByVal X As Double) As Double
        Dim C As Double, dc As Double, Z As Double, Y As Double
        Dim Qab As Double, Qap As Double, Qam As Double
        Const EPS As Double = 0.00001
        Const MAXIT As Integer = 100
        Dim Aaa As Double, Bbb As Double, B0 As Double, B1 As Double
        Dim ANEW As Double, BNEW As Double, RE As Integer, M2 As Double, TEM As Double
        C = 1 : dc = 1 : BNEW = 1
        Qab = a + B : Qap = a + 1 : Qam = a - 1
        B1 = 1 - Qab * X / Qap
        RE = 1
        Do
            M2 = RE
            TEM = M2 + M2
            Aaa = M2 * (B - RE) * X / ((Qam + TEM) * (a + TEM))
            ANEW = BNEW + Aaa * C : Bbb = B1 + Aaa * dc
            Aaa = -(a + M2) * (Qab + M2) * X / ((a + TEM) * (Qap + TEM))
            Y = ANEW + Aaa * BNEW : Z = Bbb + Aaa * B1
            B0 = BNEW : C = ANEW / Z : dc = Bbb / Z : BNEW = Y / Z : B1 = 1
            If (System.Math.Abs(BNEW - B0) < EPS) Then Exit Do
            RE = RE + 1
        Loop While RE < MAXIT
        BETACF = BNEW
    End Function




    ''' <summary>
    ''' Varianza is the squared coefficient of variation c. A = (1-E-cE)/c and B = A(1-E)/E give
    ''' mean A/(A+B) = E. Example: E 0.1837, Sdv 0.2189 give c 1.420, A 0.391, B 1.738.
    ''' </summary>
    Sub ObtenerAyB(ByVal E As Double, ByVal Sdv As Double, ByRef A As Double, ByRef B As Double)
        Dim Varianza As Double
        If E > 0.999 Then
            E = 0.999
            Varianza = 1 - E
        Else
            Varianza = (Sdv / E) ^ 2
        End If
        ' A stays positive only while c is below 1/E - 1, so larger values become 99% of that
        ' bound.
        If Varianza > 1 / E - 1 Then
            Varianza = 0.99 * (1 / E - 1)
        End If
        A = (1 - E - E * Varianza) / Varianza
        B = A * (1 - E) / E
    End Sub


End Module

End Namespace
