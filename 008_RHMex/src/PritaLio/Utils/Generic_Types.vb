' Holds accumulators for a reinsurance portfolio summary: premium totals on three bases, plus
' per-index arrays of loss-distribution moments and frequencies. RES_PEL.Initialize must run
' before the arrays are used, because it creates them and resets every element. DIST_PERDIDA
' combines pieces by adding means, variances and sigma sums and multiplying no-loss probabilities.
' SacaRetencion derives a retained distribution by scaling another one.
Namespace PritaLio.Utils
Public Structure RES_PEL ' Resumen del portafolio de reaseguro.
    Public PPAnual As TIPO_PRIMAS
    Public PPDevengada As TIPO_PRIMAS, PPNodevengada As TIPO_PRIMAS
    Public PPGUP As TIPO_PRIMAS
    Public NESC as integer
    Public EsceTotal() as DIST_PERDIDA, EsceRetenido() as DIST_PERDIDA
    Public EsceGUP() as DIST_PERDIDA
    Public Frec() as Double
    Public Sub Initialize(N As integer)
        ' ReDim with N gives indices 0 through N, so each array has N+1 entries, and any earlier
        ' contents are discarded.
        ReDim EsceTotal(N), EsceRetenido(N), Frec(N), EsceGUP(N)
        Nesc = 0
        ' TR is not reset here.
        PPAnual.Total = 0 : PPAnual.Retenida = 0 : PPAnual.GroundUp = 0
        PPDevengada.Total = 0 : PPDevengada.Retenida = 0
        PPNodevengada.Total = 0 : PPNodevengada.Retenida = 0
        PPDevengada.GroundUp = 0 : PPNodevengada.GroundUp = 0
        For D As Integer = 0 To N
            EsceTotal(D).Initialize() : EsceRetenido(D).Initialize()
            EsceGUP(D).Initialize()
            Frec(D) = 0
        Next D
    End Sub
End Structure
Public Structure TIPO_PRIMAS
    Public Total As Double
    Public Retenida As Double
    Public TR as Double
    Public GroundUp As Double ' Prima por capacidad sin reinstalación
    Public Sub AgregaPrima(Parcial As TIPO_PRIMAS)
        ' TR is not accumulated.
        total += Parcial.Total : Retenida += Parcial.Retenida 
        GroundUp += Parcial.Groundup
    End Sub
End Structure
Public Structure DIST_PERDIDA
    Public EP As Double ' Pérdida esperada.
    Public Var As Double ' Varianza de la pérdida
    Public SumaSigma As Double ' Suma de sigma (se usa para pérdida)
    Public Exp As Double ' Exposición o prima.
    Public PP0 As Double ' Probabilidad de no pérdida
    Public PP1 As Double
    Public a as Double, B as Double
    Public Sub Llena(E As Double, V As Double, SS As Double, Ex As Double, P0 As Double, P1 As Double)
        EP = E
        Var = V
        SumaSigma = SS
        Exp = Ex
        PP0 = P0
        PP1 = P1
    End Sub
    Public Sub Initialize()
        EP = 0
        Var = 0
        SumaSigma = 0
        Exp = 0
        ' Probabilities start at 1, the neutral value for the products taken in Agrega.
        PP0 = 1
        PP1 = 1
    End Sub
    Public Sub Agrega(B As DIST_PERDIDA)
        EP += B.EP
        Var += B.Var
        SumaSigma += B.SumaSigma
        Exp += B.Exp
        ' The joint no-loss probability is the product of the parts, so 0.9 and 0.8 give 0.72.
        PP0 *= B.PP0
        PP1 *= B.PP1
    End Sub
    Public Sub SacaRetencion(B as DIST_PERDIDA, Fr as Double)
        ' Scaling a loss by Fr scales the mean and sigma by Fr and the variance by Fr squared: Fr
        ' = 0.5 turns Var 100 into 25. Exposure and probabilities are copied unscaled.
        EP = B.EP * Fr
        Var = B.Var * Fr * Fr
        SumaSigma = B.SumaSigma * Fr
        Exp = B.Exp
        PP0 = B.PP0
        PP1 = B.PP1
    End Sub
End Structure
End Namespace
