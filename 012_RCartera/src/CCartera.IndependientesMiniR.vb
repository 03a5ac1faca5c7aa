' Loads independent insurance policies into the portfolio from two sources: a database table read
' row by row through BDClass, or the first table of an in-memory DataSet. Both routines follow the
' same path: check the column headings, screen each row (authorized RAMO, limits not above
' insurable value, RESERVA filter by run number), then hand the row to DatosEdificio. Rows that
' pass validation are added to a single CabezaPoliza through AgregaEdificio. After the loop that
' policy is registered once with AgregaPoliza and the errors are written. Errors, warnings and
' counters go into shared instance lists and fields, and Me.Matar is polled so a cancelled load
' exits before anything is registered.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb

Imports WELTEZO.Seguro
Imports WELTEZO.FileTypes
Imports R.ClasesGenerales
Imports R.ClasesVarias
Imports WELTEZO.SiteEffects
Imports Microsoft.Data.Sqlite
Imports System.Data.Common

Partial Public Class CCartera


    'Declaraciones para quitar de contabilizar Errores

#Region "Variables Publicas"
#End Region

#Region "Variables Privadas"

#End Region


#Region "Carga Independientes"
    ''' <summary>
    ''' Metodo usado para cargar las polizas independientes desde el Miniform
    ''' </summary>
    ''' <param name="tablaIndependientes">Tabla de Polizas Independientes</param>
    ''' <param name="fechaDeCorte">Fecha de Corte de Cartera a Analizar</param>
    ''' <param name="listaAmenazas">Lista que indica las Amenazas que se modelaran</param>
    ''' <param name="paisesAutorizados">Lista que indica los paises autorizados</param>
    ''' <param name="modelosAutorizados">Lista que indica los modelos autorizados</param>
    ''' <param name="archivoErrores">Archivo de errores</param>
    ''' <param name="nombreTablaInd">Nombre de la tabla de independientes</param>
    Public Sub CargaIndependientes_miniR(ByVal tablaIndependientes As String, _
                           ByVal fechaDeCorte As Date, _
                           ByVal listaAmenazas As ArrayList, _
                           ByVal paisesAutorizados As Hashtable, _
                           ByVal modelosAutorizados As Hashtable, _
                           ByVal archivoErrores As String, ByVal nombreTablaInd As String, ByVal VersionCompleta As Boolean, Optional ByVal NumCorrida As Int32 = 0, Optional ByVal RealizandoEvaluacionEsc As Boolean = False, Optional ByVal RealizandoVerificacion As Boolean = False, Optional ByVal lstRamos As Hashtable = Nothing)
        'Variable que dice que tabla es con la que se va a trabajar
        Dim nombreTabla As String = Nothing
        ' Set first so that every EscribeErroresAdvertencias call in this method, including the
        ' early exits, writes under the independent-policy type.
        TipoErrAd = TipoPoliza.independiente

        ' A Nothing table name falls back to TB_Incisos; any other value is used as given, both
        ' for reading and as the error-message prefix.
        If nombreTablaInd IsNot Nothing Then
            nombreTabla = nombreTablaInd
        Else
            nombreTabla = "TB_Incisos"
        End If

        Dim DtTitulos As DataColumnCollection = Nothing
        Dim objBD As New BDClass

        ' The headings are read through a short-lived connection that is closed before any row is
        ' read; DtTitulos is kept and used inside the loop to resolve column names through
        ' RegresaValorINges_Esp.
        objBD.AbrirConexion(tablaIndependientes)
        objBD.ObtieneEncabezados(nombreTabla, DtTitulos)
        objBD.CerrarConexion()
        objBD = Nothing
        GC.Collect()

        'Revisamos que el Encabezado contenga todos los elementos necesarios
        Dim lstTitulos As ArrayList = VerificaEncabezadoDeTabla(modelosAutorizados, DtTitulos)

        ' Any entry returned by the heading check aborts the whole load before a row is read. Only
        ' NumErroresGlobal rises here (not NumErrIndependientes), and neither
        ' GeneraConteoErroresXCartera nor AgregaPoliza runs.
        If lstTitulos.Count > 0 Then
            For i As Integer = 0 To lstTitulos.Count - 1
                ' Every message goes to two lists: the shared one, prefixed with the table name
                ' and "*", and the independent-only one without that prefix.
                mvarErrores.Add(nombreTabla & "*" & My.Resources.Idioma.CarteraIndependiente & My.Resources.Idioma.PolizasIndependientes_ & lstTitulos(i))
                mvarErroresIndependientes.Add(My.Resources.Idioma.PolizasIndependientes_ & lstTitulos(i))
                NumErroresGlobal += 1
            Next
            EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
            Exit Sub
        End If

        ' PolBd collects every building accepted in the loop; it is added to the portfolio only
        ' once, after the loop finishes.
        Dim PolBd As New CabezaPoliza(TiposPoliza.independiente, "INDEP", "INDEP", False)
        Dim NumPolizasRevisadas As Integer = 0
        Dim errores As Integer = 0

        Dim NumRegTot As Integer = 0
        Dim objBD_NumReg As BDClass = Nothing

        'Determino el numero de registros que hay en la tabla de Independientes
        objBD_NumReg = New BDClass
        ' This second connection stays open for the whole loop and is closed on each exit path: a
        ' cancel inside the loop or the cleanup after it.
        objBD_NumReg.AbrirConexion(tablaIndependientes)
        objBD_NumReg.Obtener_NumRegNew(nombreTabla)

        'Indicamos que campos son los que vamos a manejar 
        objBD_NumReg.CrearColumnas(nombreTabla)
        ' NumRegTot fixes how many times the loop reads, including rows later skipped or rejected,
        ' and is also the total reported in progress and error counts.
        NumRegTot = objBD_NumReg.NumReg

        ' One row object is reused: each ObtenerRegistro call receives drInd and its items are
        ' read afterwards, so no value from a row should be held past its own iteration.
        Dim drInd As DataRow = objBD_NumReg.miDataTable.NewRow
        Dim rlj As New Relojito(NumRegTot, My.Resources.Idioma.CargandoIndependientes)
        Dim LimiteMaxEdificio As Double = 0
        Dim ValorAsegEdificio As Double = 0

        For i As Integer = 1 To NumRegTot
            objBD_NumReg.ObtenerRegistro(drInd)
            ' NUM_POLIZA is read by its literal name here, while RAMO and the other checked fields
            ' below are the same in both routines except that the SQLite one resolves them through
            ' RegresaValorINges_Esp.
            Dim strNumPoliza = drInd.Item("NUM_POLIZA").ToString.Trim
            Dim ModeloTasador As String = ""

            ' The trimmed RAMO value is both the key checked against modelosAutorizados and the
            ' model handed to DatosEdificio.
            ModeloTasador = drInd.Item(RegresaValorINges_Esp("RAMO", DtTitulos)).ToString.Trim

            'Revisamos que el modelo tasador sea un modelo Autorizado. De lo contrario no se Cargara

            If modelosAutorizados.Contains(ModeloTasador) = False Then
                ' A row with an unauthorized model is rejected, identified by NUM_REGISTRO, and is
                ' not counted as reviewed.
                mvarErrores.Add(nombreTabla & "*" & My.Resources.Idioma.CarteraIndependiente & String.Format(My.Resources.Idioma.ElRegistroNoEstaDentroModelosAutorizados, drInd.Item("NUM_REGISTRO").ToString))
                mvarErroresIndependientes.Add(String.Format(My.Resources.Idioma.ElRegistroNoEstaDentroModelosAutorizados, drInd.Item("NUM_REGISTRO").ToString))
                NumErroresGlobal += 1
                NumErrIndependientes += 1
                TieneErrores = True

                ' On cancel the errors gathered so far are written with version 0 and the method
                ' leaves without AgregaPoliza or AlmacenaAmenazas. Otherwise progress is raised
                ' for every rejected row, without the rlj.Dice throttle used for accepted rows.
                If Me.Matar Then
                    EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
                    objBD_NumReg.CerrarConexion()
                    Exit Sub
                Else
                    RaiseEvent Avance(rlj.Mensaje(NumPolizasRevisadas), rlj.AvancePorcentaje(NumPolizasRevisadas))
                End If
            Else

                'Verificar que no Exista polizas donde La suma Asegurada Sea Mayor al VA
                Try
                    ' DBNull limits count as 0. Example: INM 500, CONT 200, the other two DBNull
                    ' gives a limit of 700.
                    LimiteMaxEdificio = CDbl(IIf(IsDBNull(drInd.Item("INM_LIMITE_MAXIMO")), 0, drInd.Item("INM_LIMITE_MAXIMO"))) + _
                    CDbl(IIf(IsDBNull(drInd.Item("CONT_LIMITE_MAXIMO")), 0, drInd.Item("CONT_LIMITE_MAXIMO"))) + _
                    CDbl(IIf(IsDBNull(drInd.Item("CONSEC_LIMITE_MAXIMO")), 0, drInd.Item("CONSEC_LIMITE_MAXIMO"))) + _
                    CDbl(IIf(IsDBNull(drInd.Item("CONVENIO_LIMITE_MAXIMO")), 0, drInd.Item("CONVENIO_LIMITE_MAXIMO")))

                    ' The insurable values have no DBNull guard: a DBNull or non-numeric value
                    ' throws, the catch zeroes both sums, and 0 > 0 is false, so such a row goes
                    ' on to the next checks. Example: values 400 + 300 + 0 + 0 = 700 against a
                    ' limit of 700 passes, while a limit of 701 is rejected.
                    ValorAsegEdificio = (CDbl(drInd.Item("INM_VALOR_ASEGURABLE")) + CDbl(drInd.Item("CONT_VALOR_ASEGURABLE")) + _
                    CDbl(drInd.Item("CONSEC_VALOR_ASEGURABLE")) + CDbl(drInd.Item("CONVENIO_VALOR_ASEGURABLE")))

                Catch ex As Exception
                    LimiteMaxEdificio = 0
                    ValorAsegEdificio = 0
                End Try

                ' A rejected row is not counted as reviewed, and no cancel check happens on this
                ' branch.
                If LimiteMaxEdificio > ValorAsegEdificio Then
                    mvarErrores.Add(nombreTabla & "*" & My.Resources.Idioma.CarteraIndependiente & String.Format(My.Resources.Idioma.SumaAsegMayorValAseg, strNumPoliza))
                    mvarErroresIndependientes.Add(String.Format(My.Resources.Idioma.SumaAsegMayorValAseg, strNumPoliza))
                    NumErroresGlobal += 1
                    NumErrIndependientes += 1
                    TieneErrores = True
                Else
                    ' Cleared so the sums of this row cannot carry into the next one.
                    LimiteMaxEdificio = 0
                    ValorAsegEdificio = 0

                    'Evitar error al convertir valores vacios a Byte
                    Dim valorReserva As Byte = 0
                    Try
                        ' A DBNull reserve cannot become a string and throws, so it lands in the
                        ' catch. That record is then skipped and counted as an error. Empty,
                        ' non-numeric or out-of-range text leaves valorReserva at 0.
                        Byte.TryParse(drInd("RESERVA"), valorReserva)
                    Catch ex As Exception
                        mvarErrores.Add(nombreTabla & "*" & My.Resources.Idioma.CarteraIndependiente & String.Format(My.Resources.Idioma.NoCampoReserva, strNumPoliza))
                        mvarErroresIndependientes.Add(String.Format(My.Resources.Idioma.NoCampoReserva, strNumPoliza))
                        NumErroresGlobal += 1
                        NumErrIndependientes += 1
                        Continue For
                    End Try


                    ' The RESERVA filter applies only in the complete version and outside
                    ' evaluation and verification. Run 1 skips rows whose reserve is 0, so it
                    ' keeps 1 to 255. Run 2 skips rows whose reserve is 1, so it keeps 0 and 2 to
                    ' 255. Any other run number keeps all rows. Skipped rows are not counted as
                    ' reviewed and skip the cancel check.
                    If VersionCompleta = True Then
                        If RealizandoEvaluacionEsc = False And RealizandoVerificacion = False Then
                            Select Case NumCorrida
                                Case 2
                                    If valorReserva = 1 Then Continue For
                                Case 1
                                    If valorReserva = 0 Then Continue For
                            End Select
                        End If
                    End If


                    'Lees Incisos
                    Dim Edif As New DatosEdificio(ModeloTasador)
                    Dim ResultadosValidacion As CResultadosValidacion = Nothing
                    ' Edif receives the row, the cut-off date, PolBd and both authorization
                    ' tables. The Errores and Advertencias of the returned result decide below
                    ' whether Edif is added and what is logged.
                    ResultadosValidacion = Edif.LlenaEdificioAccess(drInd, fechaDeCorte, PolBd, paisesAutorizados, modelosAutorizados)


                    'Incluido en una Clase cerrada como funcion
                    If ResultadosValidacion.Errores.Count = 0 Then
                        ' Edif is added only when validation returned no errors. Otherwise each
                        ' error is logged separately with the row's NUM_REGISTRO.
                        AgregaEdificio(Edif, fechaDeCorte, PolBd)
                    Else
                        For Each Err As String In ResultadosValidacion.Errores
                            mvarErrores.Add(nombreTabla & "*" & My.Resources.Idioma.CarteraIndependiente & My.Resources.Idioma.ErrorEnElRegistro & drInd.Item("NUM_REGISTRO").ToString & ": " & Err)
                            mvarErroresIndependientes.Add(My.Resources.Idioma.ErrorEnElRegistro & drInd.Item("NUM_REGISTRO").ToString & ": " & Err)
                            NumErroresGlobal += 1
                            NumErrIndependientes += 1
                            TieneErrores = True
                        Next
                    End If

                    ' Warnings are logged whether or not the building was accepted.
                    For Each Adv As String In ResultadosValidacion.Advertencias
                        mvarAdvertencias.Add(nombreTabla & "*" & My.Resources.Idioma.CarteraIndependiente & My.Resources.Idioma.AdverEnElRegistro _
                                             & drInd.Item("NUM_REGISTRO").ToString & ": " & Adv)
                        mvarAdvertenciasIndependientes.Add(My.Resources.Idioma.AdverEnElRegistro & drInd.Item("NUM_REGISTRO").ToString & ": " & Adv)
                        NumAdvertenciasGlobal += 1
                    Next
                    'Incluido en una Clase cerrada como funcion

                    NumPolizasRevisadas += 1
                    NumRevisadasGlobal += 1
                    TieneErrores = False

                    ' Progress is raised only when rlj.Dice allows it. The message is six
                    ' "|"-separated fields: reviewed count, policy number, total rows, global
                    ' errors, global warnings, and the rlj text.
                    If rlj.Dice() Then
                        RaiseEvent Avance(String.Format("{0}|{1}|{2}|{3}|{4}|{5}", NumPolizasRevisadas, strNumPoliza, _
                                        NumRegTot, NumErroresGlobal, NumAdvertenciasGlobal, _
                                        rlj.Mensaje(NumPolizasRevisadas)), rlj.AvancePorcentaje(NumPolizasRevisadas))
                    End If

                    ' A cancel after an accepted row writes the errors with version 0, closes the
                    ' connection and leaves; PolBd is never registered.
                    If Me.Matar = True Then
                        EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
                        objBD_NumReg.CerrarConexion()
                        Exit Sub
                    End If

                End If
            End If


        Next

        drInd = Nothing

        ' Closes the row connection on the normal path; the cancel paths close it themselves
        ' before leaving.
        If Not objBD_NumReg Is Nothing Then
            objBD_NumReg.CerrarConexion()
            objBD_NumReg = Nothing
        End If

        ClearMemory()
        GC.Collect()

        ' Reports this load's counts: independent errors, the total row count including skipped
        ' rows, and the independent warning count. Right after this, PolBd is registered with
        ' every accepted building.
        RaiseEvent GeneraConteoErroresXCartera(1, NumErrIndependientes, NumRegTot, mvarAdvertenciasIndependientes.Count)

        'Agrega las Polizas Independientes
        AgregaPoliza(PolBd)
        ' Keeps the source passed in for this load.
        mvarTablaIndependientes = tablaIndependientes

        ' Outside evaluation and verification, run 1 writes with version 1 and run 2 with version
        ' 0. Any other run number, such as the default 0, writes nothing here. During evaluation
        ' or verification the errors are always written with version 0.
        If RealizandoEvaluacionEsc = False And RealizandoVerificacion = False Then
            Select Case NumCorrida
                Case 1
                    'EscribeErroresAdvertencias con la opcion de campo VERSION (NumCorrida)
                    EscribeErroresAdvertencias(archivoErrores, TipoErrAd, NumCorrida)
                Case 2
                    EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
            End Select
        Else
            EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
        End If

        TieneErrores = False

        ' The final progress uses the same six-field layout with an empty policy number and 100
        ' percent. AlmacenaAmenazas then records the threats only after a load that was not
        ' aborted or cancelled.
        RaiseEvent Avance(String.Format("{0}|{1}|{2}|{3}|{4}|{5}", NumPolizasRevisadas, "", _
                                        NumRegTot, NumErroresGlobal, NumAdvertenciasGlobal, _
                                        My.Resources.Idioma.RegistrosIndependientesCargados), 100)

        'Agregamos las Amenazas que se Van a Modelar
        AlmacenaAmenazas(listaAmenazas)


    End Sub


    ''' <summary>
    ''' Same load as CargaIndependientes_miniR, but the rows come already in memory from the first
    ''' table of dsCartera. It adds a check that the retention percentages sum to 100 and passes a
    ''' retention index on to AgregaEdificio.
    ''' </summary>
    Public Sub CargaIndependientes_miniR_SQLite(ByVal dsCartera As DataSet, ByVal fechaDeCorte As Date, _
                          ByVal listaAmenazas As ArrayList, _
                          ByVal paisesAutorizados As Hashtable, _
                          ByVal modelosAutorizados As Hashtable, _
                          ByVal archivoErrores As String, ByVal nombreTablaInd As String, ByVal indicePorcRet As Int32, Optional ByVal NumCorrida As Byte = 0, Optional ByVal RealizandoEvaluacionEsc As Boolean = False, Optional ByVal RealizandoVerificacion As Boolean = False, Optional ByVal lstRamos As Hashtable = Nothing)
        'Variable que dice que tabla es con la que se va a trabajar
        Dim nombreTabla As String = Nothing
        TipoErrAd = TipoPoliza.independiente

        If nombreTablaInd IsNot Nothing Then
            nombreTabla = nombreTablaInd
        Else
            nombreTabla = "TB_Incisos"
        End If

        Dim DtTitulos As DataColumnCollection = Nothing
        ' Headings come from the columns of the DataSet's first table. nombreTabla here serves
        ' only as the prefix of error messages.
        DtTitulos = dsCartera.Tables(0).Columns

        GC.Collect()

        ' As in the database version, any returned heading entry aborts the load with only
        ' NumErroresGlobal increased.
        Dim lstTitulos As ArrayList = VerificaEncabezadoDeTabla(modelosAutorizados, DtTitulos)

        If lstTitulos.Count > 0 Then
            For i As Integer = 0 To lstTitulos.Count - 1
                mvarErrores.Add(nombreTabla & "*" & My.Resources.Idioma.CarteraIndependiente & My.Resources.Idioma.PolizasIndependientes_ & lstTitulos(i))
                mvarErroresIndependientes.Add(My.Resources.Idioma.PolizasIndependientes_ & lstTitulos(i))
                NumErroresGlobal += 1
            Next
            EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
            Exit Sub
        End If

        Dim PolBd As New CabezaPoliza(TiposPoliza.independiente, "INDEP", "INDEP", False)
        Dim NumPolizasRevisadas As Integer = 0
        Dim errores As Integer = 0

        Dim NumRegTot As Integer = 0
        Dim objBD_NumReg As BDClass = Nothing

        'Determino el numero de registros que hay en la tabla de Independientes
        NumRegTot = dsCartera.Tables(0).Rows.Count

        Dim drInd As DataRow
        Dim rlj As New Relojito(NumRegTot, My.Resources.Idioma.CargandoIndependientes)
        Dim LimiteMaxEdificio As Double = 0
        Dim ValorAsegEdificio As Double = 0

        ' Rows are indexed from 0 straight from memory; no connection is opened, so objBD_NumReg
        ' stays Nothing and no exit path needs to close anything.
        For i As Integer = 0 To dsCartera.Tables(0).Rows.Count - 1
            drInd = dsCartera.Tables(0).Rows(i)
            Dim strNumPoliza = ""
            ' Unlike the database version, every field is resolved through RegresaValorINges_Esp
            ' except NUM_REGISTRO, which is read by its literal name.
            strNumPoliza = drInd.Item(RegresaValorINges_Esp("NUM_POLIZA", DtTitulos)).ToString.Trim
            Dim ModeloTasador As String = ""
            ModeloTasador = drInd.Item(RegresaValorINges_Esp("RAMO", DtTitulos)).ToString.Trim


            'Revisamos que el modelo tasador sea un modelo Autorizado. De lo contrario no se Cargara

            If modelosAutorizados.Contains(ModeloTasador) = False Then
                mvarErrores.Add(nombreTabla & "*" & My.Resources.Idioma.CarteraIndependiente & String.Format(My.Resources.Idioma.ElRegistroNoEstaDentroModelosAutorizados, drInd.Item("NUM_REGISTRO").ToString))
                mvarErroresIndependientes.Add(String.Format(My.Resources.Idioma.ElRegistroNoEstaDentroModelosAutorizados, drInd.Item("NUM_REGISTRO").ToString))
                NumErroresGlobal += 1
                NumErrIndependientes += 1
                TieneErrores = True

                ' No progress is raised for rejected rows here; only a cancel request is acted on.
                If Me.Matar Then
                    EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
                    Exit Sub
                End If
            Else

                'Verificar que no Exista polizas donde La suma Asegurada Sea Mayor al VA
                Try

                    ' Neither sum has a DBNull guard: any DBNull or non-numeric value in the eight
                    ' columns throws, both sums become 0, and the row passes the limit check.
                    LimiteMaxEdificio = CDbl(drInd.Item(RegresaValorINges_Esp("INM_LIMITE_MAXIMO", DtTitulos))) + _
                    CDbl(drInd.Item(RegresaValorINges_Esp("CONT_LIMITE_MAXIMO", DtTitulos))) + _
                    CDbl(drInd.Item(RegresaValorINges_Esp("CONSEC_LIMITE_MAXIMO", DtTitulos))) + _
                    CDbl(drInd.Item(RegresaValorINges_Esp("CONVENIO_LIMITE_MAXIMO", DtTitulos)))


                    ValorAsegEdificio = (CDbl(drInd.Item(RegresaValorINges_Esp("INM_VALOR_ASEGURABLE", DtTitulos))) + _
                                         CDbl(drInd.Item(RegresaValorINges_Esp("CONT_VALOR_ASEGURABLE", DtTitulos))) + _
                                         CDbl(drInd.Item(RegresaValorINges_Esp("CONSEC_VALOR_ASEGURABLE", DtTitulos))) + _
                                         CDbl(drInd.Item(RegresaValorINges_Esp("CONVENIO_VALOR_ASEGURABLE", DtTitulos))))

                Catch ex As Exception
                    LimiteMaxEdificio = 0
                    ValorAsegEdificio = 0
                End Try

                If LimiteMaxEdificio > ValorAsegEdificio Then
                    mvarErrores.Add(nombreTabla & "*" & My.Resources.Idioma.CarteraIndependiente & String.Format(My.Resources.Idioma.SumaAsegMayorValAseg, strNumPoliza))
                    mvarErroresIndependientes.Add(String.Format(My.Resources.Idioma.SumaAsegMayorValAseg, strNumPoliza))
                    NumErroresGlobal += 1
                    NumErrIndependientes += 1
                    TieneErrores = True
                Else
                    LimiteMaxEdificio = 0
                    ValorAsegEdificio = 0

                    'Evitar error al convertir valores vacios a Byte
                    Dim valorReserva As Byte = 0
                    Try
                        ' Same reserve parsing as the database version: a DBNull throws into the
                        ' catch below, while text that does not parse leaves the reserve at 0.
                        Byte.TryParse(drInd.Item(RegresaValorINges_Esp("RESERVA", DtTitulos)), valorReserva)
                    Catch ex As Exception
                        mvarErrores.Add(nombreTabla & "*" & My.Resources.Idioma.CarteraIndependiente & String.Format(My.Resources.Idioma.NoCampoReserva, strNumPoliza))
                        mvarErroresIndependientes.Add(String.Format(My.Resources.Idioma.NoCampoReserva, strNumPoliza))
                        NumErroresGlobal += 1
                        NumErrIndependientes += 1
                        ' A reserve field that cannot be read skips only this record; later rows
                        ' are still read.
                        Continue For
                    End Try

                    ' Unlike the database version, the run-number filter does not depend on a
                    ' complete-version flag: it applies to every call made outside evaluation and
                    ' verification.
                    If RealizandoEvaluacionEsc = False And RealizandoVerificacion = False Then
                        Select Case NumCorrida
                            Case 2
                                If valorReserva = 1 Then Continue For
                            Case 1
                                If valorReserva = 0 Then Continue For
                        End Select
                    End If

                    'Lees Incisos
                    Dim Edif As New DatosEdificio(ModeloTasador)
                    Dim ResultadosValidacion As CResultadosValidacion = Nothing
                    ResultadosValidacion = Edif.LlenaEdificioAccess(drInd, fechaDeCorte, PolBd, paisesAutorizados, modelosAutorizados)

                    ' With retention index 0, five percentage columns are each formatted to two
                    ' decimals, converted back and summed. The failure is added to the validation
                    ' errors, so the row is rejected together with any DatosEdificio errors.
                    ' Example: 60 + 20 + 10 + 5 + 5 = 100 passes.
                    If indicePorcRet = 0 Then
                        Dim sumaPorc As Double = 0.0
                        sumaPorc = Convert.ToDouble(String.Format("{0:N2}", drInd.Item(RegresaValorINges_Esp("PORCENTAJE_RETENCION", DtTitulos)))) _
                                     + Convert.ToDouble(String.Format("{0:N2}", drInd.Item(RegresaValorINges_Esp("CP", DtTitulos)))) _
                                     + Convert.ToDouble(String.Format("{0:N2}", drInd.Item(RegresaValorINges_Esp("X1", DtTitulos)))) _
                                     + Convert.ToDouble(String.Format("{0:N2}", drInd.Item(RegresaValorINges_Esp("X2", DtTitulos)))) _
                                     + Convert.ToDouble(String.Format("{0:N2}", drInd.Item(RegresaValorINges_Esp("FAC", DtTitulos))))
                        ' Rounding to whole numbers lets small differences pass: 99.6 rounds to
                        ' 100 and passes, while 99.4 rounds to 99 and fails. Math.Round's default
                        ' rounds halves to even, so 99.5 becomes 100.
                        If (Math.Round(sumaPorc, 0) <> 100.0) Then
                            ResultadosValidacion.Errores.Add("La sumatoria de los porcentajes de retención no es igual a 100")
                        End If
                    End If


                    'Incluido en una Clase cerrada como funcion
                    If ResultadosValidacion.Errores.Count = 0 Then
                        ' A retention index of -1 is passed on as 0; every other index is passed
                        ' unchanged.
                        AgregaEdificio(Edif, fechaDeCorte, PolBd, IIf(indicePorcRet = -1, 0, indicePorcRet))
                    Else
                        For Each Err As String In ResultadosValidacion.Errores
                            mvarErrores.Add(nombreTabla & "*" & My.Resources.Idioma.CarteraIndependiente & My.Resources.Idioma.ErrorEnElRegistro & drInd.Item("NUM_REGISTRO").ToString & ": " & Err)
                            mvarErroresIndependientes.Add(My.Resources.Idioma.ErrorEnElRegistro & drInd.Item("NUM_REGISTRO").ToString & ": " & Err)
                            NumErroresGlobal += 1
                            NumErrIndependientes += 1
                            TieneErrores = True
                        Next
                    End If

                    For Each Adv As String In ResultadosValidacion.Advertencias
                        mvarAdvertencias.Add(nombreTabla & "*" & My.Resources.Idioma.CarteraIndependiente & My.Resources.Idioma.AdverEnElRegistro _
                                             & drInd.Item("NUM_REGISTRO").ToString & ": " & Adv)
                        mvarAdvertenciasIndependientes.Add(My.Resources.Idioma.AdverEnElRegistro & drInd.Item("NUM_REGISTRO").ToString & ": " & Adv)
                        NumAdvertenciasGlobal += 1
                    Next
                    'Incluido en una Clase cerrada como funcion

                    NumPolizasRevisadas += 1
                    NumRevisadasGlobal += 1
                    ' Resetting here clears the flag set by this row's validation errors before
                    ' the next row.
                    TieneErrores = False

                    ' A cancel writes the errors gathered so far with version 0 and exits before
                    ' AgregaPoliza, so no building from this load reaches the portfolio.
                    If Me.Matar = True Then
                        EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
                        Exit Sub
                    End If

                End If
            End If


        Next

        drInd = Nothing

        ' Progress is raised only once, after the loop, so a long load reports nothing until it
        ' ends.
        ClearMemory()
        GC.Collect()

        RaiseEvent GeneraConteoErroresXCartera(1, NumErrIndependientes, NumRegTot, mvarAdvertenciasIndependientes.Count)

        'Agrega las Polizas Independientes
        AgregaPoliza(PolBd)
        ' The literal TB_Incisos is stored whatever nombreTablaInd was, since there is no source
        ' path in this variant.
        mvarTablaIndependientes = "TB_Incisos"

        ' Same writing rules as the database version: run 1 writes with version 1, run 2 with
        ' version 0, other runs write nothing, and evaluation or verification writes with version
        ' 0.
        If RealizandoEvaluacionEsc = False And RealizandoVerificacion = False Then
            Select Case NumCorrida
                Case 1
                    'EscribeErroresAdvertencias con la opcion de campo VERSION (NumCorrida)
                    EscribeErroresAdvertencias(archivoErrores, TipoErrAd, NumCorrida)
                Case 2
                    EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
            End Select
        Else
            EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
        End If

        ' The flag is set from whether mvarErrores holds any entry after the writing step, not
        ' from the per-row resets inside the loop.
        If mvarErrores.Count > 0 Then
            TieneErrores = True
        Else
            TieneErrores = False
        End If

        ' The final progress sends only the loaded message at 100 percent, without the six-field
        ' layout of the database version.
        RaiseEvent Avance(My.Resources.Idioma.RegistrosIndependientesCargados, 100)

        'Agregamos las Amenazas que se Van a Modelar
        AlmacenaAmenazas(listaAmenazas)


    End Sub
#End Region

End Class
