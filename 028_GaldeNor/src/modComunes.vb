' Evaluates expected losses and premiums for a building portfolio grouped in policies, for each
' enabled hazard and its scenarios. EvalPerdida is the main path. For each scenario it computes
' each building's gross loss and applies building-level cover to get total, retained, ground-up
' and ceded losses. It then sums these per policy, blends their variance and applies policy
' limits, scales the buildings back by the ratio of limited to unlimited loss, and multiplies by
' the scenario frequency to get premiums. For each hazard it calls IniciaPeligro, then
' PreparaPeligro per scenario, then CierraPeligro, and it shares the global arrays G_CARTERA,
' G_CABEZA_POLIZA and G_PERDIDA with the three single-scenario evaluators, which repeat the
' per-policy chain for one hazard and scenario and only update per-building loss fields in
' G_PERDIDA. saveBIN writes each hazard's result, building premiums and maximum positions to a
' binary file per hazard and chunk.
Imports System.IO
Imports GaldeNor.Funciones_Generales
Imports RHMexGlobal
Imports RHMexSigma
Imports RHMexUseful.Funciones_Generales

Imports System.Runtime.Serialization.Formatters.Binary
Imports Serilog

Partial Module modComunes
    Private Tiempo1 As Double
    Private porPeligroAvance As Integer
    Private TiemProme2 As Double
    Public EscribeFuentesTotalesPrimeraVez As Boolean = True
    Public EscribeFuentesTotalesPrimeraVezPerDetalladas As Boolean = True
    Public EscribeFuentesRetenidasPrimeraVez As Boolean = True
    Public EscribeFuentesTotalesPrimeraVezReaseguro As Boolean = True
    Public EscribeFuentesRetenidasPrimeraVezReaseguro As Boolean = True
    Public EscribeFuentesGUPPrimeraVez As Boolean = True
    Public EscribeFuentesCesionPrimeraVez As Boolean = True

    Public excelFields As List(Of ExcelField) = Nothing
    ''' <summary>
    ''' Fills Perdida(k) for every enabled hazard k and adds their premiums into Perdida(0).
    ''' TipoCorrida picks the scenarios: 0 takes chunk pIni of pTot, -1 takes scenario 1 and also
    ''' writes into G_PERDIDA as it goes, and any other value takes only that scenario number.
    ''' Banpeligro must have an entry for every index up to the upper bound of Perdida. The method
    ''' ends by replacing G_PERDIDA with this run's per-building results and writing the results
    ''' file.
    ''' </summary>
    Public Sub EvalPerdida(ByVal Cartera As Carteras_Hidro, ByRef Perdida() As RES_PEL, ByVal TipoCorrida As Integer,
                           ByVal Banpeligro() As Boolean, ByVal pIni As Integer, ByVal pTot As Integer)

        Dim NumPoliza, kEsc, k1, NumPolizas, NumEdif As Integer
        Dim Edif As DATOS_EDIFICIO
        Dim DatPol As CABEZA_POLIZA
        'declaraciones para seguro individual
        Dim PerdidaTotAg, PerdidaRetAg, PerdidaTotAggroundUp, PerdidaTotAgcesion As DIST_PERDIDA
        Dim PerdidaBrutaRub As DIST_RUBRO
        Dim PerdidaBruta, PerdidaTotInd, PerdidaRetInd, Dummy1, Dummy2, MALimPerd, MILimPerd, Dummy3, PerdidaCesionLim As DIST_PERDIDA
        Dim EdifIni, NumEdifCart, numEsc, cuantasEsc, CanPeligros, cantEsc, k As Integer
        Dim CoefVarLambda As Double 'Coeficiente de variación del central de la distribución GAMMA para escenarios max 
        Dim FactorPerLimTotXEv, FactorPerLimRetXEv, FactorPerLimCesionXEv As Double
        Dim TipoPrimasInd(0) As TIPO_PRIMAS
        If TipoCorrida = -1 Then ReDim Preserve G_PERDIDA(G_NUM_EDIFICIOS)
        ' ReDim Preserve keeps the existing entries of G_PERDIDA and makes indices 0 to
        ' G_NUM_EDIFICIOS valid for the writes made when TipoCorrida is -1.
        ReDim Preserve G_PERDIDA(G_NUM_EDIFICIOS)
        Dim PPInd, PPDevengada, PPNodevengada As TIPO_PRIMAS
        Dim maxMAPERD, maxMIPERD, maxMAPERDret, maxMIPERDret As Single
        ' Per-policy running maxima, indexed by policy number 1..G_NUM_POLIZAS. They live for the
        ' whole call, across all hazards and scenarios.
        Dim maxMAPERDPol(G_NUM_POLIZAS), maxMIPERDPol(G_NUM_POLIZAS) As Single
        Dim banescmax, banescmaxRet, banPrimas, banPrimasRetenidas As Boolean
        Dim herr As New CHerramientas
        Dim cadena As String
        Dim EscCon As Integer = 0
        Dim EscEspPerd As Integer = 0
        Dim escMaxAproximado As Single
        Dim tipoPrimas As Integer = 0

        ' Weight given to full correlation when the variance of a sum is blended: 0.2 of the
        ' squared sum of sigmas plus 0.8 of the summed variance.
        CoefVarLambda = 0.2

        ' Index 0 of Perdida is not a hazard; it collects the premium totals of all hazards, so
        ' hazards run from 1 to this upper bound.
        CanPeligros = Perdida.GetUpperBound(0)
        ' Passed to Initialize for every hazard index, enabled or not.
        cantEsc = 1000
        Dim cuantosPeligros As Integer = 0
        Dim contPeligros As Integer = 0
        Dim posMaxPelTot, posMaxPelRet, posMaxEscTot, posMaxEscRet As Integer

        ' Counts the enabled hazards; the count is raised to 1 when none is enabled.
        For k = 1 To CanPeligros
            If Banpeligro(k) Then
                cuantosPeligros += 1
            End If
        Next
        If cuantosPeligros <= 0 Then
            cuantosPeligros = 1
        End If

        ' Starts empty and is grown to one entry per building index 0..G_NUM_EDIFICIOS. It gathers
        ' the per-building losses and premiums of all hazards and becomes G_PERDIDA at the end.
        Dim PerdidaPromDesv(-1) As DATOS_PERDIDA

        '-----------------------------AQUI OCURRE TODAS LAS MANIPULACIONES PARA CALCULAR PÉRDIDAS SIN CONSIDERAR CORRELACIÓNS
        'aqui vamos a calcular la pérdida total y por individuo sin correlación
        ReDim Preserve PerdidaPromDesv(G_NUM_EDIFICIOS)
        For k = 1 To CanPeligros
            ' Called for every hazard index, so a disabled hazard still gets an initialized result
            ' but adds nothing to Perdida(0).
            Perdida(k).Initialize(cantEsc)
            If Banpeligro(k) Then
                ' The building premiums of this hazard alone, saved with it.
                Dim PrimasPeligro(G_NUM_EDIFICIOS) As DATOS_PERDIDA
                contPeligros += 1
                ' Maps hazard index 1 to 6 to its localized name; any other index gets an empty
                ' string.
                Select Case k
                    Case 1
                        cadena = My.Resources.Multilenguaje.Marea
                    Case 2
                        cadena = My.Resources.Multilenguaje.Viento
                    Case 3
                        cadena = My.Resources.Multilenguaje.Tsunami
                    Case 4
                        cadena = My.Resources.Multilenguaje.Granizo
                    Case 5
                        cadena = My.Resources.Multilenguaje.Inundacion
                    Case 6
                        cadena = My.Resources.Multilenguaje.Huracan
                    Case Else
                        cadena = ""
                End Select
                ' Opens the hazard on Perdida(k) before NESC is read from it. CierraPeligro closes
                ' it both when this chunk is skipped and after the scenarios have run.
                IniciaPeligro(k, Perdida(k), TipoCorrida)
                'determinar cuantos escenarios maximos va a haber a nivel peligros
                EscCon += Perdida(k).NESC
                ' Splits scenarios 1..NESC into pTot chunks. pIni is 1-based, hence the -1. A hazard
                ' with few scenarios gives fewer ranges than pTot; the chunks beyond them skip it.
                ' Item1 and Item2 are used as inclusive loop bounds.
                Dim chunked_list As List(Of Tuple(Of Integer, Integer)) = chunksEscenarios(1, Perdida(k).NESC, pTot)
                ' Example of the other modes: TipoCorrida 7 gives numEsc = cuantasEsc = 7, so only
                ' scenario 7 runs; -1 runs only scenario 1.
                If TipoCorrida = 0 Then
                    ' A chunk beyond the ranges of this hazard has none of its scenarios.
                    If pIni > chunked_list.Count Then
                        CierraPeligro(k)
                        Continue For
                    End If
                    ' cuantasEsc holds the last scenario of the chunk, not a count, since the loop
                    ' below runs numEsc To cuantasEsc.
                    numEsc = chunked_list(pIni - 1).Item1
                    cuantasEsc = chunked_list(pIni - 1).Item2
                ElseIf TipoCorrida = -1 Then
                    numEsc = 1
                    cuantasEsc = 1
                Else
                    numEsc = TipoCorrida
                    cuantasEsc = TipoCorrida
                End If

                escMaxAproximado = 0
                Dim MAXesc() As Integer
                ' An empty range, with numEsc above cuantasEsc, runs no scenario, but the hazard
                ' is still closed and saved below.
                For kEsc = numEsc To cuantasEsc
                    ' Called for scenario kEsc before any building loss of that scenario is
                    ' computed.
                    PreparaPeligro(k, kEsc, TipoCorrida)
                    NumPolizas = G_NUM_POLIZAS
                    ' Policies run 1..G_NUM_POLIZAS, and each one owns a contiguous block of
                    ' buildings in G_CARTERA.
                    For NumPoliza = 1 To NumPolizas
                        DatPol = G_CABEZA_POLIZA(NumPoliza)

                        EdifIni = DatPol.EdificioInicial
                        NumEdif = DatPol.NumEdificios

                        ' The four policy aggregates restart for each policy and scenario, so they
                        ' sum only this policy's buildings.
                        PerdidaTotAg.Initialize()
                        PerdidaRetAg.Initialize()
                        PerdidaTotAggroundUp.Initialize()
                        PerdidaTotAgcesion.Initialize()

                        ' Resized to the policy's building count and indexed 1..NumEdificios by
                        ' position inside the policy. Every entry used is overwritten below before
                        ' it is read.
                        ReDim Preserve TipoPrimasInd(DatPol.NumEdificios)

                        For k1 = 1 To NumEdif
                            ' A cancel request leaves at once: the current hazard is not closed,
                            ' no file is saved and G_PERDIDA is not replaced.
                            If BanderaPararProceso Then
                                Funciones_Generales.cancelarEvaluacion()
                                Exit Sub
                            End If
                            ' Portfolio index of the building; for example, EdificioInicial 5 and
                            ' k1 = 3 give building 7.
                            NumEdifCart = EdifIni + k1 - 1
                            Edif = G_CARTERA(NumEdifCart)
                            'calculo de la pérdida bruta por edificio
                            ReDim Preserve PerdidaBrutaRub.rubro(4)
                            For kRub = 1 To 4
                                PerdidaBrutaRub.rubro(kRub).Initialize()
                            Next
                            'calculando la perdida bruta por edificio
                            CalPerBruta(k, Edif, kEsc, PerdidaBrutaRub, PerdidaBruta, DatPol.Tipo)

                            ' Produces per-building total, retained, ground-up (Dummy1) and ceded
                            ' (Dummy2) losses before any policy-level limit.
                            AplicaSeguroIndividualGUPyCesion(PerdidaBrutaRub, PerdidaBruta, DatPol.Tipo, Edif, PerdidaTotInd, PerdidaRetInd, Dummy1, Dummy2)

                            PerdidaTotAg.Agrega(PerdidaTotInd)
                            PerdidaRetAg.Agrega(PerdidaRetInd)
                            PerdidaTotAggroundUp.Agrega(Dummy1)
                            PerdidaTotAgcesion.Agrega(Dummy2)

                            'para extraer las primas brutas por individuo
                            TipoPrimasInd(k1).Total = PerdidaTotInd.EP
                            TipoPrimasInd(k1).Retenida = PerdidaRetInd.EP
                            TipoPrimasInd(k1).GroundUp = Dummy1.EP
                            TipoPrimasInd(k1).Cesion = Dummy2.EP

                        Next k1

                        '-------------------------------aplicando Deducibles, coasegurops y reaseguro
                        'Facultativos de la POLIZA a la perdida AGREGADA a NIVEL localidad
                        PerdidaTotAg.Var = (1 - CoefVarLambda) * PerdidaTotAg.Var + CoefVarLambda * PerdidaTotAg.SumaSigma ^ 2
                        PerdidaRetAg.Var = (1 - CoefVarLambda) * PerdidaRetAg.Var + CoefVarLambda * PerdidaRetAg.SumaSigma ^ 2
                        PerdidaTotAggroundUp.Var = (1 - CoefVarLambda) * PerdidaTotAggroundUp.Var + CoefVarLambda * PerdidaTotAggroundUp.SumaSigma ^ 2
                        PerdidaTotAgcesion.Var = (1 - CoefVarLambda) * PerdidaTotAgcesion.Var + CoefVarLambda * PerdidaTotAgcesion.SumaSigma ^ 2

                        ' Limits act on the policy aggregate, not on single buildings. The results
                        ' arrive in MALimPerd (total), MILimPerd (retained) and PerdidaCesionLim (ceded);
                        ' the ground-up loss takes no policy limit.
                        AplicaLimitePolizaGUPyCesion(DatPol.Tipo, PerdidaTotAg, PerdidaRetAg, MALimPerd, MILimPerd, DatPol, PerdidaTotAggroundUp, Dummy3, PerdidaTotAgcesion, PerdidaCesionLim)

                        ' maxMAPERDPol starts at 0 for each policy and is never reset between
                        ' scenarios or hazards. The flag is True only when this policy beats its
                        ' own earlier losses in the run. Ties keep the earlier one, and zero
                        ' losses never set it. maxMAPERD keeps the largest of every policy, with
                        ' its hazard and scenario.
                        If MALimPerd.EP > maxMAPERDPol(NumPoliza) Then
                            banescmax = True
                            maxMAPERDPol(NumPoliza) = MALimPerd.EP
                            If MALimPerd.EP > maxMAPERD Then
                                maxMAPERD = MALimPerd.EP
                                posMaxPelTot = k
                                posMaxEscTot = kEsc
                            End If
                        Else
                            banescmax = False
                        End If

                        If MILimPerd.EP > maxMIPERDPol(NumPoliza) Then
                            banescmaxRet = True
                            maxMIPERDPol(NumPoliza) = MILimPerd.EP
                            If MILimPerd.EP > maxMIPERD Then
                                maxMIPERD = MILimPerd.EP
                                posMaxPelRet = k
                                posMaxEscRet = kEsc
                            End If
                        Else
                            banescmaxRet = False
                        End If

                        'ya con las perdidas limite (despues de los seguros facultativos )
                        If PerdidaRetAg.EP = 0 Then
                            ' With nothing retained, both factors stay 1, so the scaling below
                            ' leaves the building values unchanged.
                            FactorPerLimRetXEv = 1
                            FactorPerLimCesionXEv = 1
                        Else
                            ' Share of the retained loss left after the policy limit: an aggregate
                            ' of 200 limited to 150 gives 0.75, and each building's retained value
                            ' is then multiplied by 0.75.
                            FactorPerLimRetXEv = MILimPerd.EP / PerdidaRetAg.EP
                            ' Nothing ceded by the buildings keeps factor 1, so their ceded premium stays 0.
                            If PerdidaTotAgcesion.EP = 0 Then FactorPerLimCesionXEv = 1 Else FactorPerLimCesionXEv = PerdidaCesionLim.EP / PerdidaTotAgcesion.EP
                        End If

                        ' Same ratio for the total loss, set to 1 when the policy has no total
                        ' loss so nothing is divided by zero.
                        If PerdidaTotAg.EP = 0 Then
                            FactorPerLimTotXEv = 1
                        Else
                            FactorPerLimTotXEv = MALimPerd.EP / PerdidaTotAg.EP
                        End If

                        ' Second pass over the same buildings. The factors and maximum flags need
                        ' the full policy aggregate, so they are known only after the first loop.
                        For k1 = 1 To DatPol.NumEdificios
                            NumEdifCart = EdifIni + k1 - 1

                            ' Records the unscaled building values only when the policy has just
                            ' set its own new maximum.
                            If banescmax Then
                                If TipoCorrida = -1 Then G_PERDIDA(NumEdifCart).PerdidasInd.Total = TipoPrimasInd(k1).Total
                                PerdidaPromDesv(NumEdifCart).PerdidasInd.Total = TipoPrimasInd(k1).Total
                            End If
                            If banescmaxRet Then
                                If TipoCorrida = -1 Then G_PERDIDA(NumEdifCart).PerdidasInd.Retenida = TipoPrimasInd(k1).Retenida
                                PerdidaPromDesv(NumEdifCart).PerdidasInd.Retenida = TipoPrimasInd(k1).Retenida
                            End If
                            'si la poliza es reaseguro se deberá calcular la prima individual
                            If (DatPol.Tipo > 1) Then
                                TipoPrimasInd(k1).Retenida = TipoPrimasInd(k1).Retenida * FactorPerLimRetXEv
                                TipoPrimasInd(k1).Total = TipoPrimasInd(k1).Total * FactorPerLimTotXEv
                                TipoPrimasInd(k1).Cesion = TipoPrimasInd(k1).Cesion * FactorPerLimCesionXEv
                            End If
                            ' Pure premium of the building for this scenario: the expected loss
                            ' times the scenario frequency, for example 1000 × 0.002 = 2. Adding
                            ' it over the scenarios builds the annual premium.
                            PPInd.Total = TipoPrimasInd(k1).Total * Perdida(k).Frec(kEsc)
                            PPInd.Retenida = TipoPrimasInd(k1).Retenida * Perdida(k).Frec(kEsc)
                            PPInd.GroundUp = TipoPrimasInd(k1).GroundUp * Perdida(k).Frec(kEsc)
                            PPInd.Cesion = TipoPrimasInd(k1).Cesion * Perdida(k).Frec(kEsc)

                            ' Each premium is added to two running sums, PrimaInd and
                            ' PrimaIndPeltodos, both in the run's array and in this hazard's own
                            ' array. With TipoCorrida -1 it is also added into G_PERDIDA.
                            If TipoCorrida = -1 Then G_PERDIDA(NumEdifCart).PrimaInd.AgregaPrima(PPInd)
                            PerdidaPromDesv(NumEdifCart).PrimaInd.AgregaPrima(PPInd)
                            If TipoCorrida = -1 Then G_PERDIDA(NumEdifCart).PrimaIndPeltodos.AgregaPrima(PPInd)
                            PerdidaPromDesv(NumEdifCart).PrimaIndPeltodos.AgregaPrima(PPInd)
                            PrimasPeligro(NumEdifCart).PrimaInd.AgregaPrima(PPInd)
                            PrimasPeligro(NumEdifCart).PrimaIndPeltodos.AgregaPrima(PPInd)

                            ' Hazard total of the premium over all buildings, policies and
                            ' scenarios of this run.
                            Perdida(k).PPAnual.AgregaPrima(PPInd)

                            ' Earned and unearned parts use each building's own factors, and only
                            ' Total and Retenida are assigned for them. With FactorDevengado 0.25,
                            ' a premium of 2 gives 0.5.
                            PPDevengada.Total = PPInd.Total * G_CARTERA(NumEdifCart).FactorDevengado
                            PPDevengada.Retenida = PPInd.Retenida * G_CARTERA(NumEdifCart).FactorDevengado
                            Perdida(k).PPDevengada.AgregaPrima(PPDevengada)

                            PPNodevengada.Total = PPInd.Total * G_CARTERA(NumEdifCart).FactorNoDevengado
                            PPNodevengada.Retenida = PPInd.Retenida * G_CARTERA(NumEdifCart).FactorNoDevengado
                            Perdida(k).PPNodevengada.AgregaPrima(PPNodevengada)

                        Next k1

                        ' Scenario results sum the limited total, retained and ceded losses of
                        ' every policy; the ground-up sum uses the unlimited aggregate.
                        Perdida(k).EsceTotal(kEsc).Agrega(MALimPerd)

                        Perdida(k).EsceRetenido(kEsc).Agrega(MILimPerd)
                        Perdida(k).EsceGUP(kEsc).Agrega(PerdidaTotAggroundUp)
                        Perdida(k).EsceCesion(kEsc).Agrega(PerdidaCesionLim)

                    Next NumPoliza 'NumPoliza

                    ' After all policies, the scenario sum gets the same 0.8/0.2 variance blend at
                    ' portfolio level.
                    Perdida(k).EsceTotal(kEsc).Var = (1 - CoefVarLambda) * Perdida(k).EsceTotal(kEsc).Var +
                        CoefVarLambda * Perdida(k).EsceTotal(kEsc).SumaSigma ^ 2
                    Perdida(k).EsceRetenido(kEsc).Var = (1 - CoefVarLambda) * Perdida(k).EsceRetenido(kEsc).Var +
                        CoefVarLambda * Perdida(k).EsceRetenido(kEsc).SumaSigma ^ 2
                    Perdida(k).EsceGUP(kEsc).Var = (1 - CoefVarLambda) * Perdida(k).EsceGUP(kEsc).Var +
                        CoefVarLambda * Perdida(k).EsceGUP(kEsc).SumaSigma ^ 2
                    Perdida(k).EsceCesion(kEsc).Var = (1 - CoefVarLambda) * Perdida(k).EsceCesion(kEsc).Var +
                        CoefVarLambda * Perdida(k).EsceCesion(kEsc).SumaSigma ^ 2
                Next kEsc

                EscEspPerd += cuantasEsc

                ' Closes the hazard opened by IniciaPeligro once all its scenarios are done.
                CierraPeligro(k)

                ' Order is hazard and scenario of the total maximum, then hazard and scenario of
                ' the retained maximum. The positions carry over between hazards, so they belong
                ' to the largest policy loss found so far in the whole call, and they stay 0 if no
                ' policy has had a loss above 0.
                MAXesc = New Integer() {posMaxPelTot, posMaxEscTot, posMaxPelRet, posMaxEscRet}
                ' para grabar la  información de la cartera
                ' The file takes this hazard's premiums, with the building losses of each
                ' policy's largest scenario found so far.
                For j As Integer = 0 To G_NUM_EDIFICIOS
                    PrimasPeligro(j).PerdidasInd = PerdidaPromDesv(j).PerdidasInd
                Next
                ' One file per hazard and chunk, holding this hazard's result, its building
                ' premiums and the four maximum positions.
                saveBIN(k, pIni, Perdida(k), PrimasPeligro, MAXesc)
                'agregando la información que nos interesa del peligro k
                Perdida(0).PPAnual.Total += Perdida(k).PPAnual.Total
                Perdida(0).PPDevengada.Total += Perdida(k).PPDevengada.Total
                Perdida(0).PPNodevengada.Total += Perdida(k).PPNodevengada.Total

                Perdida(0).PPAnual.Retenida += Perdida(k).PPAnual.Retenida
                Perdida(0).PPDevengada.Retenida += Perdida(k).PPDevengada.Retenida
                Perdida(0).PPNodevengada.Retenida += Perdida(k).PPNodevengada.Retenida

            End If
        Next k

        ' G_PERDIDA now refers to this call's per-building array, with the premiums of all enabled
        ' hazards and the losses at each policy's maximum.
        G_PERDIDA = PerdidaPromDesv

        ' The -1 run writes a per-location scenario file, and every other run writes the
        ' per-location premium totals. Both paths are built from the results folder and a
        ' localized name with the .res extension, and stored in slot 0 of
        ' Cartera.ArchPrimasIndivPeligro.
        If TipoCorrida = -1 Then ' situación donde se desea evaluar los datos por ubiación no por tipo de siniestro
            'estas son curvas agregadas

            Cartera.ArchPrimasIndivPeligro(0) = Path.Combine(Program._analysis.ResultsPath, My.Resources.Multilenguaje.ResultadosXUbicacion & ".res")

            EscribeArchivoPEEscenarioUbicacion(Cartera.ArchPrimasIndivPeligro(0))
        Else
            Cartera.ArchPrimasIndivPeligro(0) = Path.Combine(Program._analysis.ResultsPath, My.Resources.Multilenguaje.ResultadosPorUbicacion & ".res")
            EscribeArchivoPrimasTotalesOrg(Cartera.ArchPrimasIndivPeligro(0))

        End If


    End Sub

    ''' <summary>
    ''' Reruns scenario kEsc of hazard kPel through the same per-building and per-policy chain as
    ''' EvalPerdida. It records building losses in G_PERDIDA for the policies that set a new
    ''' maximum. The hazard is opened on a fresh local result, while the frequencies are still read
    ''' from Perdida(kPel).
    ''' </summary>
    Public Sub EvalPerdidaEscMAX(ByVal kPel As Integer, ByVal kEsc As Integer, ByVal Cartera As Carteras_Hidro, ByRef Perdida() As RES_PEL, ByVal TipoCorrida As Integer,
                           ByVal Banpeligro() As Boolean, ByVal pIni As Integer, ByVal pTot As Integer)

        Dim NumPoliza, kEscen, k1, NumPolizas, NumEdif As Integer
        Dim Edif As DATOS_EDIFICIO
        Dim DatPol As CABEZA_POLIZA
        'declaraciones para seguro individual
        Dim PerdidaTotAg, PerdidaRetAg, PerdidaTotAggroundUp, PerdidaTotAgcesion As DIST_PERDIDA
        Dim PerdidaBrutaRub As DIST_RUBRO
        Dim PerdidaBruta, PerdidaTotInd, PerdidaRetInd, PerdidaGroundUp, PerdidaCesion, MALimPerd, MILimPerd, Dummy7, Dummy8 As DIST_PERDIDA
        Dim EdifIni, NumEdifCart, numEsc1, numEsc2, CanPeligros, cantEsc As Integer
        Dim CoefVarLambda As Double 'Coeficiente de variación del central de la distribución GAMMA para escenarios max 
        Dim FactorPerLimTotXEv, FactorPerLimRetXEv, FactorPerLimXEvcesion As Double
        Dim TipoPrimasInd(0) As TIPO_PRIMAS
        Dim PPInd, PPDevengada, PPNodevengada As TIPO_PRIMAS
        Dim maxMAPERD, maxMIPERD, maxMAPERDret, maxMIPERDret As Single
        Dim banescmax, banescmaxRet, banescmaxGUP, banescmaxCesion As Boolean
        Dim herr As New CHerramientas
        Dim cadena As String
        Dim cuantosPeligros As Integer = 0

        CoefVarLambda = 0.2

        CanPeligros = Perdida.GetUpperBound(0)

        cantEsc = 1000
        ' With vEscenarios 1 the outer loop runs once, and numEsc1 and numEsc2 both equal kEsc, so
        ' the scenario loop also runs once.
        Const vEscenarios As Integer = 1

        '-----------------------------AQUI OCURRE TODAS LAS MANIPULACIONES PARA CALCULAR PÉRDIDAS SIN CONSIDERAR CORRELACIÓNS
        'aqui vamos a calcular la pérdida total y por individuo sin correlación
        For k2 As Integer = 1 To vEscenarios
            If Banpeligro(kPel) Then
                ' The peril starts on a result of its own, so what Perdida(kPel) holds stays.
                Dim PelEsc As RES_PEL
                PelEsc.Initialize(cantEsc)
                IniciaPeligro(kPel, PelEsc, TipoCorrida)
                numEsc1 = kEsc
                numEsc2 = kEsc

                For kEscen = numEsc1 To numEsc2

                    PreparaPeligro(kPel, kEscen, TipoCorrida)

                    NumPolizas = G_NUM_POLIZAS
                    For NumPoliza = 1 To NumPolizas
                        DatPol = G_CABEZA_POLIZA(NumPoliza)

                        EdifIni = DatPol.EdificioInicial
                        NumEdif = DatPol.NumEdificios
                        'para el Seg. Ind.

                        PerdidaTotAg.Initialize()
                        PerdidaRetAg.Initialize()
                        PerdidaTotAggroundUp.Initialize()
                        PerdidaTotAgcesion.Initialize()

                        ReDim Preserve TipoPrimasInd(DatPol.NumEdificios)
                        For k1 = 1 To NumEdif
                            NumEdifCart = EdifIni + k1 - 1
                            Edif = G_CARTERA(NumEdifCart)
                            'calculo de la pérdida bruta por edificio
                            ReDim Preserve PerdidaBrutaRub.rubro(4)
                            For kRub = 1 To 4
                                PerdidaBrutaRub.rubro(kRub).Initialize()
                            Next

                            'calculando la perdida bruta por edificio
                            CalPerBruta(kPel, Edif, kEscen, PerdidaBrutaRub, PerdidaBruta, DatPol.Tipo)

                            AplicaSeguroIndividualGUPyCesion(PerdidaBrutaRub, PerdidaBruta, DatPol.Tipo, Edif, PerdidaTotInd, PerdidaRetInd, PerdidaGroundUp, PerdidaCesion)

                            PerdidaTotAg.Agrega(PerdidaTotInd)
                            PerdidaRetAg.Agrega(PerdidaRetInd)

                            PerdidaTotAggroundUp.Agrega(PerdidaGroundUp)
                            PerdidaTotAgcesion.Agrega(PerdidaCesion)

                            'extraer las primas brutas por individuo
                            TipoPrimasInd(k1).Total = PerdidaTotInd.EP
                            TipoPrimasInd(k1).Retenida = PerdidaRetInd.EP
                            TipoPrimasInd(k1).GroundUp = PerdidaGroundUp.EP
                            TipoPrimasInd(k1).Cesion = PerdidaCesion.EP

                        Next k1

                        '-------------------------------aplicando Deducibles, coasegurops y reaseguro
                        'Facultativos de la POLIZA a la perdida AGREGADA a NIVEL localidad
                        PerdidaTotAg.Var = (1 - CoefVarLambda) * PerdidaTotAg.Var + CoefVarLambda * PerdidaTotAg.SumaSigma ^ 2
                        PerdidaRetAg.Var = (1 - CoefVarLambda) * PerdidaRetAg.Var + CoefVarLambda * PerdidaRetAg.SumaSigma ^ 2
                        PerdidaTotAgcesion.Var = (1 - CoefVarLambda) * PerdidaTotAgcesion.Var + CoefVarLambda * PerdidaTotAgcesion.SumaSigma ^ 2

                        ' Dummy7 receives the limited ground-up loss and Dummy8 the limited ceded
                        ' loss, in the same argument slots as in EvalPerdida.
                        AplicaLimitePolizaGUPyCesion(DatPol.Tipo, PerdidaTotAg, PerdidaRetAg, MALimPerd, MILimPerd, DatPol, PerdidaTotAggroundUp, Dummy7, PerdidaTotAgcesion, Dummy8)

                        ' The maxima start at 0 for this call and are shared by all policies, so a
                        ' flag is True when this policy's limited loss beats every earlier policy
                        ' in the call.
                        If MALimPerd.EP > maxMAPERD Then
                            banescmax = True
                            maxMAPERD = MALimPerd.EP
                        Else
                            banescmax = False
                        End If
                        If MILimPerd.EP > maxMIPERD Then
                            banescmaxRet = True
                            maxMIPERD = MILimPerd.EP
                        Else
                            banescmaxRet = False
                        End If
                        ' The ground-up and ceded flags are only ever set to True, so once set
                        ' they stay True for every later policy of the call.
                        If Dummy7.EP > maxMAPERDret Then
                            banescmaxGUP = True
                            maxMAPERDret = Dummy7.EP
                        End If

                        If Dummy8.EP > maxMIPERDret Then
                            banescmaxCesion = True
                            maxMIPERDret = Dummy8.EP
                        End If

                        'ya con las perdidas limite (despues de los seguros facultativos )
                        If PerdidaRetAg.EP = 0 Then
                            FactorPerLimRetXEv = 1
                            FactorPerLimXEvcesion = 1
                        Else
                            FactorPerLimRetXEv = MILimPerd.EP / PerdidaRetAg.EP
                            FactorPerLimXEvcesion = Dummy8.EP / PerdidaTotAgcesion.EP
                        End If

                        If PerdidaTotAg.EP = 0 Then
                            FactorPerLimTotXEv = 1
                        Else
                            FactorPerLimTotXEv = MALimPerd.EP / PerdidaTotAg.EP
                        End If

                        ' Same two-pass order as EvalPerdida: the flags and factors need the whole
                        ' policy before any building is written.
                        For k1 = 1 To DatPol.NumEdificios
                            NumEdifCart = EdifIni + k1 - 1

                            ' These writes go to the building's number in the portfolio, NumEdifCart.
                            If banescmax Then G_PERDIDA(NumEdifCart).PerdidasInd.Total = TipoPrimasInd(k1).Total
                            If banescmaxRet Then G_PERDIDA(NumEdifCart).PerdidasInd.Retenida = TipoPrimasInd(k1).Retenida
                            If banescmaxGUP Then G_PERDIDA(NumEdifCart).PerdidasInd.GroundUp = TipoPrimasInd(k1).GroundUp
                            If banescmaxCesion Then G_PERDIDA(NumEdifCart).PerdidasInd.Cesion = TipoPrimasInd(k1).Cesion
                            'si la poliza es reaseguro se deberá calcular la prima individual
                            If (DatPol.Tipo > 1) Then

                                TipoPrimasInd(k1).Retenida = TipoPrimasInd(k1).Retenida * FactorPerLimRetXEv
                                TipoPrimasInd(k1).Total = TipoPrimasInd(k1).Total * FactorPerLimTotXEv
                                TipoPrimasInd(k1).Cesion = TipoPrimasInd(k1).Retenida * FactorPerLimXEvcesion
                            End If
                            PPInd.Total = TipoPrimasInd(k1).Total * Perdida(kPel).Frec(kEscen)
                            PPInd.Retenida = TipoPrimasInd(k1).Retenida * Perdida(kPel).Frec(kEscen)
                            PPInd.GroundUp = TipoPrimasInd(k1).GroundUp * Perdida(kPel).Frec(kEscen)
                            PPInd.Cesion = TipoPrimasInd(k1).Cesion * Perdida(kPel).Frec(kEscen)

                        Next k1
                    Next NumPoliza 'NumPoliza

                Next kEscen

                ' Closes the hazard opened above. With Banpeligro(kPel) False, nothing is opened
                ' or changed.
                CierraPeligro(kPel)
            End If

        Next k2

    End Sub
    ''' <summary>
    ''' Like EvalPerdidaEscMAX for one scenario, but it opens the hazard on Perdida(kPel) itself. It
    ''' records only the total building loss, for the policies whose limited total beats every
    ''' earlier policy in the call.
    ''' </summary>
    Public Sub EvalPerdidaEscEspecificoTot(ByVal kPel As Integer, ByVal kEsc As Integer, ByVal Cartera As Carteras_Hidro, ByRef Perdida() As RES_PEL, ByVal TipoCorrida As Integer,
                          ByVal Banpeligro() As Boolean, ByVal pIni As Integer, ByVal pTot As Integer)

        Dim NumPoliza, kEscen, k1, NumPolizas, NumEdif As Integer
        Dim Edif As DATOS_EDIFICIO
        Dim DatPol As CABEZA_POLIZA
        'declaraciones para seguro individual
        Dim PerdidaTotAg, PerdidaRetAg, PerdidaTotAggroundUp, PerdidaTotAgcesion As DIST_PERDIDA
        Dim PerdidaBrutaRub As DIST_RUBRO
        Dim PerdidaBruta, PerdidaTotInd, PerdidaRetInd, PerdidaGroundUp, PerdidaCesion, MALimPerd, MILimPerd, Dummy7, Dummy8 As DIST_PERDIDA
        Dim EdifIni, NumEdifCart, numEsc1, numEsc2, CanPeligros, cantEsc As Integer
        Dim CoefVarLambda As Double 'Coeficiente de variación del central de la distribución GAMMA para escenarios max 
        Dim FactorPerLimTotXEv, FactorPerLimRetXEv, FactorPerLimXEvcesion As Double
        Dim TipoPrimasInd(0) As TIPO_PRIMAS
        Dim PPInd, PPDevengada, PPNodevengada As TIPO_PRIMAS
        Dim maxMAPERD, maxMIPERD, maxMAPERDret, maxMIPERDret As Single
        Dim banescmax, banPrimas, banPrimasRetenidas, baninvalid As Boolean
        Dim herr As New CHerramientas
        Dim cadena As String
        Dim cuantosPeligros As Integer = 0

        CoefVarLambda = 0.2

        CanPeligros = Perdida.GetUpperBound(0)

        cantEsc = 1000
        Const vEscenarios As Integer = 1

        '-----------------------------AQUI OCURRE TODAS LAS MANIPULACIONES PARA CALCULAR PÉRDIDAS SIN CONSIDERAR CORRELACIÓNS
        'aqui vamos a calcular la pérdida total y por individuo sin correlación
        For k2 As Integer = 1 To vEscenarios
            If Banpeligro(kPel) Then
                IniciaPeligro(kPel, Perdida(kPel), TipoCorrida)
                numEsc1 = kEsc
                numEsc2 = kEsc

                For kEscen = numEsc1 To numEsc2

                    PreparaPeligro(kPel, kEscen, TipoCorrida)

                    NumPolizas = G_NUM_POLIZAS
                    For NumPoliza = 1 To NumPolizas
                        DatPol = G_CABEZA_POLIZA(NumPoliza)

                        EdifIni = DatPol.EdificioInicial
                        NumEdif = DatPol.NumEdificios
                        'para el Seg. Ind.

                        PerdidaTotAg.Initialize()
                        PerdidaRetAg.Initialize()
                        PerdidaTotAggroundUp.Initialize()
                        PerdidaTotAgcesion.Initialize()

                        ReDim Preserve TipoPrimasInd(DatPol.NumEdificios)
                        For k1 = 1 To NumEdif
                            NumEdifCart = EdifIni + k1 - 1
                            Edif = G_CARTERA(NumEdifCart)
                            'calculo de la pérdida bruta por edificio
                            ReDim Preserve PerdidaBrutaRub.rubro(4)
                            For kRub = 1 To 4
                                PerdidaBrutaRub.rubro(kRub).Initialize()
                            Next

                            'calculando la perdida bruta por edificio
                            CalPerBruta(kPel, Edif, kEscen, PerdidaBrutaRub, PerdidaBruta, DatPol.Tipo)

                            AplicaSeguroIndividualGUPyCesion(PerdidaBrutaRub, PerdidaBruta, DatPol.Tipo, Edif, PerdidaTotInd, PerdidaRetInd, PerdidaGroundUp, PerdidaCesion)

                            PerdidaTotAg.Agrega(PerdidaTotInd)
                            PerdidaRetAg.Agrega(PerdidaRetInd)

                            PerdidaTotAggroundUp.Agrega(PerdidaGroundUp)
                            PerdidaTotAgcesion.Agrega(PerdidaCesion)

                            'extraer las primas brutas por individuo
                            TipoPrimasInd(k1).Total = PerdidaTotInd.EP
                            TipoPrimasInd(k1).Retenida = PerdidaRetInd.EP
                            TipoPrimasInd(k1).GroundUp = PerdidaGroundUp.EP
                            TipoPrimasInd(k1).Cesion = PerdidaCesion.EP

                        Next k1

                        '-------------------------------aplicando Deducibles, coasegurops y reaseguro
                        'Facultativos de la POLIZA a la perdida AGREGADA a NIVEL localidad
                        PerdidaTotAg.Var = (1 - CoefVarLambda) * PerdidaTotAg.Var + CoefVarLambda * PerdidaTotAg.SumaSigma ^ 2
                        PerdidaRetAg.Var = (1 - CoefVarLambda) * PerdidaRetAg.Var + CoefVarLambda * PerdidaRetAg.SumaSigma ^ 2
                        PerdidaTotAgcesion.Var = (1 - CoefVarLambda) * PerdidaTotAgcesion.Var + CoefVarLambda * PerdidaTotAgcesion.SumaSigma ^ 2

                        AplicaLimitePolizaGUPyCesion(DatPol.Tipo, PerdidaTotAg, PerdidaRetAg, MALimPerd, MILimPerd, DatPol, PerdidaTotAggroundUp, Dummy7, PerdidaTotAgcesion, Dummy8)

                        ' Only the total maximum is tracked. The limited retained and ceded losses
                        ' feed only the scaling factors below.
                        If MALimPerd.EP > maxMAPERD Then
                            banescmax = True
                            maxMAPERD = MALimPerd.EP
                        Else
                            banescmax = False
                        End If

                        If PerdidaRetAg.EP = 0 Then
                            FactorPerLimRetXEv = 1
                            FactorPerLimXEvcesion = 1
                        Else
                            FactorPerLimRetXEv = MILimPerd.EP / PerdidaRetAg.EP
                            FactorPerLimXEvcesion = Dummy8.EP / PerdidaTotAgcesion.EP
                        End If

                        If PerdidaTotAg.EP = 0 Then
                            FactorPerLimTotXEv = 1
                        Else
                            FactorPerLimTotXEv = MALimPerd.EP / PerdidaTotAg.EP
                        End If

                        For k1 = 1 To DatPol.NumEdificios
                            NumEdifCart = EdifIni + k1 - 1

                            ' Overwrites the building's total loss in G_PERDIDA whenever its
                            ' policy sets the new maximum, whatever value was stored there.
                            If banescmax Then G_PERDIDA(NumEdifCart).PerdidasInd.Total = TipoPrimasInd(k1).Total
                            'si la poliza es reaseguro se deberá calcular la prima individual
                            If (DatPol.Tipo > 1) Then
                                TipoPrimasInd(k1).Retenida = TipoPrimasInd(k1).Retenida * FactorPerLimRetXEv
                                TipoPrimasInd(k1).Total = TipoPrimasInd(k1).Total * FactorPerLimTotXEv
                                TipoPrimasInd(k1).Cesion = TipoPrimasInd(k1).Retenida * FactorPerLimXEvcesion
                            End If
                            PPInd.Total = TipoPrimasInd(k1).Total * Perdida(kPel).Frec(kEscen)
                            PPInd.Retenida = TipoPrimasInd(k1).Retenida * Perdida(kPel).Frec(kEscen)
                            PPInd.GroundUp = TipoPrimasInd(k1).GroundUp * Perdida(kPel).Frec(kEscen)
                            PPInd.Cesion = TipoPrimasInd(k1).Cesion * Perdida(kPel).Frec(kEscen)

                        Next k1
                    Next NumPoliza 'NumPoliza

                Next kEscen

                CierraPeligro(kPel)
            End If


        Next k2

    End Sub

    ''' <summary>
    ''' Runs one scenario of one hazard like the other single-scenario evaluators, but only raises
    ''' the retained building losses in G_PERDIDA; it computes no premiums.
    ''' </summary>
    Public Sub EvalPerdidaEscEspecificoRet(ByVal kPel As Integer, ByVal kEsc As Integer, ByVal Cartera As Carteras_Hidro, ByRef Perdida() As RES_PEL, ByVal TipoCorrida As Integer,
                         ByVal Banpeligro() As Boolean, ByVal pIni As Integer, ByVal pTot As Integer)

        Dim NumPoliza, kEscen, k1, NumPolizas, NumEdif As Integer
        Dim Edif As DATOS_EDIFICIO
        Dim DatPol As CABEZA_POLIZA
        'declaraciones para seguro individual
        Dim PerdidaTotAg, PerdidaRetAg, PerdidaTotAggroundUp, PerdidaTotAgcesion As DIST_PERDIDA
        Dim PerdidaBrutaRub As DIST_RUBRO
        Dim PerdidaBruta, PerdidaTotInd, PerdidaRetInd, PerdidaGroundUp, PerdidaCesion, MALimPerd, MILimPerd, Dummy7, Dummy8 As DIST_PERDIDA
        Dim EdifIni, NumEdifCart, numEsc1, numEsc2, CanPeligros, cantEsc As Integer
        Dim CoefVarLambda As Double 'Coeficiente de variación del central de la distribución GAMMA para escenarios max 
        Dim FactorPerLimTotXEv, FactorPerLimRetXEv, FactorPerLimXEvcesion As Double
        Dim TipoPrimasInd(0) As TIPO_PRIMAS
        Dim maxMAPERD, maxMIPERD, maxMAPERDret, maxMIPERDret As Single
        Dim banescmax, banescmaxRet, banescmaxGUP, banescmaxCesion As Boolean
        Dim herr As New CHerramientas
        Dim cadena As String
        Dim cuantosPeligros As Integer = 0

        CoefVarLambda = 0.2

        CanPeligros = Perdida.GetUpperBound(0)

        cantEsc = 1000
        Const vEscenarios As Integer = 1

        '-----------------------------AQUI OCURRE TODAS LAS MANIPULACIONES PARA CALCULAR PÉRDIDAS SIN CONSIDERAR CORRELACIÓNS
        'aqui vamos a calcular la pérdida total y por individuo sin correlación
        For k2 As Integer = 1 To vEscenarios
            If Banpeligro(kPel) Then
                IniciaPeligro(kPel, Perdida(kPel), TipoCorrida)
                numEsc1 = kEsc
                numEsc2 = kEsc

                For kEscen = numEsc1 To numEsc2

                    PreparaPeligro(kPel, kEscen, TipoCorrida)

                    NumPolizas = G_NUM_POLIZAS
                    For NumPoliza = 1 To NumPolizas
                        DatPol = G_CABEZA_POLIZA(NumPoliza)

                        EdifIni = DatPol.EdificioInicial
                        NumEdif = DatPol.NumEdificios
                        'para el Seg. Ind.

                        PerdidaTotAg.Initialize()
                        PerdidaRetAg.Initialize()
                        PerdidaTotAggroundUp.Initialize()
                        PerdidaTotAgcesion.Initialize()

                        ReDim Preserve TipoPrimasInd(DatPol.NumEdificios)
                        For k1 = 1 To NumEdif
                            NumEdifCart = EdifIni + k1 - 1
                            Edif = G_CARTERA(NumEdifCart)
                            'calculo de la pérdida bruta por edificio
                            ReDim Preserve PerdidaBrutaRub.rubro(4)
                            For kRub = 1 To 4
                                PerdidaBrutaRub.rubro(kRub).Initialize()
                            Next

                            'calculando la perdida bruta por edificio
                            CalPerBruta(kPel, Edif, kEscen, PerdidaBrutaRub, PerdidaBruta, DatPol.Tipo)

                            AplicaSeguroIndividualGUPyCesion(PerdidaBrutaRub, PerdidaBruta, DatPol.Tipo, Edif, PerdidaTotInd, PerdidaRetInd, PerdidaGroundUp, PerdidaCesion)

                            PerdidaTotAg.Agrega(PerdidaTotInd)
                            PerdidaRetAg.Agrega(PerdidaRetInd)

                            PerdidaTotAggroundUp.Agrega(PerdidaGroundUp)
                            PerdidaTotAgcesion.Agrega(PerdidaCesion)

                            'extraer las primas brutas por individuo
                            TipoPrimasInd(k1).Total = PerdidaTotInd.EP
                            TipoPrimasInd(k1).Retenida = PerdidaRetInd.EP
                            TipoPrimasInd(k1).GroundUp = PerdidaGroundUp.EP
                            TipoPrimasInd(k1).Cesion = PerdidaCesion.EP

                        Next k1

                        '-------------------------------aplicando Deducibles, coasegurops y reaseguro
                        'Facultativos de la POLIZA a la perdida AGREGADA a NIVEL localidad
                        PerdidaTotAg.Var = (1 - CoefVarLambda) * PerdidaTotAg.Var + CoefVarLambda * PerdidaTotAg.SumaSigma ^ 2
                        PerdidaRetAg.Var = (1 - CoefVarLambda) * PerdidaRetAg.Var + CoefVarLambda * PerdidaRetAg.SumaSigma ^ 2
                        PerdidaTotAgcesion.Var = (1 - CoefVarLambda) * PerdidaTotAgcesion.Var + CoefVarLambda * PerdidaTotAgcesion.SumaSigma ^ 2

                        AplicaLimitePolizaGUPyCesion(DatPol.Tipo, PerdidaTotAg, PerdidaRetAg, MALimPerd, MILimPerd, DatPol, PerdidaTotAggroundUp, Dummy7, PerdidaTotAgcesion, Dummy8)

                        If MALimPerd.EP > maxMAPERD Then
                            banescmax = True
                            maxMAPERD = MALimPerd.EP
                        Else
                            banescmax = False
                        End If
                        If MILimPerd.EP > maxMIPERD Then
                            banescmaxRet = True
                            maxMIPERD = MILimPerd.EP
                        Else
                            banescmaxRet = False
                        End If
                        If Dummy7.EP > maxMAPERDret Then
                            banescmaxGUP = True
                            maxMAPERDret = Dummy7.EP
                        End If

                        If Dummy8.EP > maxMIPERDret Then
                            banescmaxCesion = True
                            maxMIPERDret = Dummy8.EP
                        End If

                        'ya con las perdidas limite (despues de los seguros facultativos )
                        If PerdidaRetAg.EP = 0 Then
                            FactorPerLimRetXEv = 1
                            FactorPerLimXEvcesion = 1
                        Else
                            FactorPerLimRetXEv = MILimPerd.EP / PerdidaRetAg.EP
                            FactorPerLimXEvcesion = Dummy8.EP / PerdidaTotAgcesion.EP
                        End If

                        If PerdidaTotAg.EP = 0 Then
                            FactorPerLimTotXEv = 1
                        Else
                            FactorPerLimTotXEv = MALimPerd.EP / PerdidaTotAg.EP
                        End If

                        For k1 = 1 To DatPol.NumEdificios
                            NumEdifCart = EdifIni + k1 - 1

                            ' A building's retained loss is written only when its policy set the
                            ' retained maximum of this call and the value exceeds what G_PERDIDA
                            ' holds, so repeated calls keep the largest retained loss per
                            ' building. Example: with 80 stored, a new 120 gives 120, while a new
                            ' 60 keeps 80.
                            If banescmaxRet Then
                                If TipoPrimasInd(k1).Retenida > G_PERDIDA(NumEdifCart).PerdidasInd.Retenida Then
                                    G_PERDIDA(NumEdifCart).PerdidasInd.Retenida = TipoPrimasInd(k1).Retenida
                                End If
                            End If
                        Next k1
                    Next NumPoliza 'NumPoliza

                Next kEscen

                CierraPeligro(kPel)
            End If


        Next k2

    End Sub


    ''' <summary>
    ''' Writes one hazard chunk in this order: kPel and pini as 32-bit integers, the serialized
    ''' RES_PEL, the building count, each DATOS_PERDIDA serialized in index order, then the four
    ''' maximum positions. A reader must take the pieces in the same order.
    ''' </summary>
    Private Sub saveBIN(kPel As Integer, pini As Integer, perdidaPel As RES_PEL, g_perdida As DATOS_PERDIDA(), valsPerd As Integer())

        Try

            ' File name from the hazard index and chunk number; hazard 2, chunk 3 gives pRH2_3.rhb
            ' in the results folder.
            Dim file_pel As String = Path.Combine(Program._analysis.ResultsPath, String.Format("pRH{0}_{1}.rhb", kPel, pini))


            ' FileMode.Create replaces a file of the same name, so rerunning a chunk overwrites
            ' its earlier output.
            Dim fstreamPel As FileStream = New FileStream(file_pel, FileMode.Create, FileAccess.Write, FileShare.Write)


            Dim writer As BinaryWriter

            ' The writer and the formatter both write to the same FileStream, so the integers and
            ' serialized objects follow one another in call order.
            writer = New BinaryWriter(fstreamPel)

            Dim bformatter As New BinaryFormatter

            writer.Write(kPel)
            writer.Write(pini)
            bformatter.Serialize(fstreamPel, perdidaPel)

            ' The count tells a reader how many serialized DATOS_PERDIDA records follow; for the
            ' arrays built in EvalPerdida it is G_NUM_EDIFICIOS + 1.
            writer.Write(g_perdida.Length)
            For k = 0 To (g_perdida.Length - 1)
                bformatter.Serialize(fstreamPel, g_perdida(k))
            Next


            ' valsPerd needs at least four entries. EvalPerdida passes the hazard and scenario of
            ' the total maximum, then those of the retained maximum.
            writer.Write(valsPerd(0))
            writer.Write(valsPerd(1))
            writer.Write(valsPerd(2))
            writer.Write(valsPerd(3))


            ' Closing the BinaryWriter flushes it and closes the underlying stream as well.
            writer.Close()


            fstreamPel.Close()


        Catch ex As Exception

            ' Any error is only printed to the console; the caller gets no sign that the file is
            ' missing or incomplete.
            Console.WriteLine(ex.Message)
        End Try

    End Sub


End Module
