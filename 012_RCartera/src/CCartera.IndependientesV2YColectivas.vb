' Loads the independent and the collective insurance portfolios into CCartera, validating each
' location record and turning the valid ones into buildings. Independent records are read row by
' row from a SQLite file and all attached to one header policy, while collective records are read
' from a table and matched by NUM_POLIZA to the non-individual policies in the policy list. Both
' methods share the class's error and warning lists, the global counters and the Matar flag, which
' ends loading early but still writes the error file. Run numbers 1 and 2 split records by the
' RESERVA column, and each method ends by writing errors and calling AlmacenaAmenazas.
Option Strict Off

Imports R.ClasesVarias
Imports R.ClasesGenerales
Imports WELTEZO.Seguro
Imports WELTEZO.HazardGrid
Imports System.Windows.Forms

Partial Public Class CCartera

    ''' <summary>
    ''' Reads every row of the SQLite portfolio and checks its header, model, sums and RESERVA
    ''' value, then builds a DatosEdificio from each row that passes. Rows with no validation errors
    ''' become buildings of one shared header policy, which is added once all rows have been read.
    ''' </summary>
    Public Sub CargaIndependientes_miniR_SQLite_V2(fileDB As String, fechaDeCorte As Date, listaAmenazas As ArrayList, paisesAutorizados As Hashtable, modelosAutorizados As Hashtable, _
                                                   archivoErrores As String, nombreTablaInd As String, Optional ByVal NumCorrida As Integer = 0, _
                                                   Optional ByVal RealizandoEvaluacionEsc As Boolean = False, Optional ByVal RealizandoVerificacion As Boolean = False, _
                                                   Optional lstRamos As Hashtable = Nothing)
        Dim tablaIndependientes As String
        Dim columnasTablaIndependientes As DataColumnCollection
        TipoErrAd = TipoPoliza.independiente
        ' nombreTablaInd only labels the error messages; when it is Nothing the label falls back
        ' to TB_Incisos.
        If IsNothing(nombreTablaInd) = False Then
            tablaIndependientes = nombreTablaInd
        Else
            tablaIndependientes = "TB_Incisos"
        End If

        Dim c As CabezaPoliza
        Dim numIndependientes, numRegistro As Integer
        Dim numRegistrosTotales As Integer
        Dim dr As DataRow
        Dim NumPoliza As String
        Dim ramo As String
        Dim rel As Relojito

        Dim sumaLM As Double = 0
        Dim sumaVA As Double = 0
        Dim de As DatosEdificio
        Dim ResVal As CResultadosValidacion

        ' The schema of the first table gives the column set used both for the header check and
        ' for resolving column names in each row.
        dsCartera = getSchemaSQLite(fileDB)
        columnasTablaIndependientes = dsCartera.Tables(0).Columns

        GC.Collect()
        ' A bad header stops the whole load, so no row is read and the header errors count only
        ' toward the global total, not NumErrIndependientes.
        Dim ErroresEncabezado As ArrayList = VerificaEncabezadoDeTabla(modelosAutorizados, columnasTablaIndependientes)
        If ErroresEncabezado.Count > 0 Then
            'si hay errores en el encabezado entonces no son correctos los encabezados
            'y por tanto no vale la pena revisar el contenido de las columnas
            For Each err As String In ErroresEncabezado
                ' Entries in mvarErrores carry the table name and a "*" before the message, while
                ' the per-portfolio list keeps the message alone.
                mvarErrores.Add(tablaIndependientes & "*" & My.Resources.Idioma.CarteraIndependiente & My.Resources.Idioma.PolizasIndependientes_ & err)
                mvarErroresIndependientes.Add(My.Resources.Idioma.PolizasIndependientes_ & err)
                NumErroresGlobal += 1
            Next
            EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
        Else
            ' All independent buildings hang from this single Individual header policy.
            c = New CabezaPoliza(TiposPoliza.Individual, "INDEP", "INDEP", False)
            numRegistro = 0
            numIndependientes = 0
            ' The record count fixes how many rows the loop below pulls from the reader and sizes
            ' the progress clock.
            numRegistrosTotales = getNumberOfRecordsSQLite(fileDB)
            rel = New Relojito(numRegistrosTotales, My.Resources.Idioma.CargandoIndependientes)

            sumaLM = 0
            sumaVA = 0
            'Revisamos los límites de las polizas independientes
            openConnectionSQlite(fileDB)
            ' The query names TB_INCISOS directly, independent of tablaIndependientes.
            executeReader("SELECT * FROM TB_INCISOS")
            For numrow As Integer = 0 To (numRegistrosTotales - 1)
                dr = getDataRowSqlite()
                NumPoliza = ""
                ' Each column name is passed through RegresaValorINges_Esp with the schema columns
                ' before indexing the row.
                NumPoliza = dr(RegresaValorINges_Esp("NUM_POLIZA", columnasTablaIndependientes)).ToString.Trim
                ramo = ""
                ramo = dr(RegresaValorINges_Esp("RAMO", columnasTablaIndependientes)).ToString.Trim

                ' A RAMO outside the authorized models is reported and the row is skipped without
                ' validation or counting.
                If modelosAutorizados.Contains(ramo) = False Then
                    mvarErrores.Add(tablaIndependientes & "*" & My.Resources.Idioma.CarteraIndependiente & _
                                    String.Format(My.Resources.Idioma.ElRegistroNoEstaDentroModelosAutorizados, dr("NUM_REGISTRO").ToString))
                    mvarErroresIndependientes.Add(String.Format(My.Resources.Idioma.ElRegistroNoEstaDentroModelosAutorizados, dr("NUM_REGISTRO").ToString))
                    NumErroresGlobal += 1
                    NumErrIndependientes += 1
                    TieneErrores = True
                    ' Matar is polled here and after each validated row; the error file is written
                    ' before leaving so nothing collected is lost.
                    If Me.Matar = True Then
                        EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
                        Exit Sub
                    End If
                Else
                    Try
                        ' Example: limits 100+50+0+0 give sumaLM 150, and insurable values
                        ' 120+20+0+0 give sumaVA 140, so 150 > 140 rejects the row.
                        sumaLM = CDbl(dr(RegresaValorINges_Esp("INM_LIMITE_MAXIMO", columnasTablaIndependientes))) + _
                                    CDbl(dr(RegresaValorINges_Esp("CONT_LIMITE_MAXIMO", columnasTablaIndependientes))) + _
                                    CDbl(dr(RegresaValorINges_Esp("CONSEC_LIMITE_MAXIMO", columnasTablaIndependientes))) + _
                                    CDbl(dr(RegresaValorINges_Esp("CONVENIO_LIMITE_MAXIMO", columnasTablaIndependientes)))

                        sumaVA = CDbl(dr(RegresaValorINges_Esp("INM_VALOR_ASEGURABLE", columnasTablaIndependientes))) + _
                                    CDbl(dr(RegresaValorINges_Esp("CONT_VALOR_ASEGURABLE", columnasTablaIndependientes))) + _
                                    CDbl(dr(RegresaValorINges_Esp("CONSEC_VALOR_ASEGURABLE", columnasTablaIndependientes))) + _
                                    CDbl(dr(RegresaValorINges_Esp("CONVENIO_VALOR_ASEGURABLE", columnasTablaIndependientes)))

                    Catch ex As Exception
                        ' If any of the eight columns is missing or not numeric both sums are
                        ' zero, so the comparison below lets the row through.
                        sumaLM = 0
                        sumaVA = 0
                        'no se encontraron estos campos en el encabezado
                    End Try

                    ' A row whose limits exceed its insurable value is reported and dropped; it is
                    ' neither validated nor counted as reviewed.
                    If sumaLM > sumaVA Then 'revisamos sumas aseguradas mayor que valor asegurable
                        mvarErrores.Add("TB_Incisos*" & My.Resources.Idioma.CarteraIndependiente & String.Format(My.Resources.Idioma.SumaAsegMayorValAseg, NumPoliza))
                        mvarErroresIndependientes.Add(String.Format(My.Resources.Idioma.SumaAsegMayorValAseg, NumPoliza))
                        NumErroresGlobal += 1
                        NumErrIndependientes += 1
                        TieneErrores = True
                    Else
                        sumaLM = 0
                        sumaVA = 0
                        ' RESERVA is only read for runs 1 and 2; with NumCorrida 0 every row goes
                        ' straight to validation.
                        If NumCorrida <> 0 Then
                            Dim Reserva As Byte = 0
                            Try
                                ' TryParse leaves Reserva at 0 for text that is not a byte, such
                                ' as "abc" or "300", so run 1 would skip such a row.
                                Byte.TryParse(CStr(dr(RegresaValorINges_Esp("RESERVA", columnasTablaIndependientes))), Reserva)
                            Catch ex As Exception
                                mvarErrores.Add(tablaIndependientes & "*" & My.Resources.Idioma.CarteraIndependiente & _
                                                String.Format(My.Resources.Idioma.NoCampoReserva, NumPoliza))
                                mvarErroresIndependientes.Add(String.Format(My.Resources.Idioma.NoCampoReserva, NumPoliza))
                                NumErroresGlobal += 1
                                NumErrIndependientes += 1
                                ' Reaching here means reading the RESERVA column threw, and the
                                ' row is skipped after being reported.
                                Continue For
                            End Try

                            ' Scenario evaluation and verification load every record. Otherwise
                            ' run 2 skips records with Reserva = 1 and run 1 those with Reserva = 0
                            ' before validation, and they are not counted as reviewed or shown in
                            ' progress.
                            If RealizandoEvaluacionEsc = False And RealizandoVerificacion = False Then
                                Select Case NumCorrida
                                    Case 2
                                        If Reserva = 1 Then Continue For
                                    Case 1
                                        If Reserva = 0 Then Continue For
                                End Select
                            End If

                        End If

                        de = New DatosEdificio(ramo)
                        ' Validation fills the building and returns separate error and warning
                        ' lists for this row.
                        ResVal = de.LlenaEdificioAccess(dr, fechaDeCorte, c, paisesAutorizados, modelosAutorizados)
                        If ResVal.Errores.Count = 0 Then
                            ' Only rows with no validation errors become buildings of the shared
                            ' header policy c.
                            AgregaEdificio(de, fechaDeCorte, c)
                        Else
                            For Each err As String In ResVal.Errores
                                mvarErrores.Add(tablaIndependientes & "*" & My.Resources.Idioma.CarteraIndependiente & My.Resources.Idioma.ErrorEnElRegistro & dr("NUM_REGISTRO").ToString & ": " & err)
                                mvarErroresIndependientes.Add(My.Resources.Idioma.ErrorEnElRegistro & dr("NUM_REGISTRO").ToString & ": " & err)
                                NumErroresGlobal += 1
                                NumErrIndependientes += 1
                                TieneErrores = True
                            Next
                        End If

                        'salvar advertencias en tanto NO se tiene su pantalla de revisión
                        For Each adv As String In ResVal.Advertencias
                            ' Warnings are stored with the same "table*message" pattern and are
                            ' kept even when the row had errors.
                            mvarAdvertencias.Add(tablaIndependientes & "*" & My.Resources.Idioma.CarteraIndependiente & _
                                                 My.Resources.Idioma.AdverEnElRegistro & dr("NUM_REGISTRO").ToString & ": " & adv)
                            mvarAdvertenciasIndependientes.Add(My.Resources.Idioma.AdverEnElRegistro & dr("NUM_REGISTRO").ToString & ": " & adv)
                            NumAdvertenciasGlobal += 1
                        Next

                        ' Rows that reached validation are counted whether or not they produced
                        ' errors, so numIndependientes also drives the progress percentage.
                        numIndependientes += 1
                        NumRevisadasGlobal += 1
                        ' TieneErrores is cleared per row, so it only reflects the row being
                        ' processed.
                        TieneErrores = False

                        ' rel.Dice decides when a progress event is worth raising, which keeps
                        ' events from firing on every row.
                        If rel.Dice Then RaiseEvent Avance(rel.Mensaje(numIndependientes), rel.AvancePorcentaje(numIndependientes))

                        If Me.Matar = True Then
                            EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
                            Exit Sub
                        End If
                    End If

                End If
            Next
            dr = Nothing

            ClearMemory()
            GC.Collect()
            ' The first argument 1 marks the independent portfolio; the total passed is every row
            ' in the file, including skipped ones.
            RaiseEvent GeneraConteoErroresXCartera(1, NumErrIndependientes, numRegistrosTotales, CInt(mvarAdvertenciasIndependientes.Count))
            ' The header policy is added only after all its buildings have been attached.
            AgregaPoliza(c)
            mvarTablaIndependientes = "TB_Incisos"
            ' Run 1 writes with its own run number and run 2 with 0; with NumCorrida 0 and neither
            ' evaluation nor verification, no error file is written here.
            If RealizandoEvaluacionEsc = False And RealizandoVerificacion = False Then
                Select Case NumCorrida
                    Case 1
                        EscribeErroresAdvertencias(archivoErrores, TipoErrAd, NumCorrida)
                    Case 2
                        EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
                End Select
            Else
                EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
            End If

            TieneErrores = False
            RaiseEvent Avance(My.Resources.Idioma.RegistrosIndependientesCargados, 100)
            ' The hazard list is stored last, after the buildings are in place.
            AlmacenaAmenazas(listaAmenazas)
        End If
    End Sub


    ''' <summary>
    ''' Loads collective policies, merges their errors and warnings, then reads TB_Incisos and turns
    ''' each row of every non-individual policy into a building of that policy. The retention factor
    ''' of each policy is then copied to its buildings.
    ''' </summary>
    Public Sub CargaColectivas(ByVal tablaColectivas As String, ByVal fechaDeCorte As Date, ByVal listaAmenazas As ArrayList, _
                               ByVal paisesAutorizados As Hashtable, ByVal modelosAutorizados As Hashtable, ByVal ArchivoErrores As String, _
                               ByVal VersionCompleta As Boolean, Optional ByVal NumCorrida As Byte = 0, Optional ByVal RealizandoEvalEsc As Boolean = False, _
                               Optional ByVal RealizandoVerificacion As Boolean = False)

        ' As New Integer starts NunIncisos at 0; it accumulates the rows matched to collective
        ' policies.
        Dim ado As New CAdoNet,
            NunIncisos As New Integer

        TipoErrAd = TipoPoliza.colectiva

        Dim errs As New ArrayList, advs As New ArrayList

        ' CargaPolizasColectivas returns its errors and warnings in errs and advs, which are
        ' merged into the class lists below.
        CargaPolizasColectivas(tablaColectivas, fechaDeCorte, errs, advs, VersionCompleta, NumCorrida, RealizandoEvalEsc, RealizandoVerificacion)

        Dim NumPoliza, NumPolizaInciso, ramo As String
        Dim r As Double
        Dim c As Integer
        Dim rels(), reli As DataRow

        If errs.Count > 0 Then
            For Each err As String In errs
                ' A message that already contains "*" is taken as carrying its table prefix;
                ' otherwise TB_Incisos and the collective label are prepended.
                If err.Contains("*") Then
                    mvarErrores.Add(err)
                    mvarErroresColectivas.Add(err.Replace("*", ""))
                Else
                    mvarErrores.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & err)
                    mvarErroresColectivas.Add(My.Resources.Idioma.CarteraColectiva & err)
                End If
            Next
            NumErroresGlobal += errs.Count
            NumErrColectivas += errs.Count
            TieneErrores = True
        End If

        If advs.Count > 0 Then
            For Each err As String In advs
                If err.Contains("*") Then
                    mvarAdvertencias.Add(err)
                    mvarAdvertenciasColectivas.Add(err.Replace("*", ""))
                Else
                    ' Warnings without a prefix get a fixed descriptive label in place of a table
                    ' name.
                    mvarAdvertencias.Add("Tablas de pólizas colectivas" & "*" & My.Resources.Idioma.CarteraColectiva & err)
                    mvarAdvertenciasColectivas.Add(My.Resources.Idioma.CarteraColectiva & err)
                End If
            Next
            NumAdvertenciasGlobal += advs.Count
        End If

        Dim dt As DataTable = ado.LeerBDAccess(tablaColectivas, "TB_Incisos")

        Dim Errores As ArrayList = VerificaEncabezadoDeTabla(modelosAutorizados, dt.Columns)

        Dim rel As Relojito

        ' As with independents, a bad header skips every row, disposes the table and writes only
        ' the header errors.
        If Errores.Count > 0 Then
            'si hay errores en el encabezado entonces no son correctos los encabezados
            'y por tanto no vale la pena revisar el contenido de las columnas
            For Each err As String In Errores
                mvarErrores.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & My.Resources.Idioma.PolizasColectivas & err)
                mvarErroresColectivas.Add(My.Resources.Idioma.PolizasColectivas & err)
                NumErroresGlobal += 1
            Next
            dt.Dispose()
            EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd, 0)
        Else
            c = 0

            ' The progress clock is sized by all rows in TB_Incisos, while c below restarts for
            ' each policy.
            rel = New Relojito(CLng(dt.Rows.Count), My.Resources.Idioma.CargandoColectivas)

            ' Policies are indexed from 1, and Individual ones are passed over so only collective
            ' policies receive rows.
            For j As Integer = 1 To NumPolizas()
                c = 0    ' lo reinicializamos para cada poliza
                If Poliza(j).Tipo <> TiposPoliza.Individual Then  'sólo checamos las pólizas colectivas
                    NumPoliza = mvarPolizas(j).Clave
                    'Buscamos los registros que correspondan a cada poliza
                    rels = dt.Select("NUM_POLIZA = '" & If(mvarPolizas(j).Clave, "").Replace("'", "''") & "'")
                    ' The matched count is taken before RESERVA filtering, so the final report
                    ' counts skipped rows too.
                    NunIncisos += rels.Count
                    For Each reli In rels
                        NumPolizaInciso = reli("NUM_POLIZA").ToString.Trim
                        ramo = reli("RAMO").ToString.Trim
                        Dim de As New DatosEdificio(ramo)
                        ' Validation runs before the RESERVA check, so a row skipped by run
                        ' filtering is still validated but its results are discarded.
                        Dim ResVal As CResultadosValidacion = de.LlenaEdificioAccess(reli, fechaDeCorte, mvarPolizas(j), paisesAutorizados, modelosAutorizados)

                        Dim Reserva As Byte

                        Try
                            ' RESERVA is indexed by its literal name here; a missing column throws
                            ' and the row is reported and skipped.
                            Byte.TryParse(CStr(reli("RESERVA")), Reserva)
                        Catch ex As Exception
                            mvarErrores.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & _
                                            String.Format(My.Resources.Idioma.NoCampoReserva, NumPolizaInciso))
                            mvarErroresColectivas.Add(String.Format(My.Resources.Idioma.NoCampoReserva, NumPolizaInciso))
                            NumErroresGlobal += 1
                            NumErrColectivas += 1
                            Continue For ' el caso en que no existe la columna
                        End Try

                        ' Run filtering applies only when VersionCompleta is set; otherwise every
                        ' matched row is loaded.
                        If VersionCompleta = True Then

                            If RealizandoEvalEsc = False And RealizandoVerificacion = False Then
                                Select Case NumCorrida
                                    Case 2
                                        If Reserva = 1 Then Continue For
                                    Case 1
                                        If Reserva = 0 Then Continue For
                                End Select
                            End If

                        End If

                        If ResVal.Errores.Count = 0 Then
                            ' Valid rows become buildings of the policy being walked, not of a
                            ' shared header.
                            AgregaEdificio(de, fechaDeCorte, mvarPolizas(j))
                        Else
                            For Each err As String In ResVal.Errores
                                mvarErrores.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & My.Resources.Idioma.ErrorEnElRegistro & reli("NUM_REGISTRO").ToString & ": " & err)
                                mvarErroresColectivas.Add(My.Resources.Idioma.ErrorEnElRegistro & reli("NUM_REGISTRO").ToString & ": " & err)
                                NumErroresGlobal += 1
                                TieneErrores = True
                                NumErrColectivas += 1
                            Next
                        End If

                        'salvar advertencias en tanto NO se tiene su pantalla de revisión
                        For Each adv As String In ResVal.Advertencias
                            mvarAdvertencias.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & _
                                  My.Resources.Idioma.AdverEnElRegistro & reli("NUM_REGISTRO").ToString & ": " & adv)
                            mvarAdvertenciasColectivas.Add(My.Resources.Idioma.AdverEnElRegistro & reli("NUM_REGISTRO").ToString & ": " & adv)
                            NumAdvertenciasGlobal += 1
                        Next

                        ' c counts rows handled for the current policy and feeds the "N of M"
                        ' message against rels.LongLength.
                        c += 1

                        NumRevisadasGlobal += 1
                        TieneErrores = False

                        If rel.Dice Then
                            RaiseEvent Avance(rel.Mensaje(c), rel.AvancePorcentaje(c))
                        End If

                        RaiseEvent NumeroPolizas(String.Format(My.Resources.Idioma.NumPoliza, NumPoliza))
                        ' Example: the third of eight rows of a policy reports 3 of 8 together
                        ' with the running global error count.
                        RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.RegistrosNdeM, c, rels.LongLength), String.Format(My.Resources.Idioma.RegistrosConErrores, NumErroresGlobal))
                        RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.RegistrosAdvertencia, CStr(NumAdvertenciasGlobal)))

                        If Me.Matar = True Then
                            EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd, 0)
                            Exit Sub
                        End If
                    Next

                    ' Each building from EdificioInicial to EdificioFinal of the policy gets the
                    ' policy's retained factor, applied after all its rows are loaded.
                    r = mvarPolizas(j).FactorRetenidoPoliza
                    For edif As Integer = mvarPolizas(j).EdificioInicial To mvarPolizas(j).EdificioFinal
                        SetFactorRetencionPoliza(edif, r)
                    Next

                End If
            Next

            RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.TotalRegistros, NumRevisadasGlobal), String.Format(My.Resources.Idioma.TotalErrores, NumErroresGlobal))
            RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.TotalAdvertencias, NumAdvertenciasGlobal))
            ' The first argument 2 marks the collective portfolio.
            RaiseEvent GeneraConteoErroresXCartera(2, NumErrColectivas, NunIncisos, CInt(mvarAdvertenciasColectivas.Count))

            ' The source table name is kept for later use by the class.
            mvarTablaColectivas = tablaColectivas

            ' The error file is written with the same rule as for independents: run 1 passes its
            ' number, run 2 and evaluation or verification pass 0.
            If RealizandoEvalEsc = False And RealizandoVerificacion = False Then
                Select Case NumCorrida
                    Case 1
                        EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd, NumCorrida)
                    Case 2
                        EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd, 0)
                End Select
            Else
                EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd, 0)
            End If

            TieneErrores = False
            RaiseEvent Avance(My.Resources.Idioma.RegistrosColectivosCargados, 100)
            ' As with independents, the hazard list is stored only after all buildings have been
            ' added.
            AlmacenaAmenazas(listaAmenazas)
        End If
    End Sub

End Class
