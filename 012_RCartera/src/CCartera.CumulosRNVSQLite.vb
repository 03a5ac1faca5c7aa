Option Strict Off
Option Explicit On

Imports System.IO
Imports WELTEZO.Seguro
Imports WELTEZO.Geometria
Imports WELTEZO.HazardGrid
Imports R.ClasesVarias
Imports R.ClasesGenerales
Imports Microsoft.VisualBasic.FileIO
Imports System.Threading

Imports WELTEZO.FileTypes
Imports Microsoft.Data.Sqlite
Imports System.Text

Partial Public Class CCartera

    'Variables  por CABEZA
    'Variables recibidas apartir de 2016

    'Cambio 8.1

    Private Function CargaPolizasCumulos_SQLite(ByVal dsCartera As DataSet, ByVal tablaCumulos As String, ByVal fechaCorte As Date, Optional ByVal DesdeCumulosNuevo As Boolean = False) As ArrayList
        ' Returns the error lines of all policies, each prefixed with the formatted policy key; a
        ' policy with any error is skipped, but it still counts toward progress.
        Dim adoNet As New R.ClasesGenerales.CAdoNet
        Dim CuantosErroresHayEnPoliza As New ArrayList
        Dim TB_DatosGenerales As New DataTable
        ' DataSet.Tables returns Nothing for an unknown name, so a missing TB_DatosGenerales makes
        ' the loop below throw.
        TB_DatosGenerales = dsCartera.Tables("TB_DatosGenerales")

        Dim TB_Capas As New DataTable
        TB_Capas = dsCartera.Tables("TB_Capas")

        Dim CPolizas As Integer = 0

        For Each rowDatosGenerales As DataRow In TB_DatosGenerales.Rows
            Dim ErroresEnPoliza_EnCumulos As New ArrayList
            ' The trimmed, upper-cased contract id becomes the policy key and the value used to
            ' filter TB_Capas.
            Dim ClaveCumulo As String = rowDatosGenerales(RegresaValorINges_Esp("ID_CONTRATO", TB_DatosGenerales.Columns)).ToString.Trim.ToUpper

            Dim tipo As TiposPoliza


            Dim SoloTipo As String = rowDatosGenerales(RegresaValorINges_Esp("TIPO", TB_DatosGenerales.Columns)).ToString.Trim
            'Tipos de Poliza
            ' 3//Agrupada - 2//semi agrupada - 1//Independiente
            Select Case SoloTipo

                ' The match is exact, so a value in other casing such as "agrupada" falls to Case
                ' Else. The error is recorded, but tipo keeps the enum's default and the checks
                ' below still run, so they may add more errors.
                Case "Agrupada"
                    tipo = TiposPoliza.agrupada

                Case "Semiagrupada"
                    tipo = TiposPoliza.semiagrupada

                Case "Independiente"
                    tipo = TiposPoliza.independiente
                Case Else
                    ErroresEnPoliza_EnCumulos.Add(My.Resources.Idioma.NoSeReconoceElTipoDePoliza & SoloTipo & "*")

            End Select

            Dim CRamo As String = rowDatosGenerales(RegresaValorINges_Esp("RAMO", TB_DatosGenerales.Columns)).ToString.Trim.ToUpper

            Dim FechaIni As Date = fechaCorte
            ' Both values are replaced at once by the calendar year of fechaCorte: a cut date in
            ' year Y gives January 1 to December 31 of Y.
            Dim FechaFin As Date = fechaCorte.AddDays(2)

            'Cambiado el 2/Ago/2011
            FechaIni = New Date(fechaCorte.Year, 1, 1)
            ' These year bounds apply only when DesdeCumulosNuevo is False; otherwise the row's
            ' own dates are used.
            FechaFin = New Date(fechaCorte.Year, 12, 31)
            'Tomar las capas correspondientes la x
            Dim rowsCapas() As DataRow = TB_Capas.Select(RegresaValorINges_Esp("ID_CONTRATO", TB_DatosGenerales.Columns) & "=" & "'" & ClaveCumulo.Replace("'", "''") & "'")

            ' The layer filter resolves the ID_CONTRATO name against TB_DatosGenerales columns and
            ' applies it to TB_Capas, doubling single quotes so a key with an apostrophe stays a
            ' valid literal. An agrupada policy must have at least two layer rows.
            If tipo = TiposPoliza.agrupada And rowsCapas.Length < 2 Then
                ErroresEnPoliza_EnCumulos.Add(My.Resources.Idioma.LaPolizaAgrupadaTieneMenosCapas)
            End If

            ' The fourth constructor argument is the EsCumulo flag, as AgregaPoliza shows, so
            ' every head loaded here is marked True.
            Dim unaCabezaPoliza As New CabezaPoliza(tipo, ClaveCumulo, CRamo, True)

            ' Agrupada, semiagrupada and unrecognized types take every valid layer. Null
            ' retention, limit and coinsurance become 0, and a null layer number becomes an empty
            ' string.
            If tipo <> TiposPoliza.independiente Then
                For Each rowCapas As DataRow In rowsCapas
                    Dim unaCapa As New Capa

                    unaCapa.Retencion = VBUtils.IIf(VBUtils.IsDBNull(rowCapas(RegresaValorINges_Esp("RETENCION", TB_Capas.Columns))), 0, rowCapas(RegresaValorINges_Esp("RETENCION", TB_Capas.Columns)))
                    unaCapa.Limite = VBUtils.IIf(VBUtils.IsDBNull(rowCapas(RegresaValorINges_Esp("LIMITEMAXIMO", TB_Capas.Columns))), 0, rowCapas(RegresaValorINges_Esp("LIMITEMAXIMO", TB_Capas.Columns)))
                    unaCapa.Coaseguro = VBUtils.IIf(VBUtils.IsDBNull(rowCapas(RegresaValorINges_Esp("COASEGURO", TB_Capas.Columns))), 0, rowCapas(RegresaValorINges_Esp("COASEGURO", TB_Capas.Columns)))
                    unaCapa.NumeroCapa = VBUtils.IIf(VBUtils.IsDBNull(rowCapas(RegresaValorINges_Esp("NUMEROCAPA", TB_Capas.Columns))), "", rowCapas(RegresaValorINges_Esp("NUMEROCAPA", TB_Capas.Columns)))
                    Dim erroresCapa As ArrayList = unaCapa.ValidaCapa(tipo)
                    If erroresCapa.Count > 0 Then
                        ' ValidaCapa is called a second time to get the list to append. A layer
                        ' with errors is not attached, but its errors later drop the whole policy.
                        ErroresEnPoliza_EnCumulos.AddRange(unaCapa.ValidaCapa(tipo))
                    Else
                        unaCabezaPoliza.AgregaCapa(unaCapa)
                    End If


                Next
            Else

                ' An independent policy takes layers only for DesdeCumulosNuevo. Each valid row is
                ' written into Capas(1), so with three valid rows the third one stays.
                If DesdeCumulosNuevo Then

                    For Each rowCapas As DataRow In rowsCapas
                        Dim unaCapa As New Capa
                        unaCapa.Retencion = VBUtils.IIf(VBUtils.IsDBNull(rowCapas(RegresaValorINges_Esp("RETENCION", TB_Capas.Columns))), 0, rowCapas(RegresaValorINges_Esp("RETENCION", TB_Capas.Columns)))
                        unaCapa.Limite = VBUtils.IIf(VBUtils.IsDBNull(rowCapas(RegresaValorINges_Esp("LIMITEMAXIMO", TB_Capas.Columns))), 0, rowCapas(RegresaValorINges_Esp("LIMITEMAXIMO", TB_Capas.Columns)))
                        unaCapa.Coaseguro = VBUtils.IIf(VBUtils.IsDBNull(rowCapas(RegresaValorINges_Esp("COASEGURO", TB_Capas.Columns))), 0, rowCapas(RegresaValorINges_Esp("COASEGURO", TB_Capas.Columns)))
                        unaCapa.NumeroCapa = VBUtils.IIf(VBUtils.IsDBNull(rowCapas(RegresaValorINges_Esp("NUMEROCAPA", TB_Capas.Columns))), "", rowCapas(RegresaValorINges_Esp("NUMEROCAPA", TB_Capas.Columns)))

                        Dim erroresCapa As ArrayList = unaCapa.ValidaCapa(tipo)
                        If erroresCapa.Count > 0 Then
                            ErroresEnPoliza_EnCumulos.AddRange(unaCapa.ValidaCapa(tipo))
                        Else
                            unaCabezaPoliza.Capas(1) = unaCapa
                        End If
                    Next
                End If
            End If ' tipo
            ' Head-level validation runs even after layer errors, so one policy can report both
            ' kinds.
            ErroresEnPoliza_EnCumulos.AddRange(unaCabezaPoliza.Valida(tipo))
            Dim prefijoPoliza As String = String.Format(My.Resources.Idioma.PolizaN, unaCabezaPoliza.Clave)

            If ErroresEnPoliza_EnCumulos.Count > 0 Then
                For Each Linea As String In ErroresEnPoliza_EnCumulos
                    CuantosErroresHayEnPoliza.Add(prefijoPoliza + Linea)
                Next

            Else
                If DesdeCumulosNuevo Then
                    ' A null or non-date FECHAINICIO or FECHAFIN makes Convert.ToDateTime throw,
                    ' which ends the whole load. .Date drops the time of day.
                    Dim Xini As Date = Convert.ToDateTime(rowDatosGenerales(RegresaValorINges_Esp("FECHAINICIO", TB_DatosGenerales.Columns)))
                    Dim Xfin As Date = Convert.ToDateTime(rowDatosGenerales(RegresaValorINges_Esp("FECHAFIN", TB_DatosGenerales.Columns)))
                    unaCabezaPoliza.SetFechas(Xini.Date, Xfin.Date)
                Else
                    unaCabezaPoliza.SetFechas(FechaIni, FechaFin)
                End If

                AgregaPoliza(unaCabezaPoliza)

            End If
            CPolizas += 1

            ' Percent of rows processed: the 3rd of 12 rows reports 25. With no rows the loop does
            ' not run, and only the final 100 is raised.
            RaiseEvent Avance(My.Resources.Idioma.CargandoPolizasCumulos, CDbl(CPolizas) / TB_DatosGenerales.Rows.Count * 100.0)
        Next

        RaiseEvent Avance(My.Resources.Idioma.CargandoPolizasCumulos, 100)

        Return CuantosErroresHayEnPoliza

    End Function

    ''' <summary>
    ''' Adds each valid TB_RiesgosNoValuables row to RiesgosNoValuables. It updates the global and
    ''' per-table error and warning counters and lists, and writes the error file for the current
    ''' run.
    ''' </summary>
    Public Sub CargaRiesgosNoValuables_SQLite(ByVal dsCartera As DataSet, ByVal tablaRiesgoNoValuables As String, ByVal fechaDeCorte As Date, ByVal listaAmenazas As ArrayList, ByVal paisesAutorizados As Hashtable, ByVal modelosAutorizados As Hashtable, ByVal archivoErrores As String, ByVal VersionCompleta As Boolean, Optional ByVal NumCorrida As Byte = 0, Optional ByVal RealizandoEvaluacionEsc As Boolean = False, Optional ByVal RealizandoVerificacion As Boolean = False)
        Dim adoNet As New R.ClasesGenerales.CAdoNet
        Dim CuantosRiesgosDependientes As Integer = 0

        ' TipoErrAd is set before the early exit below and tells EscribeErroresAdvertencias which
        ' section is written. With VersionCompleta on run 1, the method returns before reading any
        ' row.
        TipoErrAd = CCartera.TipoPoliza.riesgosNoValuables
        '------En la corrida 1 no valida Riesgos No Valuables-------------
        If VersionCompleta = True And NumCorrida = 1 Then

            Exit Sub
        End If

        Dim dt As New DataTable
        dt = dsCartera.Tables("TB_RiesgosNoValuables")

        ' Any header message stops the load: each message is logged as an error, the file is
        ' written with record 0 and no rows are read.
        Dim MensajesEncabezado As ArrayList = VerificaEncabezadoRiesgoNoValuables(dt)

        Dim numRegistro As Integer

        '*****************Verifica encabezado***********
        If MensajesEncabezado.Count > 0 Then
            For Each msj As String In MensajesEncabezado
                mvarErrores.Add("TB_RiesgosNoValuables" & "*" & My.Resources.Idioma.CarteraRiesgosNoValuables & My.Resources.Idioma.PolizasRiesgosNoValuables & msj)
                mvarErroresRiesgosNoValuables.Add(My.Resources.Idioma.PolizasRiesgosNoValuables & msj)
                NumErroresGlobal += 1
            Next

            Call EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
            dt.Dispose()
            Exit Sub

        End If
        '*********************************************************

        numRegistro = 0
        ' rr.Dice() decides when an Avance event is raised, with the message and percentage rr
        ' computes for numRegistro.
        Dim rr As New Relojito(dt.Rows.Count, My.Resources.Idioma.CargandoRiesgosNoValuables)


        CuantosRiesgosDependientes = dt.Rows.Count

        For Each rowX As DataRow In dt.Rows


            Dim NvoRiesgoNValble As DatosRiesgosNoValuables = New DatosRiesgosNoValuables
            Dim ValidacionSinc As R.ClasesGenerales.CResultadosValidacion = NvoRiesgoNValble.Llena(rowX)
            ' ValidacionCompleja runs after Llena on the same object, so it sees what Llena
            ' stored, including the ValorTipoRiesgo passed to it with fechaDeCorte.
            Dim ValidacionCompleja As R.ClasesGenerales.CResultadosValidacion = NvoRiesgoNValble.ValidacionCompleja(fechaDeCorte, NvoRiesgoNValble.ValorTipoRiesgo)
            Dim ConsecutivoPoliza As String = rowX(RegresaValorINges_Esp("NUM_POLIZA", dt.Columns)).ToString.Trim

            ' A risk is kept only when both validations report no errors. Each error line counts
            ' once in NumErroresGlobal and NumErrRiesgosNoValuables, so these count lines, not
            ' records.
            If ValidacionSinc.Errores.Count = 0 And ValidacionCompleja.Errores.Count = 0 Then
                RiesgosNoValuables.Add(NvoRiesgoNValble)
            Else
                For Each Linea As String In ValidacionSinc.Errores
                    ' The general list gets the table name and "*" in front of the message, and
                    ' the per-table list gets only the message. The record number is read from the
                    ' literal NUM_REGISTRO column, not through RegresaValorINges_Esp.
                    mvarErrores.Add("TB_RiesgosNoValuables" & "*" & My.Resources.Idioma.CarteraRiesgosNoValuables & My.Resources.Idioma.ErrorEnElRegistro & rowX("NUM_REGISTRO").ToString & ": " & Linea)
                    mvarErroresRiesgosNoValuables.Add(My.Resources.Idioma.ErrorEnElRegistro & rowX("NUM_REGISTRO").ToString & ": " & Linea)
                    NumErroresGlobal += 1
                    'cambio (anterior al la version 8.0)
                    NumErrRiesgosNoValuables += 1
                    ' TieneErrores is set for each error line and reset after every record, so it
                    ' only reflects the record being processed.
                    TieneErrores = True

                Next

                For Each Linea As String In ValidacionCompleja.Errores
                    mvarErrores.Add("TB_RiesgosNoValuables" & "*" & My.Resources.Idioma.CarteraRiesgosNoValuables & My.Resources.Idioma.ErrorEnElRegistro & rowX("NUM_REGISTRO").ToString & ": " & Linea)
                    mvarErroresRiesgosNoValuables.Add(My.Resources.Idioma.ErrorEnElRegistro & rowX("NUM_REGISTRO").ToString & ": " & Linea)
                    NumErroresGlobal += 1
                    'cambio (anterior al la version 8.0)
                    NumErrRiesgosNoValuables += 1
                    TieneErrores = True


                Next

            End If

            'Cambio 8.1
            For Each Linea As String In ValidacionSinc.Advertencias
                ' Warnings are logged whether or not the record was accepted.
                mvarAdvertencias.Add("TB_RiesgosNoValuables" & "*" & My.Resources.Idioma.CarteraRiesgosNoValuables & My.Resources.Idioma.AdverEnElRegistro & rowX("NUM_REGISTRO").ToString & ": " & Linea)
                mvarAdvertenciasRiesgosNoValuables.Add(My.Resources.Idioma.AdverEnElRegistro & rowX("NUM_REGISTRO").ToString & ": " & Linea)
                NumAdvertenciasGlobal += 1
            Next

            For Each Linea As String In ValidacionCompleja.Advertencias
                mvarAdvertencias.Add("TB_RiesgosNoValuables" & "*" & My.Resources.Idioma.CarteraRiesgosNoValuables & My.Resources.Idioma.AdverEnElRegistro & rowX("NUM_REGISTRO").ToString & ": " & Linea)
                mvarAdvertenciasRiesgosNoValuables.Add(My.Resources.Idioma.AdverEnElRegistro & rowX("NUM_REGISTRO").ToString & ": " & Linea)
                NumAdvertenciasGlobal += 1
            Next

            numRegistro += 1
            NumRevisadasGlobal += 1

            TieneErrores = False

            If rr.Dice() Then
                RaiseEvent Avance(rr.Mensaje(numRegistro), rr.AvancePorcentaje(numRegistro))
            End If
            RaiseEvent NumeroPolizas(String.Format(My.Resources.Idioma.NumPoliza, ConsecutivoPoliza))                      ' Número de Póliza
            RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.RegistrosNdeM, numRegistro, dt.Rows.Count), String.Format(My.Resources.Idioma.RegistrosConErrores, NumErroresGlobal))
            RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.RegistrosAdvertencia, CStr(NumAdvertenciasGlobal)))
            ' Matar is checked after each record. When set, the errors gathered so far are written
            ' and the method returns without the total events or mvarTablaRiesgosNoValuables.
            If Matar Then
                Call EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
                Exit Sub
            End If
        Next
        RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.TotalRegistros, NumRevisadasGlobal), String.Format(My.Resources.Idioma.TotalErrores, NumErroresGlobal))
        RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.TotalAdvertencias, NumAdvertenciasGlobal))
        ' Sends 3 with the error-line count, the total row count and the warning count for this
        ' table.
        RaiseEvent GeneraConteoErroresXCartera(3, NumErrRiesgosNoValuables, CuantosRiesgosDependientes, mvarAdvertenciasRiesgosNoValuables.Count)
        dt.Dispose()
        ' The table name is stored only after every row has been processed.
        mvarTablaRiesgosNoValuables = tablaRiesgoNoValuables

        ' In a normal load, only run 2 writes the error file here; run 1 and any other value, such
        ' as the default 0, write nothing. During evaluation or verification the file is always
        ' written.
        If (Not RealizandoEvaluacionEsc) And (Not RealizandoVerificacion) Then
            Select Case NumCorrida
                Case 1

                Case 2
                    Call EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
            End Select
        Else
            Call EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
        End If
        TieneErrores = False
        RaiseEvent Avance(My.Resources.Idioma.RegistrosRiesgoNoValuablesCargados, 100)


    End Sub

    ''' <summary>
    ''' Returns a DataSet named "Portfolio" with one empty TB_INCISOS table whose columns follow the
    ''' database table's order.
    ''' </summary>
    Private Function getSchemaSQLite(archivo As String) As System.Data.DataSet
        Dim ds = New System.Data.DataSet("Portfolio")
        Dim dt As DataTable = New System.Data.DataTable("TB_INCISOS")

        Try

            Using con = New SqliteConnection(String.Format("DataSource={0}", archivo))
                con.Open()
                Dim command = con.CreateCommand()
                command.CommandText = "PRAGMA table_info(TB_INCISOS)"

                Using rdr = command.ExecuteReader()
                    While rdr.Read()
                        Dim COLNAME_ESP As String = rdr.GetValue(0).ToString()
                        Dim COLNAME As String = rdr.GetValue(1).ToString()
                        Dim COLTYPE As String = rdr.GetValue(2).ToString()
                        Dim COLNAME_Trad As String = COLNAME
                        Dim COLTYPE_NET As String = String.Empty


                        ' Only the first word of the declared type is mapped, so "DOUBLE NOT NULL"
                        ' becomes Double; any other type leaves an empty type name.
                        Select Case COLTYPE.Split(" "c)(0)
                            Case "INTEGER"
                                COLTYPE_NET = "System.Int32"
                            Case "DOUBLE"
                                COLTYPE_NET = "System.Double"
                            Case "REAL"
                                COLTYPE_NET = "System.Double"
                            Case "VARCHAR"
                                COLTYPE_NET = "System.String"
                            Case "TEXT"
                                COLTYPE_NET = "System.String"

                            Case Else
                                COLTYPE_NET = ""

                        End Select

                        ' VB cases do not fall through. The empty cases, such as ESQUINA or
                        ' GOLPETEO, keep the type taken from the declared type; only FUE_REPARADO
                        ' becomes Byte and IRRE_ELEVACION Int32.
                        Select Case COLNAME_Trad
                            Case "FUE_REFORZADO"
                            Case "ESQUINA"
                            Case "COLUMNAS_CORTAS"
                            Case "SOBREPESO"
                            Case "HUNDIMIENTOS"
                            Case "FUE_REPARADO"
                                COLTYPE_NET = "System.Byte"
                            Case "GOLPETEO"
                            Case "IRRE_ELEVACION"
                                COLTYPE_NET = "System.Int32"
                            Case "A_O_CONSTRUCCION"
                                ' The stored names replace Ñ with an underscore, so these cases
                                ' restore the Spanish headers.
                                COLNAME_Trad = "AÑO_CONSTRUCCION"
                                COLTYPE_NET = "System.Int32"
                            Case "DA_OS_PREVIOS"
                                COLNAME_Trad = "DAÑOS_PREVIOS"
                                COLTYPE_NET = "System.Byte"
                            Case "A_O_REFUERZO"
                                COLNAME_Trad = "AÑO_REFUERZO"
                                COLTYPE_NET = "System.Int32"
                            Case "SOBREELEVACION_DESPLANTE"
                                COLTYPE_NET = "System.Double"

                        End Select

                        ' The header is named after the renames above (A_O_ is AÑO_). For a non-Spanish
                        ' culture it is looked up in the resources; a missing entry falls back to it.
                        Dim COLNAME_Idioma As String = COLNAME_Trad
                        If Not Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName = "es" Then
                            COLNAME_Idioma = My.Resources.Idioma.ResourceManager.GetString(COLNAME_Trad, Thread.CurrentThread.CurrentCulture)
                        End If

                        If String.IsNullOrEmpty(COLNAME_Idioma) Then
                            COLNAME_Idioma = COLNAME_Trad
                        End If
                        dt.Columns.Add(New DataColumn(COLNAME_Idioma, System.Type.GetType(COLTYPE_NET)))

                    End While
                End Using

                ds.Tables.Add(dt)

            End Using
        Catch ex As Exception
            Throw New Exception("Error loading SQLite Scheme: " & ex.Message)


        End Try

        Return ds
    End Function


    ''' <summary>
    ''' Retorna el numero de registros en TB_INCISOS; retorna -1 si hay un error al abrir el DB
    ''' </summary>
    ''' <param name="archivo">La ruta del archivo marvel SQLite a verificar</param>
    ''' <returns></returns>
    Private Function getNumberOfRecordsSQLite(archivo As String) As Integer
        ' COUNT(NUM_REGISTRO) skips rows where NUM_REGISTRO is null, and an empty table gives 0.
        Dim NumberOfRecords As Integer = 0
        Try
            Using con = New SqliteConnection(String.Format("DataSource={0}", archivo))
                con.Open()
                Dim command = con.CreateCommand()
                command.CommandText = "select COUNT(NUM_REGISTRO) from TB_Incisos ti  "
                ' With the default open mode a missing file is created empty; the query then fails
                ' on the absent table and the result is -1.
                NumberOfRecords = CType(command.ExecuteScalar(), Integer)

            End Using
        Catch ex As Exception
            NumberOfRecords = -1

        End Try
        Return NumberOfRecords
    End Function


    ''' <summary>
    ''' Opens the shared con field used by executeReader; it must be called first, and
    ''' closeConnectionSQlite closes it.
    ''' </summary>
    Private Sub openConnectionSQlite(ByVal file As String)
        con = New SqliteConnection(String.Format("DataSource={0}", file))
        con.Open()
    End Sub

    Private Sub closeConnectionSQlite()
        con.Close()
    End Sub

    Private Sub executeReader(ByVal cmdStr As String)
        ' The reader is kept in the rdr field so getDataRowSqlite can read it one record at a
        ' time.
        cmd = New SqliteCommand(cmdStr, con)
        rdr = cmd.ExecuteReader()

    End Sub

    Private Function getDataRowSqlite() As DataRow
        ' Fills a new row of dsCartera.Tables(0) from the next record by ordinal, so the query
        ' must return columns in that table's order. Exit While stops after one record. Once the
        ' reader is exhausted, the row keeps its default values. The row is not added to the
        ' table.
        Dim row As DataRow = dsCartera.Tables(0).NewRow()
        While rdr.Read()
            For i As Integer = 0 To dsCartera.Tables(0).Columns.Count - 1
                row(i) = rdr.GetValue(i)
            Next
            Exit While

        End While

        Return row
    End Function
    Public Sub BlanqueaPrimasPorCapa()
        Dim x As Integer

        ' Polizas are stored from index 1 up to NumPolizas, as AgregaPoliza places them.
        For x = 1 To NumPolizas
            mvarPolizas(x).BlanqueaPrimasPorCapa()
        Next
    End Sub
    Private Sub AlmacenaAmenazas(amenazas As ArrayList)
        ' Replaces the contents of mvarAmenzas with the given list rather than appending to it.
        mvarAmenzas.Clear()
        mvarAmenzas.AddRange(amenazas)

    End Sub

    Private Sub AgregaPoliza(newPoliza As WELTEZO.Seguro.CabezaPoliza)
        Dim CuantasPolizas = NumPolizas
        ' ReDim Preserve grows the array by one slot and keeps earlier entries: with NumPolizas 3
        ' the bounds become 0 to 4 and slot 4 is filled.
        ReDim Preserve mvarPolizas(CuantasPolizas + 1)
        mvarPolizas(CuantasPolizas + 1) = New CabezaPoliza(newPoliza.Tipo, newPoliza.Clave, newPoliza.Ramo, newPoliza.EsCumulo)
        ' The slot ends up holding the caller's object rather than the head built just before, so
        ' later changes to newPoliza are seen through the array.
        mvarPolizas(CuantasPolizas + 1) = newPoliza
        ' Adds the policy's indemnifiable values, at retention and gross, under its Ramo key in
        ' the two tables.
        AgregaEnHashTable(mvarIndemRetAgrupadas, newPoliza.Ramo, newPoliza.ValorIndemnizableARetencionDePoliza)
        AgregaEnHashTable(mvarIndemBrutoColectivas, newPoliza.Ramo, newPoliza.ValorIndemnizableBrutoDePoliza)
    End Sub

End Class
