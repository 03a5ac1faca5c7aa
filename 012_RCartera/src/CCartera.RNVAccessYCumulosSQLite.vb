' Loads two kinds of portfolio records into the shared CCartera state: non-valuable risks read
' from an Access table, and accumulation rows taken from a DataSet built from SQLite. Both loaders
' check the table headers first and stop early if any problem is found, writing the errors
' collected so far. Otherwise they fill and validate each row, keep the valid ones, and add error
' and warning messages to the instance lists and global counters, raising progress events as they
' go. The cumulo loader needs CargaPolizasCumulos_SQLite to load the policies first. It then
' expands each cumulo row into buildings through the country object, adds them with
' AgregaEdificio, and applies each policy's retention factor to its building range. Both loaders
' do nothing when VersionCompleta is set and NumCorrida is 1.
Imports System.Windows.Forms
Imports R.ClasesGenerales
Imports R.ClasesVarias
Imports R.ClasesFrecuencias
Imports R.ClasesSeveridades
Imports WELTEZO.Seguro
Imports WELTEZO.SiteEffects
Imports WELTEZO.HazardGrid.WELTEZOGridClass
Imports WELTEZO.HazardGrid.WELTEZOGridClass.WELTEZOEnumerations
Imports Microsoft.Data.Sqlite
Imports System.Data.OleDb
Partial Public Class CCartera
#Region "AtributosGlobales"
#End Region

#Region "Methods"



    ''' <summary>
    ''' Opens the Access database at the path in tablaRiesgoNoValuables and reads its fixed table
    ''' TB_RiesgosNoValuables. The counters, message lists and TieneErrores it updates belong to the
    ''' instance and are not reset here, so totals keep growing across calls.
    ''' </summary>
    Public Sub CargaRiesgosNoValuables_rcoreAccess(ByVal tablaRiesgoNoValuables As String, ByVal fechaDeCorte As Date, ByVal listaAmenazas As ArrayList, ByVal paisesAutorizados As Hashtable, ByVal modelosAutorizados As Hashtable, archivoErrores As String, ByVal VersionCompleta As Boolean, Optional ByVal NumCorrida As Integer = 0, Optional ByVal RealizandoEvaluacionEsc As Boolean = False, Optional RealizandoVerificacion As Boolean = False)
        ' With the default NumCorrida of 0 the load always runs; only the first run of a full
        ' version is skipped.
        If VersionCompleta And NumCorrida = 1 Then Exit Sub


        Dim dAcc As New CAdoNet
        Dim NumPolizas As Integer = 0
        TipoErrAd = TipoPoliza.riesgosNoValuables
        Dim tablaRNV As New DataTable

        tablaRNV = dAcc.LeerBDAccess(tablaRiesgoNoValuables, "TB_RiesgosNoValuables")
        ' Any entry in the returned list aborts the load before a single row is read. Each header
        ' problem counts as one global error and is written straight away with mode 0.
        Dim encabezadosRNV As ArrayList = VerificaEncabezadoRiesgoNoValuables(tablaRNV)
        If encabezadosRNV.Count > 0 Then
            For Each Encabezado As String In encabezadosRNV
                mvarErrores.Add("TB_RiesgosNoValuables*" & My.Resources.Idioma.CarteraRiesgosNoValuables & My.Resources.Idioma.PolizasRiesgosNoValuables & Encabezado)
                mvarErroresRiesgosNoValuables.Add(My.Resources.Idioma.PolizasRiesgosNoValuables & Encabezado)
                NumErroresGlobal += 1
            Next
            EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
            tablaRNV.Dispose()
            Exit Sub
        End If

        Dim j As Integer = 0
        ' The Relojito is sized to the row count, and its Dice decides when an Avance event is
        ' worth raising.
        Dim ReloRiesgosNoValuables As New Relojito(tablaRNV.Rows.Count, My.Resources.Idioma.CargandoRiesgosNoValuables)
        NumPolizas = tablaRNV.Rows.Count
        Dim fila As DataRow
        For Each fila In tablaRNV.Rows
            Dim riesgoNoValuable As New DatosRiesgosNoValuables
            ' Llena must run before ValidacionCompleja, because the second call uses
            ' ValorTipoRiesgo that the fill has just set.
            Dim ResultadosLlenadoRiesgosNoValuables As CResultadosValidacion = riesgoNoValuable.Llena(fila)
            Dim ResultadosValidacionCompleja As CResultadosValidacion = riesgoNoValuable.ValidacionCompleja(fechaDeCorte, riesgoNoValuable.ValorTipoRiesgo)
            Dim poliza As String = fila.Item("NUM_POLIZA").ToString.Trim

            ' A row is kept only when both validations report no errors. Each error counts on its
            ' own, so NumErrRiesgosNoValuables counts errors, not rows. For example, a row with 2
            ' fill errors and 1 complex error adds 3 to both NumErroresGlobal and
            ' NumErrRiesgosNoValuables.
            If (ResultadosLlenadoRiesgosNoValuables.Errores.Count = 0 And ResultadosValidacionCompleja.Errores.Count = 0) Then
                RiesgosNoValuables.Add(riesgoNoValuable)
            Else
                For Each Error_ As String In ResultadosLlenadoRiesgosNoValuables.Errores
                    mvarErrores.Add("TB_RiesgosNoValuables*" & My.Resources.Idioma.CarteraRiesgosNoValuables & My.Resources.Idioma.ErrorEnElRegistro & fila.Item("NUM_REGISTRO").ToString & ": " & Error_)
                    mvarErroresRiesgosNoValuables.Add(My.Resources.Idioma.ErrorEnElRegistro & fila.Item("NUM_REGISTRO").ToString & ": " & Error_)
                    NumErroresGlobal += 1
                    NumErrRiesgosNoValuables += 1
                    TieneErrores = True
                Next
                For Each Error_ As String In ResultadosValidacionCompleja.Errores
                    mvarErrores.Add("TB_RiesgosNoValuables*" & My.Resources.Idioma.CarteraRiesgosNoValuables & My.Resources.Idioma.ErrorEnElRegistro & fila.Item("NUM_REGISTRO").ToString & ": " & Error_)
                    mvarErroresRiesgosNoValuables.Add(My.Resources.Idioma.ErrorEnElRegistro & fila.Item("NUM_REGISTRO").ToString & ": " & Error_)
                    NumErroresGlobal += 1
                    NumErrRiesgosNoValuables += 1
                    TieneErrores = True
                Next
            End If
            ' Warnings are reported whether or not the row was accepted.
            For Each Advertencia_ As String In ResultadosLlenadoRiesgosNoValuables.Advertencias
                mvarAdvertencias.Add("TB_RiesgosNoValuables*" & My.Resources.Idioma.CarteraRiesgosNoValuables & My.Resources.Idioma.AdverEnElRegistro & fila.Item("NUM_REGISTRO").ToString & ": " & Advertencia_)
                mvarAdvertenciasRiesgosNoValuables.Add(My.Resources.Idioma.AdverEnElRegistro & fila.Item("NUM_REGISTRO").ToString & ": " & Advertencia_)
                NumAdvertenciasGlobal += 1
            Next
            For Each Advertencia_ As String In ResultadosValidacionCompleja.Advertencias
                mvarAdvertencias.Add("TB_RiesgosNoValuables*" & My.Resources.Idioma.CarteraRiesgosNoValuables & My.Resources.Idioma.AdverEnElRegistro & fila.Item("NUM_REGISTRO").ToString & ": " & Advertencia_)
                mvarAdvertenciasRiesgosNoValuables.Add(My.Resources.Idioma.AdverEnElRegistro & fila.Item("NUM_REGISTRO").ToString & ": " & Advertencia_)
                NumAdvertenciasGlobal += 1
            Next
            j += 1
            NumRevisadasGlobal += 1
            TieneErrores = False

            If ReloRiesgosNoValuables.Dice Then
                ' The Avance payload is pipe-delimited in this order: row index, policy number,
                ' total rows, global errors, global warnings, clock message.
                RaiseEvent Avance(String.Format("{0}|{1}|{2}|{3}|{4}|{5}", j, poliza, tablaRNV.Rows.Count, Me.NumErroresGlobal, Me.NumAdvertenciasGlobal, ReloRiesgosNoValuables.Mensaje(j)), ReloRiesgosNoValuables.AvancePorcentaje(j))
            End If

            RaiseEvent NumeroPolizas(String.Format(My.Resources.Idioma.NumPoliza, (poliza)))
            RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.RegistrosNdeM, (j), (tablaRNV.Rows.Count)), String.Format(My.Resources.Idioma.RegistrosConErrores, (NumErroresGlobal)))
            RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.RegistrosAdvertencia, CStr(NumAdvertenciasGlobal)))
            ' Cancellation is checked after every row. It writes the pending messages and returns
            ' at once, so the summary events are skipped, and rows already accepted stay in
            ' RiesgosNoValuables.
            If Me.Matar Then
                EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
                Exit Sub
            End If
        Next
        RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.TotalRegistros, (NumRevisadasGlobal)), String.Format(My.Resources.Idioma.TotalErrores, (NumErroresGlobal)))
        RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.TotalAdvertencias, (NumAdvertenciasGlobal)))
        ' The first argument, 3, identifies this portfolio kind to the listener; the cumulo loader
        ' sends 4.
        RaiseEvent GeneraConteoErroresXCartera(3, NumErrRiesgosNoValuables, NumPolizas, mvarAdvertenciasRiesgosNoValuables.Count)
        tablaRNV.Dispose()
        mvarTablaRiesgosNoValuables = tablaRiesgoNoValuables
        ' In a normal run the error file is written only on run 2. During a scenario evaluation or
        ' a verification it is written on every call.
        If RealizandoEvaluacionEsc = False And RealizandoVerificacion = False Then
            Select Case NumCorrida
                Case 2
                    EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
            End Select
        Else
            EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
        End If

        TieneErrores = False
        RaiseEvent Avance(String.Format("{0}|{1}|{2}|{3}|{4}|{5}", j, "", tablaRNV.Rows.Count, Me.NumErroresGlobal, Me.NumAdvertenciasGlobal, ReloRiesgosNoValuables.Mensaje(j)), 100.0)
    End Sub

    ''' <summary>
    ''' Reads the cumulo rows from TB_Cumulos in dsCartera, not from the file named by tablaCumulos;
    ''' that path is only stored at the end. rutaArchivo is where the error file goes.
    ''' </summary>
    Public Sub CargaCumulos_SQLite(dsCartera As DataSet, ByVal tablaCumulos As String, ByVal fechaDeCorte As Date, ByVal listaAmenazas As ArrayList, ByVal paisesAutorizados As Hashtable, ByVal modelosAutorizados As Hashtable, EsVerificacion As Boolean, rutaArchivo As String, ByVal VersionCompleta As Boolean, Optional ByVal NumCorrida As Byte = 0, Optional ByVal RealizandoEvaluacionEsc As Boolean = False, Optional RealizandoVerificacion As Boolean = False)
        If VersionCompleta And NumCorrida = 1 Then Exit Sub
        Dim dAcc As New CAdoNet
        Dim NumPolizas As Integer = 0
        TipoErrAd = TipoPoliza.cumulos
        ' Loads the cumulo policies into the instance and returns their header problems. Entries
        ' containing "*" belong to TB_DatosGenerales and the others to TB_Capas; the asterisk is
        ' removed before the text is stored in mvarErroresCumulos.
        Dim encabezadosPolizasCumulos As ArrayList = CargaPolizasCumulos_SQLite(dsCartera, tablaCumulos, fechaDeCorte, False)
        Dim cumulosPolizaCargados As Integer = Me.NumPolizas
        If encabezadosPolizasCumulos.Count > 0 Then
            For Each Encabezado As String In encabezadosPolizasCumulos
                If Encabezado.Contains("*") Then
                    Encabezado = Encabezado.Replace("*", "")
                    mvarErrores.Add("TB_DatosGenerales*" & My.Resources.Idioma.CarteraCumulos & My.Resources.Idioma.PolizasCumulos_ & Encabezado)
                Else
                    mvarErrores.Add("TB_Capas*" & My.Resources.Idioma.CarteraCumulos & My.Resources.Idioma.PolizasCumulos_ & Encabezado)
                End If
                mvarErroresCumulos.Add(Encabezado)
            Next
            ' Here all header problems are added to the error count at once, after the loop,
            ' whereas the TB_Cumulos check below adds one per entry.
            NumErroresGlobal += encabezadosPolizasCumulos.Count
            EscribeErroresAdvertencias(rutaArchivo, TipoErrAd, 0)
            Exit Sub
        End If

        Dim tablaCum As DataTable = dsCartera.Tables("TB_Cumulos")
        Dim encabezadosCumulos As ArrayList = VerificaEncabezadoCumulos(tablaCum)
        If encabezadosCumulos.Count > 0 Then
            For Each Encabezado As String In encabezadosCumulos
                mvarErrores.Add("TB_Cumulos*" & My.Resources.Idioma.CarteraCumulos & My.Resources.Idioma.PolizasCumulos_ & Encabezado)
                mvarErroresCumulos.Add(Encabezado)
                NumErroresGlobal += 1
            Next
            tablaCum.Dispose()
            EscribeErroresAdvertencias(rutaArchivo, TipoErrAd, 0)
            Exit Sub
        End If

        ' A verification stops after the header checks, so it validates only structure and never
        ' expands buildings.
        If EsVerificacion = True Then
            Exit Sub
        End If
        Dim totalCumulos As Integer = Me.NumPolizas
        ' Policies are indexed from 1 to NumPolizas, and only those marked EsCumulo are processed.
        For polizaCum = 1 To totalCumulos
            If Poliza(polizaCum).EsCumulo Then

                Dim j As Integer = 0
                Dim k As Integer = 0
                Dim numEdificio As Integer = 0

                ' Builds a DataTable.Select filter that compares the resolved ID_CONTRATO column
                ' with the policy key as a quoted string. For key ABC1 it gives "<column>= 'ABC1'"
                ' and returns every row of that contract.
                Dim datosEdificios() As DataRow = tablaCum.Select(RegresaValorINges_Esp("ID_CONTRATO", tablaCum.Columns) & "= '" & mvarPolizas(polizaCum).Clave & "'")
                Dim ReloPolizas As New Relojito(datosEdificios.Length, My.Resources.Idioma.CargandoCumulosPoliza & Me.Poliza(polizaCum).Clave)
                ' This local NumPolizas counts cumulo rows across all policies, not policies, and
                ' is the total reported to GeneraConteoErroresXCartera.
                NumPolizas += datosEdificios.Count
                Dim valorTotalCumulo As Double
                numEdificio = 0
                For Each fila In datosEdificios
                    numEdificio += 1

                    Dim cumulo As New DatosCumulo
                    ' The policy type is passed in so the fill can validate the row according to
                    ' that type.
                    Dim ResultadosLlenadoCumulo As CResultadosValidacion = cumulo.Llena(fila, Poliza(polizaCum).Tipo)

                    If ResultadosLlenadoCumulo.Errores.Count = 0 Then
                        Dim edificiosInvalidos As ArrayList = Nothing
                        ' The authorized-countries table is keyed by the cumulo's country.
                        ' SacaEdificiosDeCumulo returns the generated buildings and reports
                        ' rejected ones through edificiosInvalidos.
                        Dim paisCumulo As Ipais = paisesAutorizados.Item(cumulo.Pais)
                        Dim edificiosZona As ArrayList = New ArrayList()
                        edificiosZona = paisCumulo.SacaEdificiosDeCumulo(cumulo, paisesAutorizados, modelosAutorizados, fechaDeCorte, Me.mvarPolizas(polizaCum), cumulo.Ramo, edificiosInvalidos)
                        For Each Error_ As String In edificiosInvalidos
                            mvarErrores.Add("TB_Cumulos*" & My.Resources.Idioma.CarteraCumulos & My.Resources.Idioma.ErrorEnElCumulo & Poliza(polizaCum).Clave & ", Zona " & cumulo.Zona & ": " & Error_)
                            mvarErroresCumulos.Add(My.Resources.Idioma.ErrorEnElCumulo & Poliza(polizaCum).Clave & ", Zona " & cumulo.Zona & ": " & Error_)
                            NumErroresGlobal += 1
                            TieneErrores = True
                        Next

                        valorTotalCumulo += edificiosZona.OfType(Of DatosEdificio).Sum(Function(f) f.ValorInmueble + f.ValorContenidos + f.ValorConsecuenciales + f.ValorConvenio)
                        ' A zone that yields no buildings counts as one error for the row, even
                        ' when the expansion itself reported nothing.
                        If edificiosZona.Count = 0 Then
                            mvarErrores.Add("TB_Cumulos*" & My.Resources.Idioma.NoEsPosibleGenerarEdificiosCumulo & Me.Poliza(polizaCum).Clave & ", Zona " & cumulo.Zona & ", Ramo= " & cumulo.Ramo)
                            mvarErroresCumulos.Add(My.Resources.Idioma.NoEsPosibleGenerarEdificiosCumulo & Me.Poliza(polizaCum).Clave & ",Zona " & cumulo.Zona & ", Ramo= " & cumulo.Ramo)
                            NumErroresGlobal += 1
                            TieneErrores = True
                        Else
                            Dim edifC As Integer = 0
                            For Each edificioCumulo As DatosEdificio In edificiosZona
                                edifC += 1
                                ' A building without coordinates only raises a warning and is left
                                ' out of the portfolio. edifC is its position within the zone and
                                ' numEdificio is the row's position within the policy.
                                If WELTEZO.FileTypes.VBUtils.IsNothing(edificioCumulo.Coordenadas) Then
                                    mvarAdvertencias.Add("TB_Cumulos*" & My.Resources.Idioma.CarteraCumulos & String.Format(My.Resources.Idioma.CoordenadasNulas, edifC, numEdificio, mvarPolizas(polizaCum).Clave))
                                    mvarAdvertenciasCumulos.Add("TB_Cumulos, " & My.Resources.Idioma.CarteraCumulos & String.Format(My.Resources.Idioma.CoordenadasNulas, edifC, numEdificio, mvarPolizas(polizaCum).Clave))
                                    NumAdvertenciasGlobal += 1
                                Else
                                    ' Buildings are added together with their owning policy; this
                                    ' must happen before the retention loop, which walks the
                                    ' policy's EdificioInicial to EdificioFinal range.
                                    AgregaEdificio(edificioCumulo, fechaDeCorte, mvarPolizas(polizaCum))
                                End If
                            Next
                            edifC = 0
                        End If
                    Else
                        For Each Error_ As String In ResultadosLlenadoCumulo.Errores
                            mvarErrores.Add("TB_Cumulos*" & My.Resources.Idioma.CarteraCumulos & My.Resources.Idioma.ErrorEnElCumulo & Poliza(polizaCum).Clave & ", Zona " & cumulo.Zona & ": " & Error_)
                            mvarErroresCumulos.Add(My.Resources.Idioma.ErrorEnElCumulo & Poliza(polizaCum).Clave & ", Zona " & cumulo.Zona & ": " & Error_)
                            NumErroresGlobal += 1
                        Next
                        TieneErrores = True
                    End If
                    j += 1
                    NumRevisadasGlobal += 1
                    ' Unlike the non-valuable loader, NumErrCumulos counts rows that have any
                    ' error. For example, a row with 3 errors adds 3 to NumErroresGlobal but only
                    ' 1 to NumErrCumulos.
                    If TieneErrores Then
                        NumErrCumulos += 1
                    End If
                    TieneErrores = False
                    If ReloPolizas.Dice Then
                        RaiseEvent Avance(ReloPolizas.Mensaje(j), ReloPolizas.AvancePorcentaje(j))
                    End If

                    ' Cancelling here leaves in the middle of a policy, so that policy's retention
                    ' factor is not applied and the country master tables are not closed.
                    If Me.Matar Then
                        EscribeErroresAdvertencias(rutaArchivo, TipoErrAd, 0)
                        Exit Sub
                    End If
                    RaiseEvent NumeroPolizas(String.Format(My.Resources.Idioma.NumPoliza, (Poliza(polizaCum).Clave)))
                    RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.RegistrosNdeM, (j), (datosEdificios.LongLength)), String.Format(My.Resources.Idioma.RegistrosConErrores, (NumErroresGlobal)))
                    RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.RegistrosAdvertencia, CStr(NumAdvertenciasGlobal)))
                Next
                ' The factor is applied once all of the policy's rows have been processed, so it
                ' covers every building added for the policy.
                Dim factorRetenido As Double = mvarPolizas(polizaCum).FactorRetenidoPoliza
                For ed = mvarPolizas(polizaCum).EdificioInicial To (mvarPolizas(polizaCum).EdificioFinal)
                    SetFactorRetencionPoliza(ed, factorRetenido)
                Next
            End If
        Next
        RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.TotalRegistros, (NumRevisadasGlobal)), String.Format(My.Resources.Idioma.TotalErrores, (NumErroresGlobal)))
        RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.TotalAdvertencias, (NumAdvertenciasGlobal)))
        RaiseEvent GeneraConteoErroresXCartera(4, NumErrCumulos, NumPolizas, mvarAdvertenciasCumulos.Count)
        tablaCum.Dispose()
        mvarTablaCumulos = tablaCumulos
        ' Closes the master tables of every authorized country, whether or not any cumulo used it.
        Dim dePais As IDictionaryEnumerator = paisesAutorizados.GetEnumerator
        Dim DI As DictionaryEntry
        Dim miPais As Ipais
        While dePais.MoveNext
            DI = CType(dePais.Current, DictionaryEntry)
            miPais = DI.Value
            miPais.CierraTablasMaestras()
        End While
        ' A normal run 2 writes with mode 2 instead of the mode 0 used everywhere else.
        If RealizandoEvaluacionEsc = False And RealizandoVerificacion = False Then
            Select Case NumCorrida
                Case 2
                    EscribeErroresAdvertencias(rutaArchivo, TipoErrAd, 2)
            End Select
        Else
            EscribeErroresAdvertencias(rutaArchivo, TipoErrAd, 0)
        End If

        TieneErrores = False
        RaiseEvent Avance(My.Resources.Idioma.RegistrosColectivosCargados, 100.0)
        ' AlmacenaAmenazas runs only after a complete load; none of the early exits above reach
        ' it.
        AlmacenaAmenazas(listaAmenazas)
    End Sub

#End Region
End Class
