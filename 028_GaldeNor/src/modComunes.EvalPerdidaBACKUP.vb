' Evaluates a portfolio's losses and premiums for each flagged hazard, scenario by scenario, then
' derives return periods and probable maximum losses from the accumulated results. For each
' scenario, each policy's buildings are taken as a contiguous block of G_CARTERA. Each building's
' gross loss goes through individual insurance to give total, retained and ground-up
' distributions. Those distributions are summed per policy, passed through the policy limits and
' added to the hazard's scenario totals in Perdida. Premiums per building come from expected loss
' times scenario frequency and accumulate in G_PERDIDA and Perdida; slot 0 of Perdida collects
' totals across hazards before PMLNuevo runs.
Imports GaldeNor.Funciones_Basicas
Imports GaldeNor.Funciones_Generales
Imports GaldeNor.MDeclaracionesGlobales
Imports GaldeNor.modPML
Imports GaldeNor.modTiposComunes

Partial Module modComunes
#Region "Funciones Principales" 'SubNamespace: Principales
    Public Sub EvalPerdidaBACKUP(ByVal Cartera As modTiposComunes.Carteras_Hidro,
                             ByRef Perdida() As modTiposComunes.RES_PEL,
                             ByVal TipoCorrida As Integer,
                             ByVal Banpeligro() As Boolean, ByVal pIni As Integer, ByVal pTot As Integer)

        '--------------------------------------------------------------------------------------
        'Descripcion: Evaua los edificios por zona y peligro
        'Entradas:
        '    Cartera(): Cartera de edificios
        '             Tipo - Estructura del edificio 1. Estructura individual por edificio  2. Estructuras agrupdas
        '             SumaAseg -  Suma asegurada (puede ser valor reemplazo o valor de demolicion).
        '             OrigenVul -  Origen de la vulnerabilidad {1} Anterior al Reglamento de Construcción  {2} Posterior al Reglamento de Construcción o al DRO
        '             NumEdificios - Numero de edificios en la estructura de referencia
        'Salidas:
        '    Perdida -  Statistics by Event ( NumErrores_EvalEfectosEdif To 1000)
        '        .NCorrida - Numero de la corrida en la que ocurre el fenomeno
        '         .NESC - Número de eventos ocurridos de este peligro

        '         .EsceTotal - Perdida total agregada de eventos agrupados por poliza (Aggregate Statistic by Policy per Event)
        '         .EsceRetenida - Perdida retenida agregada de eventos agrupado por poliza (Aggregate Statistic by Policy per Event)
        '         .EsceGUP - Ground Up per Event

        '   Banpeligro() - Bandera que indica si se evalúo un peligro
        '--------------------------------------------------------------------------------------
        Dim Perd, DeducIdiv, RC, RCRea As DIST_PERDIDA
        Dim Rubro As DIST_RUBRO
        Dim ED As DATOS_EDIFICIO
        Dim CE As CABEZA_POLIZA
        Dim PerdIndPeligroCalc, PerdIndPeligroRet, PerdIndPeligroGUP As DIST_PERDIDA
        Dim PerdIndPolizaCalc, PerdIndPolizaRet, PerdIndPolizaGUP As DIST_PERDIDA
        Dim ipol, przini, iEdif, nrenglones, przfin, nPeligros, NPolizas As Integer
        Dim iEve, iEdo, iCorridaIni, iCorrida, pnn As Integer
        Dim alfaEstimadores, porcentajeEventoCalculado, factorNumeroEventos As Double
        Dim varPolTotTemp, sumaSigmaPolTotTemp, varPolRetTemp, sumaSigmaPolRetTemp As Double

        Dim TipoPrimasIndEdificioPeligro(0) As TIPO_PRIMAS
        ' Grows the global per-building result array to the current building count while keeping
        ' existing entries, because the building loop writes premiums and losses into it by
        ' portfolio row.
        ReDim Preserve G_PERDIDA(G_NUM_EDIFICIOS)

        Dim PDev, PNoDev, PI As TIPO_PRIMAS
        Dim NuevoMaxGUP(G_NUM_POLIZAS), NuevoMaxTotal(G_NUM_POLIZAS), NuevoMaxRetenido(G_NUM_POLIZAS) As Single
        Dim ExisteMaxGUP, ExisteMaxTotal, ExisteMaxRetenido As Boolean
        Dim NEScIgualPerdida() As Integer
        Dim NumErrores_EvalEfectosEdif As Integer
        Dim clsh As New CHerramientas
        Dim Peligro As String
        Dim NPolizasAnt As Integer = 0
        Dim NEscenariosAnt As Integer = 0
        Dim montoPrimaMinima As Single
        Dim nPeligrosAnt As Integer = 0

        ' Weight used to blend a variance with the squared SumaSigma: Var' = 0.8*Var +
        ' 0.2*SumaSigma^2, e.g. Var 100 and SumaSigma 20 give 80 + 80 = 160.
        alfaEstimadores = 0.2 'Constante del estimador de la varianza
        'Preparacion del Evento (Reserva memoria del Evento)

        nPeligros = Perdida.GetUpperBound(0) 'Número de Peligros
        NumErrores_EvalEfectosEdif = 1000
        Dim pl As Integer = 0
        Dim nMaxPeligros As Integer = 0
        For iEve = 1 To nPeligros
            If Banpeligro(iEve) Then nMaxPeligros += 1
        Next
        If nMaxPeligros <= 0 Then nMaxPeligros = 1

        For iEve = 1 To nPeligros
            ' Initialize is called on every hazard slot, flagged or not, with 1000 as its size
            ' argument.
            Perdida(iEve).Initialize(NumErrores_EvalEfectosEdif)
            If Banpeligro(iEve) Then
                pl += 1
                Select Case iEve
                    Case 1
                        Peligro = My.Resources.Multilenguaje.Marea
                    Case 2
                        Peligro = My.Resources.Multilenguaje.Viento
                    Case 3
                        Peligro = My.Resources.Multilenguaje.Tsunami
                    Case 4
                        Peligro = My.Resources.Multilenguaje.Granizo
                    Case 5
                        Peligro = My.Resources.Multilenguaje.Inundacion
                    Case 6
                        Peligro = My.Resources.Multilenguaje.Huracan
                    Case Else
                        Peligro = ""
                End Select

                ' IniciaPeligro runs before NESC is read, so the scenario count used for chunking
                ' is the one the hazard holds after it starts.
                IniciaPeligro(iEve, Perdida(iEve), TipoCorrida)
                NPolizasAnt += Perdida(iEve).NESC

                Dim ChunksPeligros As List(Of Tuple(Of Integer, Integer))
                ' Picks the scenario range: TipoCorrida 0 takes chunk number pIni (1-based, hence
                ' pIni - 1) of the split of 1..NESC into pTot chunks, -1 runs only scenario 1, and
                ' any other value runs that single scenario. Example: TipoCorrida 7 gives
                ' iCorridaIni = pnn = 7.
                ChunksPeligros = chunksEscenarios(1, Perdida(iEve).NESC, pTot)
                If TipoCorrida = 0 Then
                    iCorridaIni = ChunksPeligros(pIni - 1).Item1
                    pnn = ChunksPeligros(pIni - 1).Item2
                ElseIf TipoCorrida = -1 Then
                    iCorridaIni = 1
                    pnn = 1
                Else
                    iCorridaIni = TipoCorrida
                    pnn = TipoCorrida
                End If

                montoPrimaMinima = 0

                ' Each scenario is prepared with PreparaPeligro before any policy is evaluated
                ' against it, and the policy count is re-read from the global after that call.
                For iCorrida = iCorridaIni To pnn
                    Call PreparaPeligro(iEve, iCorrida, TipoCorrida)
                    NPolizas = G_NUM_POLIZAS

                    For ipol = 1 To NPolizas
                        ' A policy's buildings are the rows EdificioInicial to EdificioInicial +
                        ' NumEdificios - 1 of G_CARTERA. Example: EdificioInicial 41 with 3
                        ' buildings uses rows 41, 42 and 43.
                        CE = G_CABEZA_POLIZA(ipol)
                        przini = CE.EdificioInicial
                        nrenglones = CE.NumEdificios
                        ' The three hazard-level accumulators restart for every policy in every
                        ' scenario, so each holds only this policy's sum before limits.
                        Call PerdIndPeligroCalc.Initialize()
                        Call PerdIndPeligroRet.Initialize()
                        Call PerdIndPeligroGUP.Initialize()

                        'Evaluacio de Primas
                        ReDim Preserve TipoPrimasIndEdificioPeligro(CE.NumEdificios)

                        For iEdif = 1 To nrenglones
                            ' Cancellation is checked per building and leaves the sub at once, so
                            ' Perdida and G_PERDIDA keep whatever was accumulated so far.
                            If BanderaPararProceso Then
                                cancelarEvaluacion()
                                Exit Sub
                            End If
                            przfin = przini + iEdif - 1
                            ED = G_CARTERA(przfin)

                            ' The four cost items are reset before each building so that the
                            ' previous building's values do not carry into CalPerBruta.
                            ReDim Preserve Rubro.rubro(4)
                            'Setea la perdida a cero
                            For iEdo = 1 To 4
                                Rubro.rubro(iEdo).Initialize()
                            Next

                            ' Gross loss is computed first, then individual insurance splits it
                            ' into DeducIdiv, RCRea and RC, which feed the total, retained and
                            ' ground-up accumulators respectively.
                            Call CalPerBruta(iEve, ED, iCorrida, Rubro, Perd, CE.Tipo)
                            Call AplicaSeguroIndividualGUP(Rubro, Perd, CE.Tipo, ED, DeducIdiv, RCRea, RC)
                            Call PerdIndPeligroCalc.Agrega(DeducIdiv)
                            Call PerdIndPeligroRet.Agrega(RCRea)
                            Call PerdIndPeligroGUP.Agrega(RC)

                            ' Each building's expected values are kept by position within the
                            ' policy, because the maximum updates and premium step after the
                            ' limits read them again.
                            TipoPrimasIndEdificioPeligro(iEdif).Total = DeducIdiv.EP
                            TipoPrimasIndEdificioPeligro(iEdif).Retenida = RCRea.EP
                            TipoPrimasIndEdificioPeligro(iEdif).GroundUp = RC.EP
                        Next

                        ' With VersionCambiosSSC, only grouped policies (Tipo > 1) get the blended
                        ' variance, and it is undone after the limits; otherwise every policy is
                        ' blended and nothing is undone.
                        If VersionCambiosSSC Then

                            If CE.Tipo > 1 Then
                                'Tome en cuenta la varianza de eventos que generaron perdida en la poliza y mapeo.
                                varPolTotTemp = PerdIndPeligroCalc.Var
                                sumaSigmaPolTotTemp = PerdIndPeligroCalc.SumaSigma
                                varPolRetTemp = PerdIndPeligroRet.Var
                                sumaSigmaPolRetTemp = PerdIndPeligroRet.SumaSigma
                                PerdIndPeligroCalc.Var = (1 - alfaEstimadores) * PerdIndPeligroCalc.Var + alfaEstimadores * (PerdIndPeligroCalc.SumaSigma ^ 2)
                                PerdIndPeligroRet.Var = (1 - alfaEstimadores) * PerdIndPeligroRet.Var + alfaEstimadores * (PerdIndPeligroRet.SumaSigma ^ 2)
                            End If

                            Call AplicaLimitePolizaGUP(CE.Tipo, PerdIndPeligroCalc, PerdIndPeligroRet, PerdIndPolizaCalc, PerdIndPolizaRet, CE, PerdIndPeligroGUP, PerdIndPolizaGUP)

                            If CE.Tipo > 1 Then
                                'Corrige la varianza de la poliza.
                                If PerdIndPolizaCalc.Var <> 0 Then
                                    ' Rescales by the ratio of the limited variance to the blended
                                    ' pre-limit variance. Example: raw Var 100, blended 160,
                                    ' limited 80 give ratio 0.5, so Var becomes 50 and SumaSigma
                                    ' becomes the raw value times sqrt(0.5).
                                    PerdIndPolizaCalc.SumaSigma = sumaSigmaPolTotTemp * Math.Sqrt(PerdIndPolizaCalc.Var / PerdIndPeligroCalc.Var)
                                    PerdIndPolizaCalc.Var = varPolTotTemp * PerdIndPolizaCalc.Var / PerdIndPeligroCalc.Var
                                Else
                                    PerdIndPolizaCalc.SumaSigma = sumaSigmaPolTotTemp
                                    PerdIndPolizaCalc.Var = varPolTotTemp
                                End If
                                If PerdIndPolizaRet.Var <> 0 Then
                                    PerdIndPolizaRet.SumaSigma = sumaSigmaPolRetTemp * Math.Sqrt(PerdIndPolizaRet.Var / PerdIndPeligroRet.Var)
                                    PerdIndPolizaRet.Var = varPolRetTemp * PerdIndPolizaRet.Var / PerdIndPeligroRet.Var
                                Else
                                    PerdIndPolizaRet.SumaSigma = sumaSigmaPolRetTemp
                                    PerdIndPolizaRet.Var = varPolRetTemp
                                End If
                            End If
                        Else
                            ' Here the blend is applied to both accumulators of every policy type,
                            ' and the limited result is used as it comes back from
                            ' AplicaLimitePolizaGUP.
                            PerdIndPeligroCalc.Var = (1 - alfaEstimadores) * PerdIndPeligroCalc.Var + alfaEstimadores * (PerdIndPeligroCalc.SumaSigma ^ 2)
                            PerdIndPeligroRet.Var = (1 - alfaEstimadores) * PerdIndPeligroRet.Var + alfaEstimadores * (PerdIndPeligroRet.SumaSigma ^ 2)
                            Call AplicaLimitePolizaGUP(CE.Tipo, PerdIndPeligroCalc, PerdIndPeligroRet, PerdIndPolizaCalc, PerdIndPolizaRet, CE, PerdIndPeligroGUP, PerdIndPolizaGUP)
                        End If

                        ' The three maxima start at zero for each policy and are never reset in
                        ' this sub, so a policy counts as a new maximum against its own losses in
                        ' every scenario and hazard seen before.
                        If PerdIndPolizaCalc.EP > NuevoMaxTotal(ipol) Then
                            ExisteMaxTotal = True
                            NuevoMaxTotal(ipol) = PerdIndPolizaCalc.EP
                        Else
                            ExisteMaxTotal = False
                        End If
                        If PerdIndPolizaRet.EP > NuevoMaxRetenido(ipol) Then
                            ExisteMaxRetenido = True
                            NuevoMaxRetenido(ipol) = PerdIndPolizaRet.EP
                        Else
                            ExisteMaxRetenido = False
                        End If
                        If PerdIndPolizaGUP.EP > NuevoMaxGUP(ipol) Then
                            ExisteMaxGUP = True
                            NuevoMaxGUP(ipol) = PerdIndPolizaGUP.EP
                        Else
                            ExisteMaxGUP = False
                        End If

                        ' Ratios of the expected loss after policy limits to the expected loss
                        ' before them; a zero pre-limit value gives 1. Example: retained 200
                        ' before and 150 after gives 0.75.
                        If PerdIndPeligroRet.EP = 0 Then factorNumeroEventos = 1 Else factorNumeroEventos = PerdIndPolizaRet.EP / PerdIndPeligroRet.EP
                        If PerdIndPeligroCalc.EP = 0 Then porcentajeEventoCalculado = 1 Else porcentajeEventoCalculado = PerdIndPolizaCalc.EP / PerdIndPeligroCalc.EP

                        For iEdif = 1 To CE.NumEdificios
                            przfin = przini + iEdif - 1
                            ' Per-building losses are overwritten only when this policy reached a
                            ' new maximum. They are copied before the scaling below, so they hold
                            ' the values before the policy-limit ratio.
                            If ExisteMaxTotal Then G_PERDIDA(przfin).PerdidasInd.Total = TipoPrimasIndEdificioPeligro(iEdif).Total
                            If ExisteMaxRetenido Then G_PERDIDA(przfin).PerdidasInd.Retenida = TipoPrimasIndEdificioPeligro(iEdif).Retenida
                            If ExisteMaxGUP Then G_PERDIDA(przfin).PerdidasInd.GroundUp = TipoPrimasIndEdificioPeligro(iEdif).GroundUp

                            ' For grouped policies, each building's retained and total expected
                            ' loss is scaled by the policy's limit ratio; ground-up is left as is.
                            ' Example: retained 40 times 0.75 gives 30.
                            If CE.Tipo > 1 Then
                                TipoPrimasIndEdificioPeligro(iEdif).Retenida = TipoPrimasIndEdificioPeligro(iEdif).Retenida * factorNumeroEventos
                                TipoPrimasIndEdificioPeligro(iEdif).Total = TipoPrimasIndEdificioPeligro(iEdif).Total * porcentajeEventoCalculado
                            End If

                            ' A building's premium is its expected loss times the frequency of the
                            ' current scenario. Example: 30 * 0.002 = 0.06.
                            PI.Total = TipoPrimasIndEdificioPeligro(iEdif).Total * Perdida(iEve).Frec(iCorrida)
                            PI.Retenida = TipoPrimasIndEdificioPeligro(iEdif).Retenida * Perdida(iEve).Frec(iCorrida)
                            PI.GroundUp = TipoPrimasIndEdificioPeligro(iEdif).GroundUp * Perdida(iEve).Frec(iCorrida)

                            ' The same premium is added to the building's portfolio premium, to
                            ' its all-hazard premium and to the hazard's annual premium.
                            G_PERDIDA(przfin).PrimaInd.AgregaPrima(PI)              'La prima sumarizada de la cartera
                            G_PERDIDA(przfin).PrimaIndPeltodos.AgregaPrima(PI)      'Prima anual Total por Peligros
                            Perdida(iEve).PPAnual.AgregaPrima(PI)                   'Prima anual por Peligro sumarizada

                            ' The earned and unearned shares use the building's own factors from
                            ' G_CARTERA, so each hazard's earned and unearned premiums are sums of
                            ' per-building splits.
                            PDev.Total = PI.Total * G_CARTERA(przfin).factordevengado
                            PDev.Retenida = PI.Retenida * G_CARTERA(przfin).factordevengado
                            PDev.GroundUp = PI.GroundUp * G_CARTERA(przfin).factordevengado
                            Perdida(iEve).PPDevengada.AgregaPrima(PDev)              'Prima Devengada por Peligro

                            PNoDev.Total = PI.Total * G_CARTERA(przfin).factornodevengado
                            PNoDev.Retenida = PI.Retenida * G_CARTERA(przfin).factornodevengado
                            PNoDev.GroundUp = PI.GroundUp * G_CARTERA(przfin).factornodevengado
                            Perdida(iEve).PPNodevengada.AgregaPrima(PNoDev)          'Prima No Devengada por peligro
                        Next iEdif

                        ' The policy's limited distributions are added to the current scenario's
                        ' totals for this hazard.
                        Perdida(iEve).EsceTotal(iCorrida).Agrega(PerdIndPolizaCalc)
                        Perdida(iEve).EsceRetenido(iCorrida).Agrega(PerdIndPolizaRet)
                        Perdida(iEve).EsceGUP(iCorrida).Agrega(PerdIndPolizaGUP)

                        'perdida acumulada por evento para la Poliza
                    Next

                    ' Once every policy is added, the scenario totals get the same 0.8/0.2
                    ' variance blend that was used per policy.
                    Perdida(iEve).EsceTotal(iCorrida).Var = (1 - alfaEstimadores) * Perdida(iEve).EsceTotal(iCorrida).Var + alfaEstimadores * (Perdida(iEve).EsceTotal(iCorrida).SumaSigma ^ 2)
                    Perdida(iEve).EsceRetenido(iCorrida).Var = (1 - alfaEstimadores) * Perdida(iEve).EsceRetenido(iCorrida).Var + alfaEstimadores * (Perdida(iEve).EsceRetenido(iCorrida).SumaSigma ^ 2)
                    Perdida(iEve).EsceGUP(iCorrida).Var = (1 - alfaEstimadores) * Perdida(iEve).EsceGUP(iCorrida).Var + alfaEstimadores * (Perdida(iEve).EsceGUP(iCorrida).SumaSigma ^ 2)
                Next

                NEscenariosAnt += pnn
                ' The hazard is closed only after all its scenarios in the range are evaluated,
                ' and before its premiums are added into slot 0 and its files are written.
                Call CierraPeligro(iEve)

                ' Slot 0 accumulates annual, earned and unearned premiums over all flagged
                ' hazards, component by component.
                Perdida(0).PPAnual.Total += Perdida(iEve).PPAnual.Total
                Perdida(0).PPDevengada.Total += Perdida(iEve).PPDevengada.Total
                Perdida(0).PPNodevengada.Total += Perdida(iEve).PPNodevengada.Total

                Perdida(0).PPAnual.Retenida += Perdida(iEve).PPAnual.Retenida
                Perdida(0).PPDevengada.Retenida += Perdida(iEve).PPDevengada.Retenida
                Perdida(0).PPNodevengada.Retenida += Perdida(iEve).PPNodevengada.Retenida


                Perdida(0).PPAnual.GroundUp += Perdida(iEve).PPAnual.GroundUp
                Perdida(0).PPDevengada.GroundUp += Perdida(iEve).PPDevengada.GroundUp
                Perdida(0).PPNodevengada.GroundUp += Perdida(iEve).PPNodevengada.GroundUp

                ' In these versions each hazard's scenario results are written to the files given
                ' by obtenerRutaArchivo codes 3, 4, 2 and 10. The untruncated variants go to the
                ' paths obtained with the second argument True.
                If VersionWELTEZO Or VersionFull Or VersionReaseguro Or
                    VersionSistemaAutomatico Then 'almacena los eventos

                    EscribeArchivoFuentesTotales(obtenerRutaArchivo(3, False), Perdida(iEve), iEve)
                    EscribeArchivoFuentesRetenidas(obtenerRutaArchivo(4, False), Perdida(iEve), iEve)
                    EscribeArchivoCincoEscenarios(obtenerRutaArchivo(2, False))
                    EscribeArchivoFuentesGUP(obtenerRutaArchivo(10, False), Perdida(iEve), iEve)

                    If EscribirPerdidasDetalladas Then
                        EscribeArchivoFuentesTotalesSinTruncar(obtenerRutaArchivo(3, True), Perdida(iEve), iEve)
                        EscribeArchivoFuentesRetenidasSinTruncar(obtenerRutaArchivo(4, True), Perdida(iEve), iEve)
                    End If
                End If
            End If
        Next
        ' Runs once after the hazard loop, so the copies take the result files as left by the last
        ' hazard's writes. A default results file under the analysis results path is set when none
        ' is given, and File.Copy overwrites any existing destination.
        If VersionSistemaAutomatico Then
            If Cartera.ArchPrimasIndivPeligro(0) Is Nothing Then
                Cartera.ArchPrimasIndivPeligro(0) = IO.Path.Combine(Program._analysis.ResultsPath, "ResultsByLocation.res")
            End If
            EscribeArchivoPrimasTotales(Cartera.ArchPrimasIndivPeligro(0))
            Dim ArchivoOrigen As String
            Dim ArchivoDestino As String
            ArchivoOrigen = obtenerRutaArchivo(3, False) 'ERNFTTE.csv
            ArchivoDestino = IO.Path.Combine(obtenerRutaArchivo_SQM(False), My.Resources.Multilenguaje.ArchivoFuentesTotal & ".csv")
            System.IO.File.Copy(ArchivoOrigen, ArchivoDestino, True)

            ArchivoOrigen = obtenerRutaArchivo(4, False) 'ERNFRET.csv
            ArchivoDestino = IO.Path.Combine(obtenerRutaArchivo_SQM(False), My.Resources.Multilenguaje.ArchivoFuentesRetenido & ".csv")

            System.IO.File.Copy(ArchivoOrigen, ArchivoDestino, True)

            ArchivoOrigen = obtenerRutaArchivo(10, False) 'ERNFGUP.csv
            ArchivoDestino = IO.Path.Combine(obtenerRutaArchivo_SQM(False), My.Resources.Multilenguaje.ArchivoFuentesGrounUp & ".csv")

            System.IO.File.Copy(ArchivoOrigen, ArchivoDestino, True)

            ArchivoOrigen = obtenerRutaArchivo(2, False) 'Archivo de los cinco peores escenarios
            ArchivoDestino = IO.Path.Combine(obtenerRutaArchivo_SQM(False), "ERNFTSE.csv")
            System.IO.File.Copy(ArchivoOrigen, ArchivoDestino, True)
        End If

        ' Seven percentiles and 500 loss points; TR and PML keep their existing entries when
        ' resized.
        Dim nPercentiles As Integer = 7
        Dim nPuntosPerdida As Integer = 500
        ReDim Preserve TR(nPercentiles)
        ReDim Preserve PML(nPercentiles)
        ReDim Preserve NEScIgualPerdida(nPuntosPerdida)

        ' TR must be filled before PMLNuevo, which receives it together with all hazards' scenario
        ' results and the hazard flags.
        Call sacaTR(TR)           'si hay funciones en la cartera se saca trimestre y se ajusta a frecuencia anual
        Call PMLNuevo(nPuntosPerdida, Perdida, TR, nPercentiles, PML, Banpeligro, 0, 0)

        If Not VersionExpress Then
            If Not VersionSistemaAutomatico Then
                ' A default report path is assigned only outside the Express and automatic
                ' versions, and only when none is set.
                If Cartera.ArchReporteador Is Nothing Then
                    Cartera.ArchReporteador = obtenerRutaArchivo(9, False) & My.Resources.Multilenguaje.ArchivoReporteador & ".reprh"
                End If
            End If
        End If
    End Sub
#End Region
End Module
