' Turns loss distributions, each given as mean, variance, exposure and two probabilities, into the
' distributions of what insurance pays. Each loss ratio is fitted to a beta distribution by
' moments through ObtenerAyB. PNetaInd then integrates that beta between a deductible and a limit
' to get the mean and variance of one policy's payment. The AplicaSeguroIndividual family applies
' per-rubro deductibles, limits and coinsurance to a building and adds the pieces. The
' AplicaLimitePoliza family sends policy totals through EfectoDedCapas, which stacks layers and
' adds their cross products; GUP and Cesion variants repeat that path for an
' uncapped-by-deductible version and for the ceded share.
Option Explicit On
Imports GaldeNor.modTiposComunes
Module Funciones_Basicas

    ''' <summary>
    ''' Dispatches on TipoPoliza. 1 copies the inputs through unchanged, 2 first rescales the total
    ''' to the loss given that some loss occurs and then applies the layers, and 3 applies the
    ''' layers to the total as it stands. Any other value leaves both outputs untouched. In cases 2
    ''' and 3 both outputs come from EfectoDedCapas working on the total alone, so PerPolizaRetenida
    ''' is read only in case 1 and the retained figure follows the layers' retention percentages.
    ''' </summary>
    Public Sub AplicaLimitePoliza(ByVal TipoPoliza As Integer, ByVal PerPolizaTotal As modTiposComunes.DIST_PERDIDA, ByVal PerPolizaRetenida As modTiposComunes.DIST_PERDIDA, ByRef PerNetaPolizaTotal As modTiposComunes.DIST_PERDIDA, ByRef PerNetaPolizaRetenida As modTiposComunes.DIST_PERDIDA,
                    ByVal Cabpol As modTiposComunes.CABEZA_POLIZA)
        Select Case TipoPoliza
        Case 1
            PerNetaPolizaTotal = PerPolizaTotal
            PerNetaPolizaRetenida = PerPolizaRetenida
        Case 2
            ' Below 0.9999 there is enough probability of a positive loss to condition on. At or
            ' above it the loss is treated as zero, because the conditioning would divide by a
            ' number near zero.
            If PerPolizaTotal.PP0 < 0.9999 Then
                Dim PerPolizaTotal2 As modTiposComunes.DIST_PERDIDA = PerPolizaTotal
                ' Conditional mean given a positive loss is EP/(1-PP0); with EP = 10 and PP0 = 0.5
                ' this gives 20.
                PerPolizaTotal2.EP = PerPolizaTotal.EP / (1.0# - PerPolizaTotal.PP0)
                ' Conditional variance is the second moment Var + EP^2 divided by (1-PP0), less
                ' the new mean squared. With Var = 300, EP = 10 and PP0 = 0.5 this is
                ' (300+100)/0.5 - 20^2 = 800 - 400 = 400.
                PerPolizaTotal2.Var = (PerPolizaTotal.Var + (PerPolizaTotal.EP) ^ 2) / (1.0# - PerPolizaTotal.PP0) - (PerPolizaTotal2.EP) ^ 2
                ' PP0 is not reassigned, and EfectoDedCapas multiplies every layer moment by (1 -
                ' PP0), so the conditional fit is weighted back to the unconditional scale. The
                ' first output receives the after-coinsurance result and the second the retained
                ' one.
                Call EfectoDedCapas(PerPolizaTotal2, Cabpol, PerNetaPolizaTotal, PerNetaPolizaRetenida)
            Else
                ' Gives a zero distribution whose fifth argument is 1, the shape used throughout
                ' for a loss that never occurs.
                PerNetaPolizaTotal.Llena(0, 0, 0, 0, 1, 0)
                PerNetaPolizaRetenida.Llena(0, 0, 0, 0, 1, 0)
            End If
        Case 3
            ' Applies the layers to the unconditioned moments; the input's PP0 still scales each
            ' layer moment inside EfectoDedCapas.
            Call EfectoDedCapas(PerPolizaTotal, Cabpol, PerNetaPolizaTotal, PerNetaPolizaRetenida)
        End Select
    End Sub

    ''' <summary>
    ''' Uses the same dispatch as AplicaLimitePoliza, with a GUP distribution carried alongside. The
    ''' GUP output is assigned only in case 1, where it is copied, and in the zero-loss branch of
    ''' case 2, where it is zeroed. Otherwise cases 2 and 3 compute only the total and retained
    ''' outputs through EfectoDedCapas.
    ''' </summary>
    Public Sub AplicaLimitePolizaGUP(ByVal TipoPoliza As Integer, ByVal PerPolizaTotal As modTiposComunes.DIST_PERDIDA, ByVal PerPolizaRetenida As modTiposComunes.DIST_PERDIDA, ByRef PerNetaPolizaTotal As modTiposComunes.DIST_PERDIDA, ByRef PerNetaPolizaRetenida As modTiposComunes.DIST_PERDIDA,
                    ByVal Cabpol As modTiposComunes.CABEZA_POLIZA, ByVal PerPolizaGUP As modTiposComunes.DIST_PERDIDA, ByRef PerNetaPolizaGUP As modTiposComunes.DIST_PERDIDA)
        Select Case TipoPoliza
        Case 1
            PerNetaPolizaTotal = PerPolizaTotal
            PerNetaPolizaRetenida = PerPolizaRetenida
            PerNetaPolizaGUP = PerPolizaGUP
        Case 2
            If PerPolizaTotal.PP0 < 0.9999 Then
                Dim PerPolizaTotal2 As modTiposComunes.DIST_PERDIDA = PerPolizaTotal
                PerPolizaTotal2.EP = PerPolizaTotal.EP / (1.0# - PerPolizaTotal.PP0)
                PerPolizaTotal2.Var = (PerPolizaTotal.Var + (PerPolizaTotal.EP) ^ 2) / (1.0# - PerPolizaTotal.PP0) - (PerPolizaTotal2.EP) ^ 2
                Call EfectoDedCapas(PerPolizaTotal2, Cabpol, PerNetaPolizaTotal, PerNetaPolizaRetenida)
            Else
                PerNetaPolizaTotal.Llena(0, 0, 0, 0, 1, 0)
                PerNetaPolizaRetenida.Llena(0, 0, 0, 0, 1, 0)
                PerNetaPolizaGUP.Llena(0, 0, 0, 0, 1, 0)
            End If
        Case 3
            Call EfectoDedCapas(PerPolizaTotal, Cabpol, PerNetaPolizaTotal, PerNetaPolizaRetenida)
        End Select
    End Sub
    ''' <summary>
    ''' Extends AplicaLimitePolizaGUP with a ceded share. After the layers give the total and
    ''' retained outputs, EfectoDedCapasCesion runs on the same input to give the ceded
    ''' distribution, using each layer's 1 - Ret/100 share in place of Ret/100. The input is
    ''' conditioned in case 2 and unconditioned in case 3.
    ''' </summary>
    Public Sub AplicaLimitePolizaGUPyCesion(ByVal TipoPoliza As Integer, ByVal PerPolizaTotal As modTiposComunes.DIST_PERDIDA, ByVal PerPolizaRetenida As modTiposComunes.DIST_PERDIDA, ByRef PerNetaPolizaTotal As modTiposComunes.DIST_PERDIDA, ByRef PerNetaPolizaRetenida As modTiposComunes.DIST_PERDIDA,
                    ByVal Cabpol As modTiposComunes.CABEZA_POLIZA, ByVal PerPolizaGUP As modTiposComunes.DIST_PERDIDA, ByRef PerNetaPolizaGUP As modTiposComunes.DIST_PERDIDA,
                    ByVal PerPolizaCesion As modTiposComunes.DIST_PERDIDA, ByRef PerNetaPolizaCesion As modTiposComunes.DIST_PERDIDA)
        Dim PerPolizaTotal2 As New modTiposComunes.DIST_PERDIDA
        Select Case TipoPoliza
        Case 1
            PerNetaPolizaTotal = PerPolizaTotal
            PerNetaPolizaRetenida = PerPolizaRetenida
            PerNetaPolizaGUP = PerPolizaGUP
            PerNetaPolizaCesion = PerPolizaCesion
        Case 2
            If PerPolizaTotal.PP0 < 0.9999 Then
                PerPolizaTotal2 = PerPolizaTotal
                PerPolizaTotal2.EP = PerPolizaTotal.EP / (1.0# - PerPolizaTotal.PP0)
                PerPolizaTotal2.Var = (PerPolizaTotal.Var + (PerPolizaTotal.EP) ^ 2) / (1.0# - PerPolizaTotal.PP0) - (PerPolizaTotal2.EP) ^ 2
                Call EfectoDedCapas(PerPolizaTotal2, Cabpol, PerNetaPolizaTotal, PerNetaPolizaRetenida)
                ' Must receive the same conditioned PerPolizaTotal2 as the call above, so that the
                ' retained and ceded figures split the same layered loss.
                Call EfectoDedCapasCesion(PerPolizaTotal2, Cabpol, PerNetaPolizaCesion)
            Else
                PerNetaPolizaTotal.Llena(0, 0, 0, 0, 1, 0)
                PerNetaPolizaRetenida.Llena(0, 0, 0, 0, 1, 0)
                PerNetaPolizaGUP.Llena(0, 0, 0, 0, 1, 0)
                PerNetaPolizaCesion.Llena(0, 0, 0, 0, 1, 0)
            End If
        Case 3
            Call EfectoDedCapas(PerPolizaTotal, Cabpol, PerNetaPolizaTotal, PerNetaPolizaRetenida)
            Call EfectoDedCapasCesion(PerPolizaTotal, Cabpol, PerNetaPolizaCesion)

        End Select
    End Sub


    ''' <summary>
    ''' Gives the net-of-insurance and retained distributions for one building. TipoPoliza 1 insures
    ''' each rubro separately, each with its own weight, deductible, coinsurance and limit, and
    ''' combines the results. TipoPoliza 2 applies the building's equivalent conditions to the gross
    ''' loss in one step, and 3 passes the gross loss through. PerRubro is ByRef, and the first-risk
    ''' cases merge and shift its rubros in place, so the caller sees the merged rubros afterwards.
    ''' </summary>
    Public Sub AplicaSeguroIndividual(ByRef PerRubro As modTiposComunes.DIST_RUBRO, ByRef PerBruta As modTiposComunes.DIST_PERDIDA, ByVal TipoPoliza As Integer, ByVal Edificio As modTiposComunes.DATOS_EDIFICIO, ByRef PerNetaTotal As modTiposComunes.DIST_PERDIDA, ByRef PerNetaRetenida As modTiposComunes.DIST_PERDIDA)
        Dim PerNetaIndividual As modTiposComunes.DIST_PERDIDA
        Dim Seguro As modTiposComunes.COND_SEGURO
        Dim PPs(4), Deds(4), Coas(4), Pesos(4), Lims(4) As Double
        Dim PrimerRiesgo As Double
        Dim NumRubros, i As Integer
        Const toler As Double = 0.00000001
        ' For rubro-based policies the gross expected loss is rebuilt as the sum of the four rubro
        ' means and written back through the ByRef PerBruta. The zero test below therefore
        ' reflects the rubros.
        If TipoPoliza = 1 Then PerBruta.EP = PerRubro.rubro(1).EP + PerRubro.rubro(2).EP + PerRubro.rubro(3).EP + PerRubro.rubro(4).EP

        ' A building whose expected loss is at most 1e-8 gets all-zero outputs with both
        ' probability arguments set to 1. It leaves before any beta fit is made from a near-zero
        ' mean.
        If PerBruta.EP <= toler Then
            PerNetaTotal.Llena(0, 0, 0, 0, 1, 1)
            PerNetaRetenida.Llena(0, 0, 0, 0, 1, 1)
            Exit Sub
        End If

        Select Case TipoPoliza
        Case 1
            Pesos(1) = Edificio.PesoInm
            Pesos(2) = Edificio.PesoCont
            Pesos(3) = Edificio.PesoConsec
            Pesos(4) = Edificio.PesoConvenio
            Deds(1) = Edificio.Equivalente.Deducible
            Deds(2) = Edificio.DeducibleCont
            Deds(3) = Edificio.DeducibleConsec
            Deds(4) = Edificio.DeducibleConvenio
            Coas(1) = Edificio.Equivalente.Coaseguro
            Coas(2) = Edificio.CoaseguroCont
            Coas(3) = Edificio.CoaseguroConsec
            Coas(4) = Edificio.CoaseguroConvenio
            ' With Tipo_Primer_Riesgo 0 each rubro's limit is its weighted share of the insurable
            ' value; Asegurable 1,000,000 and PesoCont 0.3 give a contents limit of 300,000.
            ' Otherwise explicit limits are used. Slot 2 is set to 0 here, and in cases 1 and 2
            ' below it is replaced by a later rubro's limit.
            If Edificio.Tipo_Primer_Riesgo = 0 Then
                Lims(1) = Edificio.Equivalente.Asegurable * Pesos(1)
                Lims(2) = Edificio.Equivalente.Asegurable * Pesos(2)
                Lims(3) = Edificio.Equivalente.Asegurable * Pesos(3)
                Lims(4) = Edificio.Equivalente.Asegurable * Pesos(4)
            Else
                Lims(1) = Edificio.Equivalente.Limite
                Lims(2) = 0
                Lims(3) = Edificio.LimiteConsec
                Lims(4) = Edificio.LimiteConvenio
            End If

            ' Any Tipo_Primer_Riesgo other than 0, 1 or 2 leaves NumRubros at its default 0, so
            ' the loop below adds no rubros.
            Select Case Edificio.Tipo_Primer_Riesgo
            Case 0      'Amparados en este riesgo todos los rubros
                NumRubros = 4
            Case 1      'Amparados todos los rubros menos contenidos
                NumRubros = 3
                ' Contents is folded into buildings. Agrega combines rubro 2 into rubro 1, and the
                ' variance is reset from the combined SumaSigma squared. Rubros 3 and 4 then shift
                ' down one slot together with their weights, deductibles, coinsurance and limits.
                ' The merged rubro keeps the building's deductible, coinsurance and first-risk
                ' limit.
                PerRubro.rubro(1).Agrega(PerRubro.rubro(2))
                PerRubro.rubro(1).Var = (PerRubro.rubro(1).SumaSigma) ^ 2
                PerRubro.rubro(2) = PerRubro.rubro(3)
                PerRubro.rubro(3) = PerRubro.rubro(4)
                Pesos(1) = Pesos(1) + Pesos(2)
                Pesos(2) = Pesos(3)
                Pesos(3) = Pesos(4)
                Deds(2) = Deds(3)
                Deds(3) = Deds(4)
                Coas(2) = Coas(3)
                Coas(3) = Coas(4)
                Lims(2) = Lims(3)
                Lims(3) = Lims(4)
            Case 2      'Amparados solo inmuebles y gastos extra
                NumRubros = 2
                PerRubro.rubro(1).Agrega(PerRubro.rubro(2))
                PerRubro.rubro(1).Agrega(PerRubro.rubro(3))
                ' Contents and consequential loss both join rubro 1, and only the agreement rubro
                ' moves to slot 2. This leaves two rubros, the first weighted by PesoInm +
                ' PesoCont + PesoConsec.
                PerRubro.rubro(1).Var = (PerRubro.rubro(1).SumaSigma) ^ 2
                PerRubro.rubro(2) = PerRubro.rubro(4)
                Pesos(1) = Pesos(1) + Pesos(2) + Pesos(3)
                Pesos(2) = Pesos(4)
                Deds(2) = Deds(4)
                Coas(2) = Coas(4)
                Lims(2) = Lims(4)
            End Select
            PerNetaTotal.Initialize()
            For i = 1 To NumRubros
                ' Rubros with zero weight are skipped; their insurable share would be zero and
                ' they would add nothing to any sum.
                If Pesos(i) <> 0 Then
                    ' Builds the per-rubro conditions in the order insurable value, limit,
                    ' deductible, retention, coinsurance, matching the Llena call in case 2 below.
                    ' Retention is passed as 1 and PNetaInd does not read it, because retention is
                    ' applied once to the combined total after the loop.
                    Seguro.Llena(Edificio.Equivalente.Asegurable * Pesos(i), Lims(i), Deds(i), 1, Coas(i))
                    PerNetaIndividual = PNetaInd(PerRubro.rubro(i), Seguro)
                    PerNetaTotal.EP += PerNetaIndividual.EP
                    ' Standard deviations, not variances, are added here; squaring the sum
                    ' afterwards gives the variance of a sum of fully correlated rubros. Sigmas of
                    ' 30 and 40 give 70 and a variance of 4900, against 2500 if the rubros were
                    ' independent.
                    PerNetaTotal.Var += Math.Sqrt(PerNetaIndividual.Var)
                    ' Each probability field keeps the smallest value seen over the rubros.
                    PerNetaTotal.PP0 = Math.Min(PerNetaIndividual.PP0, PerNetaTotal.PP0)
                    PerNetaTotal.PP1 = Math.Min(PerNetaIndividual.PP1, PerNetaTotal.PP1)
                    PerNetaTotal.Exp += PerNetaIndividual.Exp

                End If
            Next
            ' Var has held the summed sigma during the loop. It is copied to SumaSigma and only
            ' then squared, so these two lines must stay in this order.
            PerNetaTotal.SumaSigma = PerNetaTotal.Var
            PerNetaTotal.Var = PerNetaTotal.Var * PerNetaTotal.Var
            ' Retencion is a percentage, so 40 becomes a retained share of 0.4, applied through
            ' SacaRetencion; the exposure is scaled by the same share on the next line.
            PrimerRiesgo = Edificio.Equivalente.Retencion / 100
            PerNetaRetenida.SacaRetencion(PerNetaTotal, PrimerRiesgo)
            PerNetaRetenida.Exp = PerNetaTotal.Exp * PrimerRiesgo
        Case 2
            With Edificio.Equivalente
                ' Applies the equivalent conditions to the gross loss with the limit set to the
                ' full insurable value. PNetaInd ignores the Retencion argument, so the retained
                ' output is a copy of the total.
                Seguro.Llena(.Asegurable, .Asegurable, .Deducible, .Retencion, .Coaseguro)
            End With
            PerNetaTotal = PNetaInd(PerBruta, Seguro)
            PerNetaRetenida = PerNetaTotal

        Case 3
            ' With no insurance conditions, the gross, total and retained distributions are all
            ' the same.
            PerNetaTotal = PerBruta
            PerNetaRetenida = PerNetaTotal
        End Select

    End Sub
    ''' <summary>
    ''' Works as AplicaSeguroIndividual, plus a GUP output. For each rubro the GUP part uses the
    ''' same insurable share and limit but sets deductible and coinsurance to 0, so it measures the
    ''' loss capped only by the limit. GUP sigmas are summed across rubros as for the total, and no
    ''' retention is applied to GUP.
    ''' </summary>
    Public Sub AplicaSeguroIndividualGUP(ByRef PerRubro As modTiposComunes.DIST_RUBRO, ByRef PerBruta As modTiposComunes.DIST_PERDIDA, ByVal TipoPoliza As Integer, ByVal Edificio As modTiposComunes.DATOS_EDIFICIO, ByRef PerNetaTotal As modTiposComunes.DIST_PERDIDA, ByRef PerNetaRetenida As modTiposComunes.DIST_PERDIDA, ByRef PerNetaGUP As modTiposComunes.DIST_PERDIDA)
        Dim PerNetaIndividual As modTiposComunes.DIST_PERDIDA
        Dim Seguro As modTiposComunes.COND_SEGURO
        Dim PPs(4), Deds(4), Coas(4), Pesos(4), Lims(4) As Double
        Dim PrimerRiesgo As Double
        Dim NumRubros, i As Integer
        Const toler As Double = 0.00000001
        If TipoPoliza = 1 Then PerBruta.EP = PerRubro.rubro(1).EP + PerRubro.rubro(2).EP + PerRubro.rubro(3).EP + PerRubro.rubro(4).EP

        If PerBruta.EP <= toler Then
            PerNetaTotal.Llena(0, 0, 0, 0, 1, 1)
            PerNetaRetenida.Llena(0, 0, 0, 0, 1, 1)
            PerNetaGUP.Llena(0, 0, 0, 0, 1, 1)
            Exit Sub
        End If

        Select Case TipoPoliza
        Case 1
            Pesos(1) = Edificio.PesoInm
            Pesos(2) = Edificio.PesoCont
            Pesos(3) = Edificio.PesoConsec
            Pesos(4) = Edificio.PesoConvenio
            Deds(1) = Edificio.Equivalente.Deducible
            Deds(2) = Edificio.DeducibleCont
            Deds(3) = Edificio.DeducibleConsec
            Deds(4) = Edificio.DeducibleConvenio
            Coas(1) = Edificio.Equivalente.Coaseguro
            Coas(2) = Edificio.CoaseguroCont
            Coas(3) = Edificio.CoaseguroConsec
            Coas(4) = Edificio.CoaseguroConvenio
            If Edificio.Tipo_Primer_Riesgo = 0 Then
                Lims(1) = Edificio.Equivalente.Asegurable * Pesos(1)
                Lims(2) = Edificio.Equivalente.Asegurable * Pesos(2)
                Lims(3) = Edificio.Equivalente.Asegurable * Pesos(3)
                Lims(4) = Edificio.Equivalente.Asegurable * Pesos(4)
            Else
                Lims(1) = Edificio.Equivalente.Limite
                Lims(2) = 0
                Lims(3) = Edificio.LimiteConsec
                Lims(4) = Edificio.LimiteConvenio
            End If

            Select Case Edificio.Tipo_Primer_Riesgo
            Case 0      'Amparados en este riesgo todos los rubros
                NumRubros = 4
            Case 1      'Amparados todos los rubros menos contenidos
                NumRubros = 3
                PerRubro.rubro(1).Agrega(PerRubro.rubro(2))
                PerRubro.rubro(1).Var = (PerRubro.rubro(1).SumaSigma) ^ 2
                PerRubro.rubro(2) = PerRubro.rubro(3)
                PerRubro.rubro(3) = PerRubro.rubro(4)
                Pesos(1) = Pesos(1) + Pesos(2)
                Pesos(2) = Pesos(3)
                Pesos(3) = Pesos(4)
                Deds(2) = Deds(3)
                Deds(3) = Deds(4)
                Coas(2) = Coas(3)
                Coas(3) = Coas(4)
                Lims(2) = Lims(3)
                Lims(3) = Lims(4)
            Case 2      'Amparados solo inmuebles y gastos extra
                NumRubros = 2
                PerRubro.rubro(1).Agrega(PerRubro.rubro(2))
                PerRubro.rubro(1).Agrega(PerRubro.rubro(3))
                PerRubro.rubro(1).Var = (PerRubro.rubro(1).SumaSigma) ^ 2
                PerRubro.rubro(2) = PerRubro.rubro(4)
                Pesos(1) = Pesos(1) + Pesos(2) + Pesos(3)
                Pesos(2) = Pesos(4)
                Deds(2) = Deds(4)
                Coas(2) = Coas(4)
                Lims(2) = Lims(4)
            End Select
            Dim PerNetaIndividual2 As modTiposComunes.DIST_PERDIDA
            Dim seguro2 As modTiposComunes.COND_SEGURO

            PerNetaTotal.Initialize()
            PerNetaGUP.Initialize()
            For i = 1 To NumRubros
                If Pesos(i) <> 0 Then
                    Seguro.Llena(Edificio.Equivalente.Asegurable * Pesos(i), Lims(i), Deds(i), 1, Coas(i))
                    PerNetaIndividual = PNetaInd(PerRubro.rubro(i), Seguro)
                    PerNetaTotal.EP += PerNetaIndividual.EP
                    PerNetaTotal.Var += Math.Sqrt(PerNetaIndividual.Var)
                    PerNetaTotal.PP0 = Math.Min(PerNetaIndividual.PP0, PerNetaTotal.PP0)
                    PerNetaTotal.PP1 = Math.Min(PerNetaIndividual.PP1, PerNetaTotal.PP1)
                    PerNetaTotal.Exp += PerNetaIndividual.Exp
                    ' Zero deductible and zero coinsurance leave only the limit. When the limit
                    ' covers the whole exposure, PNetaInd takes its pass-through branch and
                    ' returns the rubro's moments unchanged.
                    seguro2.Llena(Edificio.Equivalente.Asegurable * Pesos(i), Lims(i), 0, 1, 0)
                    PerNetaIndividual2 = PNetaInd(PerRubro.rubro(i), seguro2)
                    PerNetaGUP.EP += PerNetaIndividual2.EP
                    PerNetaGUP.Var += Math.Sqrt(PerNetaIndividual2.Var)
                    PerNetaGUP.PP0 = Math.Min(PerNetaIndividual2.PP0, PerNetaGUP.PP0)
                    PerNetaGUP.PP1 = Math.Min(PerNetaIndividual2.PP1, PerNetaGUP.PP1)
                    PerNetaGUP.Exp += PerNetaIndividual2.Exp

                End If
            Next
            PerNetaTotal.SumaSigma = PerNetaTotal.Var
            PerNetaTotal.Var = PerNetaTotal.Var * PerNetaTotal.Var
            PrimerRiesgo = Edificio.Equivalente.Retencion / 100
            PerNetaRetenida.SacaRetencion(PerNetaTotal, PrimerRiesgo)
            PerNetaRetenida.Exp = PerNetaTotal.Exp * PrimerRiesgo

            ' GUP gets the same sigma-to-variance conversion as the total, but no retention step.
            PerNetaGUP.SumaSigma = PerNetaGUP.Var
            PerNetaGUP.Var = PerNetaGUP.Var * PerNetaGUP.Var

        Case 2
            Dim seguro2 As modTiposComunes.COND_SEGURO
            With Edificio.Equivalente
                Seguro.Llena(.Asegurable, .Asegurable, .Deducible, .Retencion, .Coaseguro)
            End With
            PerNetaTotal = PNetaInd(PerBruta, Seguro)
            PerNetaRetenida = PerNetaTotal
            With Edificio.Equivalente
                ' With deductible and coinsurance at zero and the limit equal to Asegurable, the
                ' GUP result is the gross loss capped at the insurable value.
                seguro2.Llena(.Asegurable, .Asegurable, 0, 1, 0)
            End With
            PerNetaGUP = PNetaInd(PerBruta, seguro2)

        Case 3
            PerNetaTotal = PerBruta
            PerNetaRetenida = PerNetaTotal
            ' With no conditions, GUP equals the gross loss.
            PerNetaGUP = PerBruta
        End Select

    End Sub
    ''' <summary>
    ''' Adds a ceded output to AplicaSeguroIndividualGUP. For TipoPoliza 1 the ceded distribution
    ''' comes from the same net total as the retained one, with the complementary share 1 -
    ''' Retencion/100. For 2 it comes from PCesionInd with no deductible or coinsurance, and for 3
    ''' it is the gross loss.
    ''' </summary>
    Public Sub AplicaSeguroIndividualGUPyCesion(ByRef PerRubro As modTiposComunes.DIST_RUBRO, ByRef PerBruta As modTiposComunes.DIST_PERDIDA, ByVal TipoPoliza As Integer, ByVal Edificio As modTiposComunes.DATOS_EDIFICIO, ByRef PerNetaTotal As modTiposComunes.DIST_PERDIDA, ByRef PerNetaRetenida As modTiposComunes.DIST_PERDIDA, ByRef PerNetaGUP As modTiposComunes.DIST_PERDIDA, ByRef PerNetaCesion As modTiposComunes.DIST_PERDIDA)
        Dim PerNetaIndividual As modTiposComunes.DIST_PERDIDA
        Dim Seguro As modTiposComunes.COND_SEGURO
        Dim PPs(4), Deds(4), Coas(4), Pesos(4), Lims(4) As Double
        Dim PrimerRiesgo As Double
        Dim NumRubros, i As Integer
        Const toler As Double = 0.00000001
        If TipoPoliza = 1 Then PerBruta.EP = PerRubro.rubro(1).EP + PerRubro.rubro(2).EP + PerRubro.rubro(3).EP + PerRubro.rubro(4).EP

        If PerBruta.EP <= toler Then
            PerNetaTotal.Llena(0, 0, 0, 0, 1, 1)
            PerNetaRetenida.Llena(0, 0, 0, 0, 1, 1)
            PerNetaGUP.Llena(0, 0, 0, 0, 1, 1)
            PerNetaCesion.Llena(0, 0, 0, 0, 1, 1)
            Exit Sub
        End If

        Select Case TipoPoliza
        Case 1
            Pesos(1) = Edificio.PesoInm
            Pesos(2) = Edificio.PesoCont
            Pesos(3) = Edificio.PesoConsec
            Pesos(4) = Edificio.PesoConvenio
            Deds(1) = Edificio.Equivalente.Deducible
            Deds(2) = Edificio.DeducibleCont
            Deds(3) = Edificio.DeducibleConsec
            Deds(4) = Edificio.DeducibleConvenio
            Coas(1) = Edificio.Equivalente.Coaseguro
            Coas(2) = Edificio.CoaseguroCont
            Coas(3) = Edificio.CoaseguroConsec
            Coas(4) = Edificio.CoaseguroConvenio
            If Edificio.Tipo_Primer_Riesgo = 0 Then
                Lims(1) = Edificio.Equivalente.Asegurable * Pesos(1)
                Lims(2) = Edificio.Equivalente.Asegurable * Pesos(2)
                Lims(3) = Edificio.Equivalente.Asegurable * Pesos(3)
                Lims(4) = Edificio.Equivalente.Asegurable * Pesos(4)
            Else
                Lims(1) = Edificio.Equivalente.Limite
                Lims(2) = 0
                Lims(3) = Edificio.LimiteConsec
                Lims(4) = Edificio.LimiteConvenio
            End If

            Select Case Edificio.Tipo_Primer_Riesgo
            Case 0      'Amparados en este riesgo todos los rubros
                NumRubros = 4
            Case 1      'Amparados todos los rubros menos contenidos
                NumRubros = 3
                PerRubro.rubro(1).Agrega(PerRubro.rubro(2))
                PerRubro.rubro(1).Var = (PerRubro.rubro(1).SumaSigma) ^ 2
                PerRubro.rubro(2) = PerRubro.rubro(3)
                PerRubro.rubro(3) = PerRubro.rubro(4)
                Pesos(1) = Pesos(1) + Pesos(2)
                Pesos(2) = Pesos(3)
                Pesos(3) = Pesos(4)
                Deds(2) = Deds(3)
                Deds(3) = Deds(4)
                Coas(2) = Coas(3)
                Coas(3) = Coas(4)
                Lims(2) = Lims(3)
                Lims(3) = Lims(4)
            Case 2      'Amparados solo inmuebles y gastos extra
                NumRubros = 2
                PerRubro.rubro(1).Agrega(PerRubro.rubro(2))
                PerRubro.rubro(1).Agrega(PerRubro.rubro(3))
                PerRubro.rubro(1).Var = (PerRubro.rubro(1).SumaSigma) ^ 2
                PerRubro.rubro(2) = PerRubro.rubro(4)
                Pesos(1) = Pesos(1) + Pesos(2) + Pesos(3)
                Pesos(2) = Pesos(4)
                Deds(2) = Deds(4)
                Coas(2) = Coas(4)
                Lims(2) = Lims(4)
            End Select
            Dim PerNetaIndividual2 As modTiposComunes.DIST_PERDIDA
            Dim seguro2 As modTiposComunes.COND_SEGURO

            PerNetaTotal.Initialize()
            PerNetaGUP.Initialize()
            ' All three accumulators start from Initialize. Only the total and GUP are added
            ' inside the loop; the ceded one is filled after the loop from the finished net total.
            PerNetaCesion.Initialize()
            For i = 1 To NumRubros
                If Pesos(i) <> 0 Then
                    Seguro.Llena(Edificio.Equivalente.Asegurable * Pesos(i), Lims(i), Deds(i), 1, Coas(i))
                    PerNetaIndividual = PNetaInd(PerRubro.rubro(i), Seguro)
                    PerNetaTotal.EP += PerNetaIndividual.EP
                    PerNetaTotal.Var += Math.Sqrt(PerNetaIndividual.Var)
                    PerNetaTotal.PP0 = Math.Min(PerNetaIndividual.PP0, PerNetaTotal.PP0)
                    PerNetaTotal.PP1 = Math.Min(PerNetaIndividual.PP1, PerNetaTotal.PP1)
                    PerNetaTotal.Exp += PerNetaIndividual.Exp
                    seguro2.Llena(Edificio.Equivalente.Asegurable * Pesos(i), Lims(i), 0, 1, 0)
                    PerNetaIndividual2 = PNetaInd(PerRubro.rubro(i), seguro2)
                    PerNetaGUP.EP += PerNetaIndividual2.EP
                    PerNetaGUP.Var += Math.Sqrt(PerNetaIndividual2.Var)
                    PerNetaGUP.PP0 = Math.Min(PerNetaIndividual2.PP0, PerNetaGUP.PP0)
                    PerNetaGUP.PP1 = Math.Min(PerNetaIndividual2.PP1, PerNetaGUP.PP1)
                    PerNetaGUP.Exp += PerNetaIndividual2.Exp

                End If
            Next
            PerNetaTotal.SumaSigma = PerNetaTotal.Var
            PerNetaTotal.Var = PerNetaTotal.Var * PerNetaTotal.Var
            PrimerRiesgo = Edificio.Equivalente.Retencion / 100
            PerNetaRetenida.SacaRetencion(PerNetaTotal, PrimerRiesgo)
            PerNetaRetenida.Exp = PerNetaTotal.Exp * PrimerRiesgo

            PerNetaGUP.SumaSigma = PerNetaGUP.Var
            PerNetaGUP.Var = PerNetaGUP.Var * PerNetaGUP.Var

            Dim seguro3 As modTiposComunes.COND_SEGURO
            ' Takes the complementary share, so a retention of 40 leaves 0.6 ceded and the
            ' retained and ceded exposures add up to the net total's exposure.
            PrimerRiesgo = 1 - Edificio.Equivalente.Retencion / 100
            PerNetaCesion.SacaRetencion(PerNetaTotal, PrimerRiesgo)
            PerNetaCesion.Exp = PerNetaTotal.Exp * PrimerRiesgo

        Case 2
            Dim seguro2 As modTiposComunes.COND_SEGURO
            With Edificio.Equivalente
                Seguro.Llena(.Asegurable, .Asegurable, .Deducible, .Retencion, .Coaseguro)
            End With
            PerNetaTotal = PNetaInd(PerBruta, Seguro)
            PerNetaRetenida = PerNetaTotal
            With Edificio.Equivalente
                seguro2.Llena(.Asegurable, .Asegurable, 0, 1, 0)
            End With
            PerNetaGUP = PNetaInd(PerBruta, seguro2)
            With Edificio.Equivalente
                seguro2.Llena(.Asegurable, .Asegurable, 0, 1, 0)
            End With
            ' PCesionInd computes exactly as PNetaInd does, so this result matches the GUP figure
            ' above for the same seguro2 conditions.
            PerNetaCesion = PCesionInd(PerBruta, seguro2)
        Case 3
            PerNetaTotal = PerBruta
            PerNetaRetenida = PerNetaTotal
            PerNetaGUP = PerBruta
            PerNetaCesion = PerBruta
        End Select

    End Sub
    ''' <summary>
    ''' Applies a stack of layers to a loss distribution. L(0) is the first priority and L(k) the
    ''' top of layer k, in currency. Each layer's moments come from PNetaInd, and its share from Coa
    ''' and Ret, both percentages. Means and second moments are summed, cross-layer products are
    ''' added from the fitted beta, and the mean squared is subtracted at the end. PerNetaSR
    ''' receives the result after coinsurance only, and PerNeta the retained result.
    ''' </summary>
    Public Sub EfectoDedCapas(ByVal PerOrig As modTiposComunes.DIST_PERDIDA, ByVal CabPol As modTiposComunes.CABEZA_POLIZA, ByRef PerNetaSR As modTiposComunes.DIST_PERDIDA, ByRef PerNeta As modTiposComunes.DIST_PERDIDA)

        'UPDATED:
        'May 20, 2018
        'April 18, 2012

        Dim i, j As Integer
        Dim A, B, Ai, Bi As Double
        Dim kk, NumCapaExceso, NumCapas As Integer
        Dim lij, ASubijk, lis, VaSubijk, Sk As Double
        Dim LJ1(), EtaR(), ETA(), EE As Double
        Dim EP_Exp, CV2, E_P2 As Double
        ReDim LJ1(CabPol.Numcapas)
        ReDim EtaR(CabPol.Numcapas)
        ReDim ETA(CabPol.Numcapas)
        Dim EPNetSR, VARNetSR, PNeta, SRNeta, PPNeta, PERetNeta As Double


        ' Guards the divisions by Exp below. With Exp at 1e-20, any positive boundary ratio is at
        ' least 1, so the boundary loop stops at the first positive boundary.
        If PerOrig.Exp = 0 Then PerOrig.Exp = 1.0E-20
        ' PP0 of the input acts as the probability of no loss, and every layer moment below is
        ' multiplied by 1 - sumaCI.
        Dim sumaCI As Double = PerOrig.PP0
        EP_Exp = PerOrig.EP / PerOrig.Exp
        CV2 = Math.Sqrt(PerOrig.Var / (PerOrig.Exp ^ 2))
        ' Fits A and B to the loss ratio EP/Exp with standard deviation sqrt(Var)/Exp; the same A
        ' and B serve all layers and all cross terms. Despite its name, CV2 here is that standard
        ' deviation.
        Call ObtenerAyB(EP_Exp, CV2, A, B)

        Ai = A + 1
        EPNetSR = 0
        VARNetSR = 0
        SRNeta = 0
        PERetNeta = 0
        Dim PP0neta2 As Double
        Dim ParcialNet2 As modTiposComunes.DIST_PERDIDA
        Dim Exc2 As modTiposComunes.COND_SEGURO
        Dim LimitePrioridad2 As Double
        Dim PerNetaAcum2 As Double = 0

        ' Turns the layer boundaries into fractions of the exposure and stops at the first
        ' boundary at or above the exposure, capping it at 1; layers beyond it are never reached.
        ' With Exp = 1000 and L = 100, 500, 2000 this gives 0.1, 0.5, 1 and NumCapaExceso = 2. If
        ' no boundary reaches 1, every layer is kept.
        NumCapaExceso = CabPol.Numcapas
        For kk = 0 To CabPol.Numcapas
            LJ1(kk) = CabPol.Capas.L(kk) / PerOrig.Exp
            If LJ1(kk) >= 1 Then
                LJ1(kk) = 1
                NumCapaExceso = kk
                Exit For
            End If
        Next
        For i = 1 To NumCapaExceso
            ' Coa and Ret are percentages. Coa = 20 and Ret = 60 give ETA = 0.8 of the layer kept
            ' after coinsurance and EtaR = 0.48 of it retained.
            ETA(i) = 1 - CabPol.Capas.Coa(i) / 100
            EtaR(i) = CabPol.Capas.Ret(i) / 100 * ETA(i)
            ' The layer's priority is passed as a deductible percentage of Exp, so in PNetaInd
            ' Deducible/100 * Asegurable / Exp turns back into L(i-1)/Exp. In the example, layer 1
            ' has a priority of 10 percent and a limit of 500.
            LimitePrioridad2 = CabPol.Capas.L(i - 1) / PerOrig.Exp * 100
            Exc2.Llena(PerOrig.Exp, CabPol.Capas.L(i), LimitePrioridad2, 100, 0)
            ' Gives the mean and variance of the loss falling in layer i alone, between L(i-1) and
            ' L(i). Coinsurance is passed as 0 so that the layer shares are applied here instead.
            ParcialNet2 = PNetaInd(PerOrig, Exc2)
            PerNetaAcum2 = PerNetaAcum2 + ParcialNet2.Exp * EtaR(i)
            PERetNeta = PERetNeta + ParcialNet2.Exp * ETA(i)
            EPNetSR = EPNetSR + ParcialNet2.EP * EtaR(i) * (1 - sumaCI)
            PNeta = PNeta + ParcialNet2.EP * ETA(i) * (1 - sumaCI)
            ' Second moment of the layer, Var + EP^2. The sums collect each layer's share squared
            ' times this value; after the cross terms and the final subtraction they give a
            ' variance.
            Sk = ParcialNet2.Var + ParcialNet2.EP ^ 2
            VARNetSR = VARNetSR + Sk * EtaR(i) ^ 2 * (1 - sumaCI)
            SRNeta = SRNeta + Sk * ETA(i) ^ 2 * (1 - sumaCI)
        Next
        ' Adds 2 * share_i * share_j * E[Y_i Y_j] for each pair of layers i < j. Whenever layer j
        ' pays, layer i is exhausted, so Y_i * Y_j = lij * Y_j and the expected product is lij
        ' times layer j's mean, in exposure units.
        For i = 1 To NumCapaExceso - 1
            lij = LJ1(i) - LJ1(i - 1)
            For j = i + 1 To NumCapaExceso
                ASubijk = LJ1(j) - LJ1(j - 1)
                ' EE is lij times the beta integral of x over layer j's range, found from Betai at
                ' A + 1 and the mean EP_Exp.
                EE = lij * EP_Exp * (Betai(Ai, B, LJ1(j)) - Betai(Ai, B, LJ1(j - 1)))
                VaSubijk = lij * LJ1(j - 1) * (Betai(A, B, LJ1(j)) - Betai(A, B, LJ1(j - 1)))
                ' VaSubijk removes the priority L(j-1) from losses inside layer j, and this Sk
                ' adds the full layer width for losses above it. Together they give lij times
                ' layer j's expected payment, which is then scaled by Exp^2 back to currency
                ' squared.
                Sk = lij * ASubijk * (1 - Betai(A, B, LJ1(j)))
                Sk = (EE - VaSubijk + Sk) * PerOrig.Exp ^ 2
                VARNetSR = VARNetSR + 2 * EtaR(i) * EtaR(j) * Sk * (1 - sumaCI)
                SRNeta = SRNeta + 2 * ETA(i) * ETA(j) * Sk * (1 - sumaCI)
            Next
        Next

        Dim VARNetNT, SRNetNT As Double
        ' Second moment minus mean squared, floored at 1e-10 so that the square root taken below
        ' stays real and positive.
        VARNetNT = VARNetSR - EPNetSR ^ 2
        If VARNetNT < 10 ^ -10 Then VARNetNT = 10 ^ -10
        SRNeta = SRNeta - PNeta ^ 2
        If SRNeta < 10 ^ -10 Then SRNeta = 10 ^ -10
        ' With no first priority, the probability of a zero payment is the input's PP0; otherwise
        ' it is the beta probability of staying under L(0). The second probability is that of
        ' exceeding the top boundary L(Numcapas), weighted by 1 - PP0 only in the first branch.
        If CabPol.Capas.L(0) = 0 Then
            PPNeta = sumaCI
            PP0neta2 = (1 - Betai(A, B, CabPol.Capas.L(CabPol.Numcapas) / PerOrig.Exp)) * (1 - sumaCI)
        Else
            PPNeta = Betai(A, B, CabPol.Capas.L(0) / PerOrig.Exp)
            PP0neta2 = 1 - Betai(A, B, CabPol.Capas.L(CabPol.Numcapas) / PerOrig.Exp)
        End If
        ' The arguments are the mean, the variance, its square root, the exposure and the two
        ' probabilities. The retained exposure uses EtaR, and the after-coinsurance exposure uses
        ' ETA.
        PerNeta.Llena(EPNetSR, VARNetNT, Math.Sqrt(VARNetNT), PerNetaAcum2, PPNeta, PP0neta2)
        PerNetaSR.Llena(PNeta, SRNeta, Math.Sqrt(SRNeta), PERetNeta, PPNeta, PP0neta2)
    End Sub

    ''' <summary>
    ''' Runs the same layer calculation as EfectoDedCapas, but with each layer's ceded share (1 -
    ''' Ret/100) * (1 - Coa/100), and returns only the ceded distribution in PerNeta.
    ''' </summary>
    Public Sub EfectoDedCapasCesion(ByVal PerOrig As modTiposComunes.DIST_PERDIDA, ByVal CabPol As modTiposComunes.CABEZA_POLIZA, ByRef PerNeta As modTiposComunes.DIST_PERDIDA)

        'UPDATED:
        'May 20, 2018
        'April 18, 2012

        Dim i, j As Integer
        Dim A, B, Ai, Bi As Double
        Dim kk, NumCapaExceso, NumCapas As Integer
        Dim lij, ASubijk, lis, VaSubijk, Sk As Double
        Dim LJ1(), EtaR(), ETA(), EE As Double
        Dim EP_Exp, CV2, E_P2 As Double
        ReDim LJ1(CabPol.Numcapas)
        ReDim EtaR(CabPol.Numcapas)
        ReDim ETA(CabPol.Numcapas)
        Dim EPNetSR, VARNetSR, PNeta, SRNeta, PPNeta, PERetNeta As Double


        If PerOrig.Exp = 0 Then PerOrig.Exp = 1.0E-20
        Dim sumaCI As Double = PerOrig.PP0
        EP_Exp = PerOrig.EP / PerOrig.Exp
        CV2 = Math.Sqrt(PerOrig.Var / (PerOrig.Exp ^ 2))
        Call ObtenerAyB(EP_Exp, CV2, A, B)

        Ai = A + 1
        EPNetSR = 0
        VARNetSR = 0
        SRNeta = 0
        PERetNeta = 0
        Dim PP0neta2 As Double
        Dim ParcialNet2 As modTiposComunes.DIST_PERDIDA
        Dim Exc2 As modTiposComunes.COND_SEGURO
        Dim LimitePrioridad2 As Double
        Dim PerNetaAcum2 As Double = 0

        NumCapaExceso = CabPol.Numcapas
        For kk = 0 To CabPol.Numcapas
            LJ1(kk) = CabPol.Capas.L(kk) / PerOrig.Exp
            If LJ1(kk) >= 1 Then
                LJ1(kk) = 1
                NumCapaExceso = kk
                Exit For
            End If
        Next
        For i = 1 To NumCapaExceso
            ETA(i) = 1 - CabPol.Capas.Coa(i) / 100
            ' Ceded share: Coa = 20 and Ret = 60 give 0.4 * 0.8 = 0.32, the complement of
            ' EfectoDedCapas's 0.48 within the 0.8 kept after coinsurance.
            EtaR(i) = (1 - CabPol.Capas.Ret(i) / 100) * ETA(i)
            LimitePrioridad2 = CabPol.Capas.L(i - 1) / PerOrig.Exp * 100
            Exc2.Llena(PerOrig.Exp, CabPol.Capas.L(i), LimitePrioridad2, 100, 0)
            ParcialNet2 = PNetaInd(PerOrig, Exc2)
            PerNetaAcum2 = PerNetaAcum2 + ParcialNet2.Exp * EtaR(i)
            PERetNeta = PERetNeta + ParcialNet2.Exp * ETA(i)
            EPNetSR = EPNetSR + ParcialNet2.EP * EtaR(i) * (1 - sumaCI)
            PNeta = PNeta + ParcialNet2.EP * ETA(i) * (1 - sumaCI)
            Sk = ParcialNet2.Var + ParcialNet2.EP ^ 2
            VARNetSR = VARNetSR + Sk * EtaR(i) ^ 2 * (1 - sumaCI)
            SRNeta = SRNeta + Sk * ETA(i) ^ 2 * (1 - sumaCI)
        Next
        For i = 1 To NumCapaExceso - 1
            lij = LJ1(i) - LJ1(i - 1)
            For j = i + 1 To NumCapaExceso
                ASubijk = LJ1(j) - LJ1(j - 1)
                EE = lij * EP_Exp * (Betai(Ai, B, LJ1(j)) - Betai(Ai, B, LJ1(j - 1)))
                VaSubijk = lij * LJ1(j - 1) * (Betai(A, B, LJ1(j)) - Betai(A, B, LJ1(j - 1)))
                Sk = lij * ASubijk * (1 - Betai(A, B, LJ1(j)))
                Sk = (EE - VaSubijk + Sk) * PerOrig.Exp ^ 2
                VARNetSR = VARNetSR + 2 * EtaR(i) * EtaR(j) * Sk * (1 - sumaCI)
                SRNeta = SRNeta + 2 * ETA(i) * ETA(j) * Sk * (1 - sumaCI)
            Next
        Next

        Dim VARNetNT, SRNetNT As Double
        VARNetNT = VARNetSR - EPNetSR ^ 2
        If VARNetNT < 10 ^ -10 Then VARNetNT = 10 ^ -10
        SRNeta = SRNeta - PNeta ^ 2
        If SRNeta < 10 ^ -10 Then SRNeta = 10 ^ -10
        If CabPol.Capas.L(0) = 0 Then
            PPNeta = sumaCI
            PP0neta2 = (1 - Betai(A, B, CabPol.Capas.L(CabPol.Numcapas) / PerOrig.Exp)) * (1 - sumaCI)
        Else
            PPNeta = Betai(A, B, CabPol.Capas.L(0) / PerOrig.Exp)
            PP0neta2 = 1 - Betai(A, B, CabPol.Capas.L(CabPol.Numcapas) / PerOrig.Exp)
        End If
        ' The exposure field holds the ceded exposure summed over the reachable layers.
        PerNeta.Llena(EPNetSR, VARNetNT, Math.Sqrt(VARNetNT), PerNetaAcum2, PPNeta, PP0neta2)

    End Sub
    ''' <summary>
    ''' Combines EfectoDedCapas with a GUP result computed in the same loops. The layered outputs
    ''' use layer i alone, with its coinsurance and retention shares. For each layer i the GUP part
    ''' instead takes the loss from zero up to L(i) with share 1, and its pair cross terms reuse the
    ''' products computed for the layered case.
    ''' </summary>
    Public Sub EfectoDedCapasGUP(ByVal PerOrig As modTiposComunes.DIST_PERDIDA, ByVal CabPol As modTiposComunes.CABEZA_POLIZA, ByRef PerNetaSR As modTiposComunes.DIST_PERDIDA, ByRef PerNeta As modTiposComunes.DIST_PERDIDA, ByRef PerNetaGUP As modTiposComunes.DIST_PERDIDA)

        'UPDATED:
        'May 20, 2018
        'April 18, 2012

        Dim i, j As Integer
        Dim A, B, Ai, Bi As Double
        Dim kk, NumCapaExceso, NumCapas As Integer
        Dim lij, ASubijk, lis, VaSubijk, Sk As Double
        Dim LJ1(), EtaR(), ETA(), EE As Double
        Dim EP_Exp, CV2, E_P2 As Double
        ReDim LJ1(CabPol.Numcapas)
        ReDim EtaR(CabPol.Numcapas)
        ReDim ETA(CabPol.Numcapas)
        Dim EPNetSR, VARNetSR, PNeta, SRNeta, PPNeta, PERetNeta As Double


        If PerOrig.Exp = 0 Then PerOrig.Exp = 1.0E-20
        Dim sumaCI As Double = PerOrig.PP0
        EP_Exp = PerOrig.EP / PerOrig.Exp
        CV2 = Math.Sqrt(PerOrig.Var / (PerOrig.Exp ^ 2))
        Call ObtenerAyB(EP_Exp, CV2, A, B)

        Ai = A + 1
        EPNetSR = 0
        VARNetSR = 0
        SRNeta = 0
        PERetNeta = 0
        Dim VARNetSR_GUP, SRNeta_GUP, PNeta_GUP, EPNetSR_GUP, PERetNeta_GUP As Double
        Dim PP0neta2 As Double
        Dim ParcialNet2 As modTiposComunes.DIST_PERDIDA
        Dim ParcialNet3 As modTiposComunes.DIST_PERDIDA
        Dim Exc2 As modTiposComunes.COND_SEGURO
        Dim LimitePrioridad2 As Double
        Dim PerNetaAcum2 As Double = 0

        Dim Exc3 As modTiposComunes.COND_SEGURO
        Dim LimitePrioridad3 As Double
        Dim Sk_GUP As Double
        Dim PerNetaAcum3 As Double = 0

        NumCapaExceso = CabPol.Numcapas
        For kk = 0 To CabPol.Numcapas
            LJ1(kk) = CabPol.Capas.L(kk) / PerOrig.Exp
            If LJ1(kk) >= 1 Then
                LJ1(kk) = 1
                NumCapaExceso = kk
                Exit For
            End If
        Next
        For i = 1 To NumCapaExceso
            ETA(i) = 1 - CabPol.Capas.Coa(i) / 100

            EtaR(i) = CabPol.Capas.Ret(i) / 100 * ETA(i)
            LimitePrioridad2 = CabPol.Capas.L(i - 1) / PerOrig.Exp * 100
            Exc2.Llena(PerOrig.Exp, CabPol.Capas.L(i), LimitePrioridad2, 100, 0)
            ' Deductible 0: this GUP condition covers the loss from zero up to L(i), not the layer
            ' between L(i-1) and L(i).
            Exc3.Llena(PerOrig.Exp, CabPol.Capas.L(i), 0, 100, 0)
            ParcialNet2 = PNetaInd(PerOrig, Exc2)   'Caso GC
            ParcialNet3 = PNetaInd(PerOrig, Exc3)   'Caso GUP
            PerNetaAcum2 = PerNetaAcum2 + ParcialNet2.Exp * EtaR(i)
            ' GUP exposures are added with share 1.
            PerNetaAcum3 = PerNetaAcum3 + ParcialNet3.Exp * 1    'ETAi

            'Caso GC
            PERetNeta = PERetNeta + ParcialNet2.Exp * ETA(i)
            EPNetSR = EPNetSR + ParcialNet2.EP * EtaR(i) * (1 - sumaCI)
            PNeta = PNeta + ParcialNet2.EP * ETA(i) * (1 - sumaCI)

            'Caso GUP
            PERetNeta_GUP = PERetNeta_GUP + ParcialNet3.Exp * 1
            ' PNeta_GUP and EPNetSR_GUP accumulate the same amounts.
            PNeta_GUP = PNeta_GUP + ParcialNet3.EP * 1 * (1 - sumaCI)
            EPNetSR_GUP = EPNetSR_GUP + ParcialNet3.EP * 1 * (1 - sumaCI)

            Sk = ParcialNet2.Var + ParcialNet2.EP ^ 2
            VARNetSR = VARNetSR + Sk * EtaR(i) ^ 2 * (1 - sumaCI)
            SRNeta = SRNeta + Sk * ETA(i) ^ 2 * (1 - sumaCI)

            'CASO GUP
            Sk_GUP = ParcialNet3.Var + ParcialNet3.EP ^ 2
            ' GUP second moments enter with weight 1 and the same (1 - PP0) factor as the layered
            ' sums.
            VARNetSR_GUP = VARNetSR_GUP + Sk_GUP * 1 * (1 - sumaCI)
            SRNeta_GUP = SRNeta_GUP + Sk_GUP * 1 * (1 - sumaCI)

        Next
        For i = 1 To NumCapaExceso - 1
            lij = LJ1(i) - LJ1(i - 1)

            For j = i + 1 To NumCapaExceso
                ASubijk = LJ1(j) - LJ1(j - 1)
                EE = lij * EP_Exp * (Betai(Ai, B, LJ1(j)) - Betai(Ai, B, LJ1(j - 1)))
                VaSubijk = lij * LJ1(j - 1) * (Betai(A, B, LJ1(j)) - Betai(A, B, LJ1(j - 1)))
                Sk = lij * ASubijk * (1 - Betai(A, B, LJ1(j)))
                Sk = (EE - VaSubijk + Sk) * PerOrig.Exp ^ 2

                'CASO GC
                VARNetSR = VARNetSR + 2 * EtaR(i) * EtaR(j) * Sk * (1 - sumaCI)
                SRNeta = SRNeta + 2 * ETA(i) * ETA(j) * Sk * (1 - sumaCI)

                'CASO GUP
                VARNetSR_GUP = VARNetSR_GUP + 2 * Sk * (1 - sumaCI)
                SRNeta_GUP = SRNeta_GUP + 2 * Sk * (1 - sumaCI)

            Next


        Next

        'CASO GC
        Dim VARNetNT, SRNetNT As Double
        VARNetNT = VARNetSR - EPNetSR ^ 2
        If VARNetNT < 10 ^ -10 Then VARNetNT = 10 ^ -10
        SRNeta = SRNeta - PNeta ^ 2
        If SRNeta < 10 ^ -10 Then SRNeta = 10 ^ -10

        'CASO GUP
        Dim VARNetNT_GUP As Double
        ' The GUP variance is its summed second moment less PNeta_GUP squared, with the same 1e-10
        ' floor.
        VARNetNT_GUP = VARNetSR_GUP - PNeta_GUP ^ 2
        If VARNetNT_GUP < 10 ^ -10 Then VARNetNT_GUP = 10 ^ -10
        SRNeta_GUP = SRNeta_GUP - EPNetSR_GUP ^ 2
        If SRNeta_GUP < 10 ^ -10 Then SRNeta_GUP = 10 ^ -10

        'PrimerPiso
        If CabPol.Capas.L(0) = 0 Then
            PPNeta = sumaCI
            PP0neta2 = (1 - Betai(A, B, CabPol.Capas.L(CabPol.Numcapas) / PerOrig.Exp)) * (1 - sumaCI)
        Else
            PPNeta = Betai(A, B, CabPol.Capas.L(0) / PerOrig.Exp)
            PP0neta2 = 1 - Betai(A, B, CabPol.Capas.L(CabPol.Numcapas) / PerOrig.Exp)
        End If

        'Llenando salidas para GC y GUP
        PerNeta.Llena(EPNetSR, VARNetNT, Math.Sqrt(VARNetNT), PerNetaAcum2, PPNeta, PP0neta2)
        PerNetaSR.Llena(PNeta, SRNeta, Math.Sqrt(SRNeta), PERetNeta, PPNeta, PP0neta2)
        ' The GUP output reuses the probabilities computed for the layered case.
        PerNetaGUP.Llena(PNeta_GUP, VARNetNT_GUP, Math.Sqrt(VARNetNT_GUP), PerNetaAcum3, PPNeta, PP0neta2)

    End Sub


    ''' <summary>
    ''' Returns the distribution of what one policy pays on a loss described by its moments. Limit
    ''' and deductible become fractions lis and dis of the exposure, and the loss ratio X is fitted
    ''' to a beta(A, B). The payment min(max(X - dis, 0), lis - dis) then has its first two moments
    ''' integrated in closed form from incomplete beta values, scaled by the coinsurance keep-share
    ''' Pi and by the exposure.
    ''' </summary>
    Public Function PNetaInd(ByVal PBruta As modTiposComunes.DIST_PERDIDA, ByVal Seg As modTiposComunes.COND_SEGURO) As modTiposComunes.DIST_PERDIDA

        'updated: 22 de marzo de 2012
        'version anterior de modo ier

        Dim lis, dis, Ali, Delj As Double
        Dim A, B, Ai, Bi, BAj As Double
        Dim EVidj, VarVidj, DES, SkLjiSi, SigmaljsiLjsk2, VarVi, MedLjiSi As Double
        Dim EVXij, SkXij2, VarVij, H, MedXij, SK2Xij As Double
        Dim BetBj, BetBi, BetAj, BetAim, PP0, PP1 As Double
        Dim EVX, SigmaX, LogCoef1, LogCoef2, BetAj1, BetAj2, BetiA1, BetiA2, BetBk, BetCj As Double
        Dim K As Double
        Dim Pi As Double
        Dim Loadij As Double

        ' Caso especial, no hay pérdida
        lis = Seg.Limite / PBruta.Exp
        ' Fractions are capped at 1. A limit of 600 on exposure 1000 gives lis = 0.6, and a
        ' deductible of 5 percent of an insurable 1000 gives dis = 0.05.
        If lis > 1 Then lis = 1
        dis = Seg.Deducible / 100 * Seg.Asegurable / PBruta.Exp
        If dis > 1 Then dis = 1
        K = 1
        ' Coaseguro is the percentage of the payment not covered, so 20 leaves Pi = 0.8 paid.
        Loadij = Seg.Coaseguro / 100
        Pi = (1 - Loadij) * K
        ' An unlimited policy with no deductible pays the whole loss times Pi, so its moments are
        ' scaled directly without a beta fit. The test is exact, so a limit just below the
        ' exposure goes through the general branch.
        If lis = 1 And dis = 0 Then

            ' The mean scales by Pi, the variance by Pi^2 and the standard deviation by Pi; both
            ' probability arguments are 0.
            PNetaInd.Llena(PBruta.EP * Pi, PBruta.Var * Pi * Pi, Math.Sqrt(PBruta.Var) * Pi, PBruta.Exp * Pi, 0, 0)

        Else


            EVX = PBruta.EP / PBruta.Exp
            SigmaX = Math.Sqrt(PBruta.Var) / PBruta.Exp
            ' SigmaX is the standard deviation of the loss ratio, the form ObtenerAyB takes as its
            ' second argument.
            Call ObtenerAyB(EVX, SigmaX, A, B)
            ' Caso general ( y también el resto de los residuos )
            '               Obtención de las medidas que definen la variable aleatoria para el
            '               individuo i, de acuerdo con las condiciones especificadas en de
            '               seguro

            LogCoef1 = GAMMLN(A + B) - GAMMLN(A + 1) - GAMMLN(B)
            ' LogCoef1 is the log of Gamma(A+B)/(Gamma(A+1)Gamma(B)). LogCoef2 adds
            ' log((A+B)/(A+1)) for the step from A + 1 to A + 2.
            LogCoef2 = Math.Log(A + B) + LogCoef1 - Math.Log(A + 1)

            BetAj = Betai(A, B, dis)
            If dis > 0 Then
                ' Steps the incomplete beta at dis from parameter A to A + 1 by subtracting the
                ' x^A(1-x)^B term, then from A + 1 to A + 2. Rounding can push a result below
                ' zero, in which case Betai is called directly with the raised parameter.
                BetAj1 = BetAj - Math.Exp(LogCoef1 + A * Math.Log(dis) + B * Math.Log(1 - dis))
                If BetAj1 < 0 Then BetAj1 = Betai(A + 1, B, dis)
                BetAj2 = BetAj1 - Math.Exp(LogCoef2 + (A + 1) * Math.Log(dis) + B * Math.Log(1 - dis))
                If BetAj2 < 0 Then BetAj2 = Betai(A + 2, B, dis)
            Else
                ' With dis = 0 all three values equal the value at zero, so the log terms, which
                ' would need Log(0), are skipped.
                BetAj1 = BetAj
                BetAj2 = BetAj1
            End If

            BetAim = Betai(A, B, lis)
            ' Applies the same stepping at lis. At lis = 1 the Log(1 - lis) term cannot be formed,
            ' so all three values equal Betai at 1.
            If lis < 1 Then
                BetiA1 = BetAim - Math.Exp(LogCoef1 + A * Math.Log(lis) + B * Math.Log(1 - lis))
                If BetiA1 < 0 Then BetiA1 = Betai(A + 1, B, lis)
                BetiA2 = BetiA1 - Math.Exp(LogCoef2 + (A + 1) * Math.Log(lis) + B * Math.Log(1 - lis))
                If BetiA2 < 0 Then BetiA2 = Betai(A + 2, B, lis)
            Else
                BetiA1 = BetAim
                BetiA2 = BetiA1
            End If
            ' BetBj is the beta integral of x between dis and lis, and BetBi removes the
            ' deductible over that range. BetBk is the full payment lis - dis times the
            ' probability of exceeding lis.
            BetBj = (BetiA1 - BetAj1) * A / (A + B)
            BetBi = dis * (BetAim - BetAj)
            BetBk = (lis - dis) * (1 - BetAim)
            ' BetCj is the integral of x^2 between dis and lis, using the beta moment factor
            ' A(A+1)/((A+B)(A+B+1)).
            BetCj = (A * (A + 1)) / ((A + B) * (A + B + 1)) * (BetiA2 - BetAj2)

            ' Mean payment in exposure units. For a loss ratio uniform on 0..1 (A = B = 1), with
            ' dis = 0.2 and lis = 0.6, it is 0.16 - 0.08 + 0.16 = 0.24.
            EVidj = BetBj - BetBi + BetBk

            ' Revisión de las desviaciones estándar extremas
            If EVidj < 0.0000000001 Then
                ' A near-zero mean is floored at 1e-10 and given a fixed small variance instead of
                ' a rounding-driven zero or negative result.
                EVidj = 0.0000000001
                SkLjiSi = 1.6000000000000002E-15
            Else
                ' Second moment of the payment less its mean squared; in the uniform example this
                ' is 0.0853 - 0.0576 = 0.0277. Rounding may give a slightly negative value, which
                ' is set to 0.
                SkLjiSi = BetCj - 2 * dis * BetBj + dis * BetBi + (lis - dis) * BetBk - EVidj * EVidj
                If SkLjiSi < 0 Then SkLjiSi = 0
            End If

            ' Converts from loss-ratio units to currency: the mean scales by Pi * Exp and the
            ' variance by its square.
            EVidj = EVidj * Pi * PBruta.Exp
            SkLjiSi = SkLjiSi * (Pi * PBruta.Exp) ^ 2
            ' Ali is the probability that the loss ratio stays at or below the deductible, so
            ' nothing is paid. PP0 is the probability of reaching the limit. The exposure field is
            ' the largest possible payment, Exp * Pi * (lis - dis).
            Ali = Betai(A, B, dis)
            PP0 = 1 - Betai(A, B, lis)
            PNetaInd.Llena(EVidj, SkLjiSi, Math.Sqrt(SkLjiSi), PBruta.Exp * Pi * (lis - dis), Ali, PP0)
        End If
    End Function
    ''' <summary>
    ''' Computes exactly as PNetaInd does for the same inputs; AplicaSeguroIndividualGUPyCesion uses
    ''' it for the ceded output.
    ''' </summary>
    Public Function PCesionInd(ByVal PBruta As modTiposComunes.DIST_PERDIDA, ByVal Seg As modTiposComunes.COND_SEGURO) As modTiposComunes.DIST_PERDIDA

        'updated: 22 de marzo de 2012
        'version anterior de modo ier

        Dim lis, dis, Ali, Delj As Double
        Dim A, B, Ai, Bi, BAj As Double
        Dim EVidj, VarVidj, DES, SkLjiSi, SigmaljsiLjsk2, VarVi, MedLjiSi As Double
        Dim EVXij, SkXij2, VarVij, H, MedXij, SK2Xij As Double
        Dim BetBj, BetBi, BetAj, BetAim, PP0, PP1 As Double
        Dim EVX, SigmaX, LogCoef1, LogCoef2, BetAj1, BetAj2, BetiA1, BetiA2, BetBk, BetCj As Double
        Dim K As Double
        Dim Pi As Double
        Dim Loadij As Double

        ' Caso especial, no hay pérdida
        lis = Seg.Limite / PBruta.Exp
        If lis > 1 Then lis = 1
        dis = Seg.Deducible / 100 * Seg.Asegurable / PBruta.Exp
        If dis > 1 Then dis = 1
        K = 1
        Loadij = Seg.Coaseguro / 100
        Pi = (1 - Loadij) * K
        If lis = 1 And dis = 0 Then

            PCesionInd.Llena(PBruta.EP * Pi, PBruta.Var * Pi * Pi, Math.Sqrt(PBruta.Var) * Pi, PBruta.Exp * Pi, 0, 0)

        Else


            EVX = PBruta.EP / PBruta.Exp
            SigmaX = Math.Sqrt(PBruta.Var) / PBruta.Exp
            Call ObtenerAyB(EVX, SigmaX, A, B)
            ' Caso general ( y también el resto de los residuos )
            '               Obtención de las medidas que definen la variable aleatoria para el
            '               individuo i, de acuerdo con las condiciones especificadas en de
            '               seguro

            LogCoef1 = GAMMLN(A + B) - GAMMLN(A + 1) - GAMMLN(B)
            LogCoef2 = Math.Log(A + B) + LogCoef1 - Math.Log(A + 1)

            BetAj = Betai(A, B, dis)
            If dis > 0 Then
                BetAj1 = BetAj - Math.Exp(LogCoef1 + A * Math.Log(dis) + B * Math.Log(1 - dis))
                If BetAj1 < 0 Then BetAj1 = Betai(A + 1, B, dis)
                BetAj2 = BetAj1 - Math.Exp(LogCoef2 + (A + 1) * Math.Log(dis) + B * Math.Log(1 - dis))
                If BetAj2 < 0 Then BetAj2 = Betai(A + 2, B, dis)
            Else
                BetAj1 = BetAj
                BetAj2 = BetAj1
            End If

            BetAim = Betai(A, B, lis)
            If lis < 1 Then
                BetiA1 = BetAim - Math.Exp(LogCoef1 + A * Math.Log(lis) + B * Math.Log(1 - lis))
                If BetiA1 < 0 Then BetiA1 = Betai(A + 1, B, lis)
                BetiA2 = BetiA1 - Math.Exp(LogCoef2 + (A + 1) * Math.Log(lis) + B * Math.Log(1 - lis))
                If BetiA2 < 0 Then BetiA2 = Betai(A + 2, B, lis)
            Else
                BetiA1 = BetAim
                BetiA2 = BetiA1
            End If
            BetBj = (BetiA1 - BetAj1) * A / (A + B)
            BetBi = dis * (BetAim - BetAj)
            BetBk = (lis - dis) * (1 - BetAim)
            BetCj = (A * (A + 1)) / ((A + B) * (A + B + 1)) * (BetiA2 - BetAj2)

            EVidj = BetBj - BetBi + BetBk

            ' Revisión de las desviaciones estándar extremas
            If EVidj < 0.0000000001 Then
                EVidj = 0.0000000001
                SkLjiSi = 1.6000000000000002E-15
            Else
                SkLjiSi = BetCj - 2 * dis * BetBj + dis * BetBi + (lis - dis) * BetBk - EVidj * EVidj
                If SkLjiSi < 0 Then SkLjiSi = 0
            End If

            EVidj = EVidj * Pi * PBruta.Exp
            SkLjiSi = SkLjiSi * (Pi * PBruta.Exp) ^ 2
            Ali = Betai(A, B, dis)
            PP0 = 1 - Betai(A, B, lis)
            PCesionInd.Llena(EVidj, SkLjiSi, Math.Sqrt(SkLjiSi), PBruta.Exp * Pi * (lis - dis), Ali, PP0)
        End If
    End Function

    ''' <summary>
    ''' Fits beta parameters a and b to a loss ratio that has probability PP0 of being zero, using
    ''' moments conditional on a positive loss. CV2 returns the squared coefficient of variation
    ''' Var/EP^2, EP_Exp returns the mean ratio capped at 0.999, and E_P2 returns the ratio's second
    ''' moment.
    ''' </summary>
    Public Sub ObtenerAyBExcel(ByVal EP As Double, ByVal Var As Double, ByVal Exp As Double, ByVal PP0 As Double, ByRef CV2 As Double, ByRef EP_Exp As Double, ByRef E_P2 As Double, ByRef a As Double, ByRef b As Double)

        'updated: 12 de noviembre de 2007
        'update: 22 de marzo de 2012

        If EP = 0 Or Var = 0 Then
            ' With no mean or no variance, the coefficient is taken as 0.
            CV2 = 0
        Else
            CV2 = (Var / (EP ^ 2))
        End If

        If EP = 0 Then
            EP_Exp = 0
        Else
            EP_Exp = EP / Exp
            If EP_Exp > 0.999 Then EP_Exp = 0.999
        End If
        ' Second moment of the ratio, found from the squared coefficient as (CV2 + 1) * mean^2.
        E_P2 = (CV2 + 1) * EP_Exp ^ 2

        If EP_Exp = 0 Then
            a = 0
        Else
            ' Dividing the mean and second moment by 1 - PP0 and applying the usual beta moment
            ' formulas gives this. Example: EP = 20, Var = 100, Exp = 100 and PP0 = 0 give CV2 =
            ' 0.25, mean 0.2 and E_P2 = 0.05. Then a = (0.04 - 0.01)/(0.05 - 0.04) = 3 and b = 3 *
            ' 0.8 / 0.2 = 12, a beta with mean 3/15 = 0.2.
            a = (EP_Exp ^ 2 - EP_Exp * E_P2) / ((1 - PP0) * E_P2 - EP_Exp ^ 2)
        End If

        ' a = 0 marks a zero mean and sets b to 0 as well, avoiding the division by EP_Exp.
        If a = 0 Then
            b = 0
        Else
            b = (a * (1 - PP0 - EP_Exp)) / EP_Exp
        End If

    End Sub
    ''' <summary>
    ''' Fits a beta to the part of a loss ratio strictly between 0 and 1, after removing probability
    ''' P0 at 0 and P1 at 1. It returns a1 = b1 = 0 when there is no positive mean, when P0 is 1 or
    ''' more, or when no probability remains between 0 and 1. It throws when the mean is below P1,
    ''' which no such mixture can produce.
    ''' </summary>
    Public Sub ObtenerABFicticia(ByVal Esperanza As Double, ByVal Varianza As Double, ByVal Expuesto As Double, _
                           ByVal P0 As Double, ByVal P1 As Double, ByVal DesviacionEstandar As Double, _
                           ByRef a1 As Double, ByRef b1 As Double)
        Dim CV2 As Double
        Dim E_X As Double
        Dim DS As Double = 0.0001
        Dim E2_P As Double
        Dim E_P As Double
        Dim C As Double
        If Expuesto = 0 Or Varianza = 0 Then
            CV2 = 0
        Else
            ' Variance of the loss ratio, Varianza / Expuesto^2, despite the CV2 name.
            CV2 = Varianza / (Expuesto ^ 2.0#)
        End If
        If Esperanza = 0 Or Expuesto = 0 Then
            E_P = 0
        Else
            E_P = Esperanza / Expuesto
        End If
        If Expuesto <= 0 Or Esperanza <= 0 Then
            a1 = 0
            b1 = 0
            Exit Sub
        End If
        If P0 >= 1 Then
            a1 = 0
            b1 = 0
            Exit Sub
        End If
        If E_P < P1 Then
            Throw New Exception("Algo malo en la ficticia")
        End If
        C = (1 - P0 - P1)
        If C <= 0 Then
            a1 = 0
            b1 = 0
            Exit Sub
        End If
        E2_P = CV2 + E_P ^ 2.0#
        ' Conditional mean between the two point masses: the mass at 1 contributes P1 to the mean,
        ' and C shares the rest. With Esperanza 30, Expuesto 100, Varianza 400, P0 0.2 and P1 0, C
        ' = 0.8 and EX_2 = 0.375.
        Dim EX_2 As Double = (E_P - P1) / C
        ' Conditional second moment less the conditional mean squared; in the example this is
        ' (0.04 + 0.09)/0.8 - 0.140625 = 0.021875.
        Dim Var_2 As Double = (E2_P - P1) / C - EX_2 * EX_2
        If Var_2 <= 0 Then
            ' A non-positive variance is replaced by a standard deviation of 0.1 percent of the
            ' mean, so the fit below gets a usable input.
            Var_2 = (0.001 * EX_2) ^ 2
        End If
        ObtenerAyBdeBetaR(EX_2, Math.Sqrt(Var_2), a1, b1)
    End Sub


    ''' <summary>
    ''' Method-of-moments beta fit with no clamping: A = (1 - E)/RR - E, where RR = (Sdv/E)^2, and B
    ''' keeps the mean at E. Unlike ObtenerAyB, a spread too wide for a beta gives A and B of zero
    ''' or below.
    ''' </summary>
    Public Sub ObtenerAyBdeBetaR(ByVal E As Double, ByVal Sdv As Double, ByRef A As Double, ByRef B As Double)
        'updated: 20 de abril de 2005
        'Funcion Para obtener el valor del parametro alfa(A) y beta(B) de una distribucion Beta R
        'y los parametros Esperanza y Desviacion Estandar de la v.a. X
        Dim RR As Double
        'y los parametros de una distribución beta con media, E, y desv.est., Sdv.
        'Resultados en A y B.

        RR = (Sdv / E) ^ 2
        ' Example: E = 0.2 and Sdv = 0.1 give RR = 0.25, A = (1 - 0.2 - 0.05)/0.25 = 3 and B = 3 *
        ' 0.8 / 0.2 = 12.
        A = (1 - E - E * (RR)) / (RR)
        B = A * (1 - E) / E
        'Como puede ser A negativa, sin duda, cuando Sdv/E > 1 o
        '¡acabó la bestia paralizando al precavido!, ver los antecedentes. Lo anterior si es probable
        'para variables de riesgo financiero en las que la V=var es lo importante y las medias son pequeñas,
        'pues si es V/m^2 = 15 que puede ser normal para una sola variable, al dividir entre n variables, esta
        'razón se hace 15/n y por ahí n = 2 da R = Sdv/E > 1.
        'upd 9 de Sep. de 2002.

    End Sub


    ''' <summary>
    ''' Method-of-moments beta fit used by every other routine here, with two guards. Means above
    ''' 0.999 are pulled to 0.999 with RR set to 1 - E. RR is capped at 0.99 * (1/E - 1) so that A
    ''' and B stay positive.
    ''' </summary>
    Public Sub ObtenerAyB(ByVal E As Double, ByVal Sdv As Double, ByRef A As Double, ByRef B As Double)
        'updated: 31 de octubre de 2006
        'update: 22 de marzo de 2012

        Dim RR As Double
        'y los parametros de una distribución beta con media, E, y desv.est., Sdv.
        'Resultados en A y B.
        'si E es mayor de .999 y si se siguen las secuencias de cálculo
        'en el sentido de que A se obtiene de la media y la desv. y B DE A y E;
        'A se vuelve negativa y B positiva ...
        If E > 0.999 Then
            ' E is ByVal, so pulling it to 0.999 affects only this fit. RR becomes 0.001, below
            ' the cap of about 0.001001, giving A = 0.001 and B of about 1e-6.
            E = 0.999
            RR = (1 - E)
        Else
            ' RR is the squared coefficient of variation of the fitted ratio.
            RR = (Sdv / E) ^ 2
        End If

        'caso imposible
        'para Sdv/E > 1/E-1, puede ser razonable poner:
        If RR > (1 / E - 1) Then RR = 0.99 * (1 / E - 1)

        ' Example with the cap: E = 0.2 and Sdv = 0.5 give RR = 6.25, which is above 1/E - 1 = 4,
        ' so RR becomes 3.96. That gives A = (0.8 - 0.792)/3.96, about 0.002, and B about 0.008: a
        ' very spread-out beta with mean 0.2.
        A = (1 - E - E * (RR)) / (RR)
        B = A * (1 - E) / E
        'Como puede ser A negativa, sin duda, cuando Sdv/E > 1 o
        '¡acabó la bestia paralizando al precavido!, ver los antecedentes. Lo anterior si es probable
        'para variables de riesgo financiero en las que la V=var es lo importante y las medias son pequeñas,
        'pues si es V/m^2 = 15 que puede ser normal para una sola variable, al dividir entre n variables, esta
        'razón se hace 15/n y por ahí n = 2 da R = Sdv/E > 1.
        'upd 9 de Sep. de 2002.

    End Sub

End Module
