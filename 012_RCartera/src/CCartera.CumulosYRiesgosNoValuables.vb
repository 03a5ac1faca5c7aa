' Loads two kinds of portfolio data from Access tables into the CCartera instance: cúmulo records,
' which each country's Ipais object splits into buildings, and non-valuable risk records, which
' are validated and stored whole. Both methods follow the same path: return early on a complete
' version's first run, read the table through CAdoNet, check its header, validate each row, and
' send problems to the shared error and warning lists and the global counters. Progress events are
' raised after each record, and totals are raised at the end. Pending messages are written with
' EscribeErroresAdvertencias at each stopping point, and the Matar flag, checked after each
' record, cancels the load.
Option Strict Off
Option Explicit On

Imports R.ClasesGenerales
Imports System.Math
Imports WELTEZO.Seguro
Imports System.Data.OleDb
Imports R.ClasesVarias
Imports WELTEZO.FileTypes

Partial Public Class CCartera

#Region "Errores y Advertencias de los Edificios/Emplazamientos de todas las pólizas agrupadas según el nivel de observación"
#End Region

    ''' <summary>
    ''' Loads cúmulo records for every policy flagged EsCumulo, turns each valid record into
    ''' buildings through the country's Ipais object, and adds the buildings that have coordinates
    ''' to the portfolio. Loading goes in three stages, and each stage runs only if the one before
    ''' it found no problems: the policy-level check from CargaPolizasCumulos, then the TB_Cumulos
    ''' header check, then the row-by-row load.
    ''' </summary>
    Public Sub CargaCumulos(ByVal tablaCumulos As String, ByVal fechaDeCorte As Date,
                            ByVal listaAmenazas As ArrayList, ByVal paisesAutorizados As Hashtable,
                            ByVal modelosAutorizados As Hashtable, ByVal EsVerificacion As Boolean,
                            ByVal rutaArchivo As String, ByVal VersionCompleta As Boolean,
                            Optional ByVal NumCorrida As Byte = 0,
                            Optional ByVal RealizandoEvaluacionEsc As Boolean = False,
                            Optional ByVal RealizandoVerificacion As Boolean = False)

        ' A complete version on run 1 returns before anything is read, counted or written.
        If VersionCompleta And NumCorrida = 1 Then
            Exit Sub
        Else
            Dim GD As New CAdoNet
            Dim numRegCumulos As Int32 = 0
            ' TipoErrAd is shared instance state, and every EscribeErroresAdvertencias call below
            ' passes it, so it must be set before any of them run.
            TipoErrAd = TipoPoliza.cumulos
            Dim da As OleDbDataAdapter
            ' Each string returned here is treated as an error, and any returned entry stops the
            ' load, so no cúmulo rows are read in that case.
            Dim Polizas As ArrayList = CargaPolizasCumulos(tablaCumulos,
                                                           fechaDeCorte)


            If Polizas.Count > 0 Then
                For Each cad As String In Polizas
                    ' A "*" in the entry marks it as belonging to TB_DatosGenerales rather than
                    ' TB_Capas; the marker is removed before the text is stored, so only the table
                    ' prefix in mvarErrores keeps that distinction.
                    If cad.Contains("*") Then
                        cad = cad.Replace("*", "")
                        mvarErrores.Add("TB_DatosGenerales" & "*" & My.Resources.Idioma.CarteraCumulos _
                                        & My.Resources.Idioma.PolizasCumulos_ & cad)
                    Else
                        mvarErrores.Add("TB_Capas" & "*" & My.Resources.Idioma.CarteraCumulos _
                                        & My.Resources.Idioma.PolizasCumulos_ & cad)
                    End If

                    mvarErroresCumulos.Add(cad)
                Next
                ' One global error is counted per returned entry, which matches the messages added
                ' in the loop above.
                NumErroresGlobal += Polizas.Count
                EscribeErroresAdvertencias(rutaArchivo, TipoErrAd, 0)
            Else
                ' The whole TB_Cumulos table is read once, and each policy's rows are filtered
                ' from it below, so the header check covers every row before any row is used.
                Dim dt As DataTable = GD.LeerBDAccess(tablaCumulos, "TB_Cumulos")
                Dim lista As ArrayList = VerificaEncabezadoCumulos(dt)

                With lista
                    ' A header problem is recorded and written, and loading ends here without
                    ' touching any policy.
                    If .Count > 0 Then
                        For Each s As String In lista
                            mvarErrores.Add("TB_Cumulos" & "*" & My.Resources.Idioma.CarteraCumulos _
                                            & My.Resources.Idioma.PolizasCumulos_ & s)
                            mvarErroresCumulos.Add(s)
                            NumErroresGlobal += 1
                        Next
                        dt.Dispose()
                        EscribeErroresAdvertencias(rutaArchivo, TipoErrAd, 0)
                    Else
                        ' Policies are indexed from 1 to NumPolizas, and Poliza(n) and
                        ' mvarPolizas(n) are both read with the same index.
                        Dim numTotalPolizas As Integer = NumPolizas
                        For nPoliza = 1 To numTotalPolizas
                            If Not Poliza(nPoliza).EsCumulo Then
                                Continue For
                            End If
                            Dim contRiesgos As Integer = 0
                            Dim NumRyDnulas As Integer = 0
                            Dim numRiesgosPoliza As Int32 = 0
                            ' Doubling single quotes keeps a key that contains one valid inside
                            ' the DataTable filter: the key O'Brien becomes ID_Contrato =
                            ' 'O''Brien'.
                            Dim RegistrosDeLaPoliza() As DataRow =
                                dt.Select("ID_Contrato = '" & Replace(mvarPolizas(nPoliza).Clave, "'", "''") & "'")
                            Dim relojitoCumulos As New Relojito(RegistrosDeLaPoliza.Length,
                                                            My.Resources.Idioma.CargandoCumulosPoliza &
                                                            Poliza(nPoliza).Clave)
                            ' numRegCumulos only adds rows that match a cúmulo policy, so
                            ' TB_Cumulos rows for other contracts never reach the record total
                            ' reported at the end.
                            numRegCumulos += RegistrosDeLaPoliza.Count

                            numRiesgosPoliza = 0

                            For Each Registro As DataRow In RegistrosDeLaPoliza
                                ' numRiesgosPoliza is the 1-based position of the record within
                                ' this policy, and it is used in the null-coordinate warning.
                                numRiesgosPoliza += 1
                                Dim datosCumulo As New DatosCumulo
                                Dim ResultadosValidacion As CResultadosValidacion =
                                    datosCumulo.Llena(Registro,
                                                      Poliza(nPoliza).Tipo)

                                If ResultadosValidacion.Errores.Count = 0 Then

                                    ' Only records that passed Llena validation reach this lookup,
                                    ' which selects the Ipais object stored under the record's
                                    ' country in paisesAutorizados.
                                    Dim Ipais As Ipais = paisesAutorizados(datosCumulo.Pais)

                                    Dim Edificios As New ArrayList
                                    Dim ErroresEdificios As New ArrayList

                                    ' ErroresEdificios is passed in empty and collects the
                                    ' building-generation problems, and the returned list replaces
                                    ' the empty Edificios created above.
                                    Edificios = Ipais.SacaEdificiosDeCumulo(datosCumulo,
                                                                             paisesAutorizados,
                                                                             modelosAutorizados,
                                                                             fechaDeCorte,
                                                                             mvarPolizas(nPoliza),
                                                                             datosCumulo.Ramo,
                                                                             ErroresEdificios)
                                    ' These errors are recorded even when buildings are returned,
                                    ' and those buildings are still processed in the branch below.
                                    For Each err As String In ErroresEdificios
                                        mvarErrores.Add("TB_Cumulos" & "*" & My.Resources.Idioma.CarteraCumulos _
                                                        & My.Resources.Idioma.ErrorEnElCumulo &
                                                        Poliza(nPoliza).Clave _
                                                        & ", Zona " & datosCumulo.Zona & ": " & err)
                                        mvarErroresCumulos.Add(My.Resources.Idioma.ErrorEnElCumulo &
                                                        Poliza(nPoliza).Clave _
                                                        & ", Zona " & datosCumulo.Zona & ": " & err)
                                        NumErroresGlobal += 1
                                        TieneErrores = True
                                    Next

                                    ' A valid record that yields no buildings adds one more
                                    ' error for its policy, zone and line of business.
                                    If Edificios.Count = 0 Then
                                        mvarErrores.Add("TB_Cumulos" & "*" & My.Resources.Idioma.NoEsPosibleGenerarEdificiosCumulo _
                                                        & Poliza(nPoliza).Clave & ", Zona " & datosCumulo.Zona _
                                                        & ", Ramo= " & datosCumulo.Ramo)
                                        mvarErroresCumulos.Add(My.Resources.Idioma.NoEsPosibleGenerarEdificiosCumulo _
                                                        & Poliza(nPoliza).Clave _
                                                        & "," & "Zona " & datosCumulo.Zona _
                                                        & ", Ramo= " & datosCumulo.Ramo)
                                        NumErroresGlobal += 1
                                        TieneErrores = True
                                    Else
                                        Dim contEdificio = 0
                                        For Each edificio As DatosEdificio In Edificios
                                            contEdificio += 1
                                            ' A building with no coordinates only adds a warning
                                            ' and is not added to the portfolio. For example, a
                                            ' null second building in the policy's third record
                                            ' formats CoordenadasNulas with 2, 3 and the policy
                                            ' key.
                                            If IsNothing(edificio.Coordenadas) Then
                                                mvarAdvertencias.
                                                    Add("TB_Cumulos" & "*" & My.Resources.Idioma.CarteraCumulos &
                                                        String.Format(My.Resources.Idioma.CoordenadasNulas,
                                                               contEdificio, numRiesgosPoliza,
                                                               mvarPolizas(nPoliza).Clave))

                                                mvarAdvertenciasCumulos.
                                                    Add("TB_Cumulos, " & My.Resources.Idioma.CarteraCumulos &
                                                        String.Format(My.Resources.Idioma.CoordenadasNulas,
                                                               contEdificio, numRiesgosPoliza,
                                                               mvarPolizas(nPoliza).Clave))
                                                NumAdvertenciasGlobal += 1
                                            Else
                                                ' Only buildings with coordinates are added, and
                                                ' each is tied to the cut-off date and to this
                                                ' policy.
                                                AgregaEdificio(edificio, fechaDeCorte, mvarPolizas(nPoliza))
                                            End If
                                        Next
                                        contEdificio = 0
                                    End If
                                Else
                                    For Each err As String In ResultadosValidacion.Errores
                                        mvarErrores.Add("TB_Cumulos" & "*" & My.Resources.Idioma.CarteraCumulos _
                                                        & My.Resources.Idioma.ErrorEnElCumulo &
                                                        Poliza(nPoliza).Clave _
                                                        & ", Zona " & datosCumulo.Zona & ": " & err)
                                        mvarErroresCumulos.Add(My.Resources.Idioma.ErrorEnElCumulo &
                                                        Poliza(nPoliza).Clave _
                                                        & ", Zona " & datosCumulo.Zona & ": " & err)
                                        NumErroresGlobal += 1
                                    Next
                                    TieneErrores = True
                                End If
                                ' contRiesgos is increased only after the record is handled, so
                                ' progress messages show records already finished, 1 through the
                                ' policy's row count.
                                contRiesgos += 1

                                NumRevisadasGlobal += 1
                                ' NumErrCumulos counts records, not messages: a record with three
                                ' validation errors adds 3 to NumErroresGlobal but only 1 here.
                                If TieneErrores Then
                                    NumErrCumulos += 1
                                End If

                                ' The flag is cleared after each record so that errors from one
                                ' record do not mark the next.
                                TieneErrores = False
                                If relojitoCumulos.Dice Then
                                    RaiseEvent Avance(relojitoCumulos.Mensaje(contRiesgos), relojitoCumulos.AvancePorcentaje(contRiesgos))
                                End If
                                ' A cancellation writes what has been collected and returns at
                                ' once, so retention factors for the current policy, the totals
                                ' events, the closing of master tables and AlmacenaAmenazas are
                                ' all skipped.
                                If Matar Then
                                    EscribeErroresAdvertencias(rutaArchivo, TipoErrAd, 0)
                                    Exit Sub
                                End If
                                RaiseEvent NumeroPolizas(String.Format(My.Resources.Idioma.NumPoliza,
                                                                    Poliza(nPoliza).Clave))

                                RaiseEvent AvanceRegistros(String.
                                               Format(My.Resources.Idioma.RegistrosNdeM,
                                                      contRiesgos, RegistrosDeLaPoliza.Length),
                                                      String.Format(My.Resources.Idioma.RegistrosConErrores,
                                                                    NumErroresGlobal))

                                RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.RegistrosAdvertencia,
                              CStr(NumAdvertenciasGlobal)))
                            Next

                            'Asigna factor de participación a cada uno de los Edificios de la póliza
                            Dim FactorRetenidoPoliza As Double = mvarPolizas(nPoliza).FactorRetenidoPoliza
                            ' This runs after all of the policy's records are loaded and gives the
                            ' policy's FactorRetenidoPoliza to each building index from
                            ' EdificioInicial to EdificioFinal.
                            For e As Integer = mvarPolizas(nPoliza).EdificioInicial To mvarPolizas(nPoliza).EdificioFinal
                                SetFactorRetencionPoliza(e, FactorRetenidoPoliza)
                            Next e

                        Next
                        ' The totals events use the global counters, so they include counts from
                        ' earlier loads in the same instance.
                        RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.TotalRegistros, NumRevisadasGlobal),
                                                  String.Format(My.Resources.Idioma.TotalErrores, NumErroresGlobal))

                        RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.TotalAdvertencias,
                          NumAdvertenciasGlobal))

                        ' Reports records with errors, matched cúmulo rows and the count of cúmulo
                        ' warnings.
                        RaiseEvent GeneraConteoErroresXCartera(4, NumErrCumulos, numRegCumulos, mvarAdvertenciasCumulos.Count)


                        dt.Dispose()

                        ' The table path is stored only after a load that ran to the end.
                        mvarTablaCumulos = tablaCumulos

                        'Cierra las tablas maestras
                        Dim item As Ipais
                        ' Every value in paisesAutorizados is read as an Ipais, and its master
                        ' tables are closed once all policies have been processed.
                        For Each entrada As DictionaryEntry In paisesAutorizados
                            item = entrada.Value
                            item.CierraTablasMaestras()
                        Next

                        ' Outside evaluation and verification, run 2 writes the messages with mode
                        ' 2, while run 1 and any other run number write nothing here. During
                        ' evaluation or verification, the messages are always written with mode 0.
                        If RealizandoEvaluacionEsc = False And RealizandoVerificacion = False Then
                            Select Case NumCorrida
                                Case 1

                                Case 2
                                    EscribeErroresAdvertencias(rutaArchivo, TipoErrAd, 2)
                            End Select
                        Else
                            EscribeErroresAdvertencias(rutaArchivo, TipoErrAd, 0)
                        End If

                        TieneErrores = False

                        RaiseEvent Avance(My.Resources.Idioma.RegistrosColectivosCargados, 100)

                        ' The threat list is stored only when the load finishes normally; the
                        ' early returns above never reach this call.
                        AlmacenaAmenazas(listaAmenazas)
                    End If
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validates each row of TB_RiesgosNoValuables and stores rows that pass both checks in
    ''' RiesgosNoValuables. Warnings are kept for every row, whether the row is accepted or not.
    ''' </summary>
    Public Sub CargaRiesgosNoValuables(ByVal tablaRiesgoNoValuables As String,
                                       ByVal fechaDeCorte As Date,
                                       ByVal listaAmenazas As ArrayList,
                                       ByVal paisesAutorizados As Hashtable,
                                       ByVal modelosAutorizados As Hashtable,
                                       ByVal archivoErrores As String,
                                       ByVal VersionCompleta As Boolean,
                                       Optional ByVal NumCorrida As Byte = 0,
                                       Optional ByVal RealizandoEvaluacionEsc As Boolean = False,
                                       Optional ByVal RealizandoVerificacion As Boolean = False)
        ' As in CargaCumulos, a complete version's first run does nothing.
        If VersionCompleta And NumCorrida = 1 Then
            Exit Sub
        End If

        Dim GD As New CAdoNet
        Dim numRegRnonv As Int32 = 0
        ' Set before any write so that every EscribeErroresAdvertencias call in this method uses
        ' the non-valuable risk type.
        TipoErrAd = TipoPoliza.riesgosNoValuables

        Dim dt As New DataTable
        Dim da As OleDbDataAdapter

        dt = GD.LeerBDAccess(tablaRiesgoNoValuables, "TB_RiesgosNoValuables")

        ' Any header problem ends the method after its errors are written and the table is
        ' released, so no row is validated.
        Dim listaRnoV As ArrayList = VerificaEncabezadoRiesgoNoValuables(dt)

        If listaRnoV.Count > 0 Then
            For Each s As String In listaRnoV
                mvarErrores.Add("TB_RiesgosNoValuables" & "*" & My.Resources.Idioma.CarteraRiesgosNoValuables _
                                & My.Resources.Idioma.PolizasRiesgosNoValuables & s)
                mvarErroresRiesgosNoValuables.Add(My.Resources.Idioma.PolizasRiesgosNoValuables _
                                                  & s)
                NumErroresGlobal += 1
            Next
            EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
            dt.Dispose()
            dt = Nothing
            Exit Sub
        End If

        Dim ntot As Integer = dt.Rows.Count
        Dim n As Int32 = 0

        ' The progress helper is sized to the full row count, and its Dice result decides when the
        ' percentage event is raised.
        Dim relojito As New Relojito(dt.Rows.Count,
                                     My.Resources.Idioma.CargandoRiesgosNoValuables)
        numRegRnonv = dt.Rows.Count
        For Each row As DataRow In dt.Rows
            Dim DatosRNoValDV As New ClasesVarias.DatosRiesgosNoValuables
            ' Both checks run on every row: Llena fills the record from the row, and
            ' ValidacionCompleja then checks it against the cut-off date and its ValorTipoRiesgo,
            ' even if Llena already reported errors.
            Dim rv As CResultadosValidacion = DatosRNoValDV.Llena(row)
            Dim rnv As CResultadosValidacion =
              DatosRNoValDV.ValidacionCompleja(fechaDeCorte,
                                         DatosRNoValDV.ValorTipoRiesgo)

            Dim numPol As String


            ' NUM_POLIZA is read only for the progress event, while messages identify the row by
            ' NUM_REGISTRO.
            numPol = row.Item("NUM_POLIZA").ToString.Trim

            ' A row is accepted only if neither check reports an error, and errors from the two
            ' checks are reported separately.
            If rv.Errores.Count = 0 And rnv.Errores.Count = 0 Then
                RiesgosNoValuables.Add(DatosRNoValDV)
            Else
                ' Unlike the cúmulo count, NumErrRiesgosNoValuables counts messages: two Llena
                ' errors and one ValidacionCompleja error on a row add 3 to it.
                For Each err As String In rv.Errores
                    mvarErrores.Add("TB_RiesgosNoValuables" & "*" & My.Resources.Idioma.CarteraRiesgosNoValuables _
                                    & My.Resources.Idioma.ErrorEnElRegistro &
                                    row.Item("NUM_REGISTRO").ToString _
                                    & ": " & err)
                    mvarErroresRiesgosNoValuables.Add(My.Resources.Idioma.ErrorEnElRegistro &
                                    row.Item("NUM_REGISTRO").ToString _
                                    & ": " & err)
                    NumErroresGlobal += 1
                    NumErrRiesgosNoValuables += 1
                    TieneErrores = True
                Next
                For Each err As String In rnv.Errores
                    mvarErrores.Add("TB_RiesgosNoValuables" & "*" & My.Resources.Idioma.CarteraRiesgosNoValuables _
                                    & My.Resources.Idioma.ErrorEnElRegistro &
                                    row.Item("NUM_REGISTRO").ToString _
                                    & ": " & err)
                    mvarErroresRiesgosNoValuables.Add(My.Resources.Idioma.ErrorEnElRegistro &
                                    row.Item("NUM_REGISTRO").ToString _
                                    & ": " & err)
                    NumErroresGlobal += 1
                    NumErrRiesgosNoValuables += 1
                    TieneErrores = True
                Next
            End If

            ' Warnings from both checks are recorded whether or not the row was accepted.
            For Each adv As String In rv.Advertencias
                mvarAdvertencias.Add("TB_RiesgosNoValuables" & "*" & My.Resources.Idioma.CarteraRiesgosNoValuables _
                & My.Resources.Idioma.AdverEnElRegistro &
                row.Item("NUM_REGISTRO").ToString & ": " & adv)
                mvarAdvertenciasRiesgosNoValuables.Add(My.Resources.Idioma.AdverEnElRegistro &
                row.Item("NUM_REGISTRO").ToString & ": " & adv)
                NumAdvertenciasGlobal += 1
            Next
            For Each adv As String In rnv.Advertencias
                mvarAdvertencias.Add("TB_RiesgosNoValuables" & "*" & My.Resources.Idioma.CarteraRiesgosNoValuables _
                  & My.Resources.Idioma.AdverEnElRegistro &
                  row.Item("NUM_REGISTRO").ToString & ": " & adv)
                mvarAdvertenciasRiesgosNoValuables.Add(My.Resources.Idioma.AdverEnElRegistro &
                  row.Item("NUM_REGISTRO").ToString & ": " & adv)
                NumAdvertenciasGlobal += 1
            Next
            ' n is the 1-based count of rows processed, and it feeds both the progress helper and
            ' the "n of m" message.
            n += 1
            NumRevisadasGlobal += 1

            TieneErrores = False
            If relojito.Dice Then
                RaiseEvent Avance(relojito.Mensaje(n), relojito.AvancePorcentaje(n))
            End If

            RaiseEvent NumeroPolizas(String.Format(My.Resources.Idioma.NumPoliza, numPol))
            RaiseEvent AvanceRegistros(String.
                                           Format(My.Resources.Idioma.RegistrosNdeM,
                                                  n, dt.Rows.Count),
                                                  String.Format(My.Resources.Idioma.RegistrosConErrores,
                                                                NumErroresGlobal)
                                                )

            RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.RegistrosAdvertencia,
                             CStr(NumAdvertenciasGlobal)))

            ' A cancellation is checked after the progress events, so the current row is already
            ' counted and reported. The messages are then written, and the totals and stored table
            ' path are skipped.
            If Matar Then
                EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
                Exit Sub
            End If
        Next
        RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.TotalRegistros,
                           NumRevisadasGlobal), String.Format(My.Resources.Idioma.TotalErrores,
                                                              NumErroresGlobal))

        RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.TotalAdvertencias,
                          NumAdvertenciasGlobal))

        ' Reports errors, rows read and the count of non-valuable risk warnings, with the same
        ' argument layout as the cúmulo call.
        RaiseEvent GeneraConteoErroresXCartera(3, NumErrRiesgosNoValuables, numRegRnonv, mvarAdvertenciasRiesgosNoValuables.Count)

        dt.Dispose()
        dt = Nothing
        ' The table path is stored only when every row has been processed.
        mvarTablaRiesgosNoValuables = tablaRiesgoNoValuables

        ' Outside evaluation and verification, only run 2 writes here, and it uses mode 0, not the
        ' mode 2 that CargaCumulos uses for the same case.
        If RealizandoEvaluacionEsc = False And RealizandoVerificacion = False Then
            Select Case NumCorrida
                Case 1

                Case 2
                    EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
            End Select
        Else
            EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
        End If

        TieneErrores = False

        ' The final 100 percent event is raised only after a load that ran to the end.
        RaiseEvent Avance(My.Resources.Idioma.RegistrosRiesgoNoValuablesCargados, 100)
    End Sub

End Class
