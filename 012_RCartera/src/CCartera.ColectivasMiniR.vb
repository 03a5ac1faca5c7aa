Imports R.ClasesGenerales
Imports R.ClasesVarias
Imports WELTEZO.Geometry
Imports System.Data
Imports System.IO
Imports WELTEZO.Seguro
Imports WELTEZO.Seguro.ReportesSeguro
Imports WELTEZO.SiteEffects.Suelos
Imports WELTEZO.Seguro.ExcelSeval
Imports WELTEZO.HazardGrid

Partial Public Class CCartera


#Region "Propiedades locales relacionadas con la cartera y sus pólizas"

    ''' <summary>
    ''' Loads the collective policies from the Access source tablaColectivas, then reads the
    ''' TB_Incisos rows of each policy, validates each row and adds the valid ones as buildings.
    ''' Every message goes to the global lists with a table prefix and to the colectivas lists
    ''' without one. Per the code's own notes, NumCorrida 1 is the reserve run and 2 the current
    ''' run.
    ''' </summary>
    Public Sub CargaColectivas_miniR(ByVal tablaColectivas As String, ByVal fechaDeCorte As Date, ByVal listaAmenazas As ArrayList, ByVal paisesAutorizados As Hashtable, ByVal modelosAutorizados As Hashtable, ByVal ArchivoErrores As String, ByVal VersionCompleta As Boolean, Optional ByVal NumCorrida As Byte = 0, Optional ByVal RealizandoEvalEsc As Boolean = False, Optional ByVal RealizandoVerificacion As Boolean = False)


        Dim adoAccess As CAdoNet = New CAdoNet
        Dim polizasOrdenadas() As DataRow
        Dim numRegistrosColectivas As Integer = 0

        TipoErrAd = TipoPoliza.colectiva
        Dim listaAdvertencias As New ArrayList
        Dim listaErroresExtraidos As New ArrayList
        Call CargaPolizasColectivas(tablaColectivas, fechaDeCorte, listaErroresExtraidos, listaAdvertencias, VersionCompleta, NumCorrida, RealizandoEvalEsc, RealizandoVerificacion)

        'Tenemos que extraer los errores y advertencias de esta primera lectura de los datos. Es indispensable que 
        'estos mensajes se envien antes de que se revise cualquier edificio de las polizas colectivas. Estos mensajes
        'se almacenan en las tablas de errores y advertencias y ademas en una tablas de errores y advertencias
        'separadas para las polizas colectivas, esto ultimo para tener la posibilidad de separar los errores y advertencias
        'independientes de los colectivos cuando se escriban todos los errores
        If listaErroresExtraidos.Count > 0 Then
            For Each s As String In listaErroresExtraidos
                ' A star separates a table name from the message text. In mvarErrores such a
                ' message keeps its own prefix. The colectivas list only loses the star, so the
                ' table name stays joined to the text, e.g. "TB_X*msg" becomes "TB_Xmsg".
                If s.Contains("*") Then
                    mvarErrores.Add(s)
                    'Realizamos las separaciones de los errores y advertencias para las polizas colectivas
                    mvarErroresColectivas.Add(s.Replace("*", ""))
                Else
                    ' Messages without a star are filed under TB_Incisos. Unmarked warnings below
                    ' use a different prefix.
                    mvarErrores.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & s)
                    'Realizamos las separaciones de los errores y advertencias para las polizas colectivas
                    mvarErroresColectivas.Add(My.Resources.Idioma.CarteraColectiva & s)
                End If
            Next
            ' The counters advance once by the size of the whole list, not once per message as
            ' they do for building records.
            NumErroresGlobal += listaErroresExtraidos.Count
            NumErrColectivas += listaErroresExtraidos.Count
            TieneErrores = True
        End If

        'Las advertencias
        If listaAdvertencias.Count > 0 Then
            For Each s As String In listaAdvertencias
                If s.Contains("*") Then
                    mvarAdvertencias.Add(s)
                    'Realizamos las separaciones de los errores y advertencias para las polizas colectivas
                    mvarAdvertenciasColectivas.Add(s.Replace("*", ""))
                Else
                    mvarAdvertencias.Add("Tablas de pólizas colectivas*" & My.Resources.Idioma.CarteraColectiva & s)
                    'Realizamos las separaciones de los errores y advertencias para las polizas colectivas
                    mvarAdvertenciasColectivas.Add(My.Resources.Idioma.CarteraColectiva & s)
                End If
            Next
            NumAdvertenciasGlobal += listaAdvertencias.Count
        End If

        'Ahora vamos con los conjuntos
        Dim tablaIncisos As DataTable = adoAccess.LeerBDAccess(tablaColectivas, "TB_Incisos")
        Dim listaDiferencias As ArrayList = VerificaEncabezadoDeTabla(modelosAutorizados, tablaIncisos.Columns)

        ' On a header mismatch the method returns before any building is loaded. No retention
        ' factor is set, mvarTablaColectivas keeps its previous value and AlmacenaAmenazas is not
        ' called. The file gets the name without _Reserva whatever NumCorrida is. These header
        ' messages raise NumErroresGlobal only.
        If listaDiferencias.Count > 0 Then
            'Existen diferencias en los encabezados de la tablas
            For Each s As String In listaDiferencias
                mvarErrores.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & My.Resources.Idioma.PolizasColectivas & s)
                'Realizamos las separaciones de los errores y advertencias para las polizas colectivas
                mvarErroresColectivas.Add(My.Resources.Idioma.PolizasColectivas & s)
                NumErroresGlobal += 1
            Next
            tablaIncisos.Dispose()
            Call EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd)
            Exit Sub
        End If
        Dim edificiosProcesados As Integer = 0
        Dim registrosTotales As Integer = 0
        Dim reloj As New Relojito(tablaIncisos.Rows.Count, My.Resources.Idioma.CargandoColectivas)
        For p As Integer = 1 To NumPolizas
            edificiosProcesados = 0
            ' Riesgo_No_Valuable policies are skipped whole: their TB_Incisos rows are not read
            ' and no retention factor is set for them.
            If CType(Poliza(p), CabezaPoliza).Tipo <> TiposPoliza.Riesgo_No_Valuable Then
                'En esta poliza no se ha definifo si la poliza tiene jerarquia, generamos el arreglo o lista ordenada
                Dim numPoliza As String = mvarPolizas(p).Clave
                ' Apostrophes in the key are doubled so the filter expression stays valid, e.g.
                ' key A1'B becomes 'A1''B'.
                polizasOrdenadas = tablaIncisos.Select("NUM_POLIZA = '" & Replace(mvarPolizas(p).Clave, "'", "''") & "'")
                ' This counts every row found for the policy, including rows later dropped by the
                ' RESERVA filter or its Catch. The total is passed to GeneraConteoErroresXCartera.
                numRegistrosColectivas += polizasOrdenadas.Count
                'El siguiente arreglo tiene la poliza que vamos a revisar, ya se trate de una poliza jerarquizada o no
                For Each dataRowElement As DataRow In polizasOrdenadas
                    Dim NPoliza As String = dataRowElement("NUM_POLIZA").ToString.Trim
                    Dim CodRamo As String = dataRowElement("RAMO").ToString.Trim
                    Dim Datos As New DatosEdificio(CodRamo)
                    Dim resultados As CResultadosValidacion = Datos.LlenaEdificioAccess(dataRowElement, fechaDeCorte, mvarPolizas(p), paisesAutorizados, modelosAutorizados)
                    Dim reservaInciso As Byte
                    Try
                        ' RESERVA is read only after LlenaEdificioAccess has run, so every row is
                        ' validated, even rows the run filter below then drops. If the column is
                        ' missing, or its value cannot be turned into a String (a null field, for
                        ' instance), the Catch records NoCampoReserva and drops the row: no
                        ' building is added and edificiosProcesados and NumRevisadasGlobal are not
                        ' advanced. A value TryParse rejects leaves reservaInciso at 0, so "abc"
                        ' or "300" (beyond Byte) is treated as current portfolio.
                        Byte.TryParse(CType(dataRowElement.Item("RESERVA"), String), reservaInciso)
                    Catch ex As Exception
                        mvarErrores.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & String.Format(My.Resources.Idioma.NoCampoReserva, NPoliza))
                        'Realizamos las separaciones de los errores y advertencias para las polizas colectivas
                        mvarErroresColectivas.Add(String.Format(My.Resources.Idioma.NoCampoReserva, NPoliza))
                        NumErroresGlobal += 1
                        NumErrColectivas += 1
                        Continue For
                    End Try
                    If VersionCompleta Then
                        'Si se esta corriendo una simulación y es la corrida con polizas de reserva, si este edificio/riesgo no es de reserva pasarlo de largo para el siguiente
                        If Not RealizandoEvalEsc And Not RealizandoVerificacion Then
                            ' This filter applies only when VersionCompleta is set and neither
                            ' scenario evaluation nor verification is running. Run 2 drops only
                            ' RESERVA = 1 and run 1 drops only RESERVA = 0. So a row with RESERVA
                            ' = 2 is kept by both runs, and NumCorrida 0 keeps every row.
                            Select Case NumCorrida
                                Case 2 'Se está procesando la corrida de la cartera vigente...
                                    If reservaInciso = 1 Then
                                        'este es de reserva no se agrega
                                        Continue For
                                    End If
                                Case 1 'Se está procesando la corrida de la cartera de reserva
                                    If reservaInciso = 0 Then
                                        'este es de vigencia no se agrega
                                        Continue For
                                    End If
                            End Select
                        End If
                    End If
                    'Si se realiza la evaluacion por escenario forzosamente se está procesando la vigencia...
                    If resultados.Errores.Count = 0 Then

                        ' Only records with no validation errors become buildings. Warnings below
                        ' are recorded whether or not the building was added.
                        Call AgregaEdificio(Datos, fechaDeCorte, mvarPolizas(p))
                    Else
                        'Hay errores al validar la existencia de uno o más datos del edificio
                        'Se agrega el mensaje a la coleccion de mensajes (generalmente o siempre
                        'será error
                        For Each s As String In resultados.Errores
                            mvarErrores.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & My.Resources.Idioma.ErrorEnElRegistro & dataRowElement("NUM_REGISTRO").ToString & ": " & s)
                            'Realizamos las separaciones de los errores y advertencias de las polizas colectivas
                            mvarErroresColectivas.Add(My.Resources.Idioma.ErrorEnElRegistro & dataRowElement("NUM_REGISTRO").ToString & ": " & s)
                            NumErroresGlobal += 1
                            TieneErrores = True
                            NumErrColectivas += 1
                        Next
                    End If
                    For Each s As String In resultados.Advertencias
                        mvarAdvertencias.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & My.Resources.Idioma.AdverEnElRegistro & dataRowElement("NUM_REGISTRO").ToString & ": " & s)
                        'Realizamos las separaciones de los errores y advertencias de las polizas colectivas
                        mvarAdvertenciasColectivas.Add(My.Resources.Idioma.AdverEnElRegistro & dataRowElement("NUM_REGISTRO").ToString & ": " & s)
                        NumAdvertenciasGlobal += 1
                    Next
                    ' These counters include records that failed validation, but not rows dropped
                    ' by the RESERVA filter or its Catch.
                    edificiosProcesados += 1
                    registrosTotales += 1
                    NumRevisadasGlobal += 1
                    TieneErrores = False


                    'Verificamos si es momento de actualizar los números de registros procesados, errores y advertencias
                    'en la consola que le sirve de interfaz al usuario
                    If reloj.Dice Then
                        RaiseEvent Avance(reloj.Mensaje(registrosTotales), reloj.AvancePorcentaje(registrosTotales))
                    End If
                    ' These three events fire for every record. Only Avance is limited by
                    ' reloj.Dice.
                    RaiseEvent NumeroPolizas(String.Format(My.Resources.Idioma.NumPoliza, numPoliza))
                    RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.RegistrosNdeM, edificiosProcesados, polizasOrdenadas.LongLength), String.Format(My.Resources.Idioma.RegistrosConErrores, NumErroresGlobal))
                    RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.RegistrosAdvertencia, CStr(NumAdvertenciasGlobal)))
                    ' Matar is checked after each record. Stopping writes the files under the
                    ' names without _Reserva, skips the retention factor of the current policy and
                    ' skips everything after the policy loop, including AlmacenaAmenazas.
                    If Matar Then
                        'Se soolicito la terminacion de la célula de proceso, no hay necesidad de continuar revisando los edificio
                        Call EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd)
                        Exit Sub
                    End If
                Next 'No hay mas registros en el conjunto actual
                Dim fChoque As Double = mvarPolizas(p).FactorRetenidoPoliza
                Dim EdificioInicial As Integer = mvarPolizas(p).EdificioInicial
                Dim EdificioFinal As Integer = mvarPolizas(p).EdificioFinal
                ' Runs after all rows of the policy, giving every building from EdificioInicial to
                ' EdificioFinal the policy's retained factor. If EdificioFinal is less than
                ' EdificioInicial, nothing is set.
                For ptrEdificio As Integer = EdificioInicial To EdificioFinal
                    Call SetFactorRetencionPoliza(ptrEdificio, fChoque)
                Next
            End If
        Next 'No hay más pólizas por revisar

        RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.TotalRegistros, NumRevisadasGlobal), String.Format(My.Resources.Idioma.TotalErrores, NumErroresGlobal))
        RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.TotalAdvertencias, NumAdvertenciasGlobal))

        'Antes de imprimir los errores o advertencias, es necesario conocer el total de errores de indenpendientes
        'para poder realizar las sumas correctamente
        RaiseEvent GeneraConteoErroresXCartera(2, NumErrColectivas, numRegistrosColectivas, mvarAdvertenciasColectivas.Count)
        mvarTablaColectivas = tablaColectivas
        ' With neither scenario evaluation nor verification, NumCorrida 0 matches no Case, so no
        ' file is written. Run 1 writes the _Reserva names and run 2 the plain names. Evaluation
        ' and verification always use the plain names.
        If Not RealizandoEvalEsc And Not RealizandoVerificacion Then
            'Se pueden o deben escribir los errores o advertencias
            Select Case NumCorrida
                Case 1 'Se está procesando la corrida de la cartera de reserva
                    Call EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd, NumCorrida)

                Case 2 'Se está procesando la corrida de la cartera vigente...
                    Call EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd)


            End Select
        Else
            'Se deben escribir los errores
            Call EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd)
        End If
        TieneErrores = False
        RaiseEvent Avance(My.Resources.Idioma.RegistrosColectivosCargados, 100)

        ' Reached only when the whole load finishes. The header-mismatch exit and the Matar exit
        ' both return before this.
        Call AlmacenaAmenazas(listaAmenazas)
    End Sub
    ''' <summary>
    ''' Same steps as CargaColectivas_miniR, but the policies and TB_Incisos come from dsCartera. If
    ''' dsCartera has no TB_Incisos table, tablaIncisos is Nothing and reading its Columns throws.
    ''' </summary>
    Public Sub CargaColectivas_miniR_SQLite(ByVal dsCartera As DataSet, ByVal tablaColectivas As String, ByVal fechaDeCorte As Date, ByVal listaAmenazas As ArrayList, ByVal paisesAutorizados As Hashtable, ByVal modelosAutorizados As Hashtable, ByVal ArchivoErrores As String, ByVal VersionCompleta As Boolean, Optional ByVal NumCorrida As Integer = 0, Optional ByVal RealizandoEvalEsc As Boolean = False, Optional ByVal RealizandoVerificacion As Boolean = False)


        Dim adoAccess As CAdoNet = New CAdoNet
        Dim polizasOrdenadas() As DataRow
        Dim numRegistrosColectivas As Integer = 0

        TipoErrAd = TipoPoliza.colectiva
        Dim listaAdvertencias As New ArrayList
        Dim listaErroresExtraidos As New ArrayList
        Call CargaPolizasColectivas_miniR_SQLite(dsCartera, tablaColectivas, fechaDeCorte, listaErroresExtraidos, listaAdvertencias, VersionCompleta, NumCorrida, RealizandoEvalEsc, RealizandoVerificacion)

        'Tenemos que extraer los errores y advertencias de esta primera lectura de los datos. Es indispensable que 
        'estos mensajes se envien antes de que se revise cualquier edificio de las polizas colectivas. Estos mensajes
        'se almacenan en las tablas de errores y advertencias y ademas en una tablas de errores y advertencias
        'separadas para las polizas colectivas, esto ultimo para tener la posibilidad de separar los errores y advertencias
        'independientes de los colectivos cuando se escriban todos los errores
        If listaErroresExtraidos.Count > 0 Then
            For Each s As String In listaErroresExtraidos
                If s.Contains("*") Then
                    mvarErrores.Add(s)
                    'Realizamos las separaciones de los errores y advertencias para las polizas colectivas
                    mvarErroresColectivas.Add(s.Replace("*", ""))
                Else
                    mvarErrores.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & s)
                    'Realizamos las separaciones de los errores y advertencias para las polizas colectivas
                    mvarErroresColectivas.Add(My.Resources.Idioma.CarteraColectiva & s)
                End If
            Next
            NumErroresGlobal += listaErroresExtraidos.Count
            NumErrColectivas += listaErroresExtraidos.Count
            TieneErrores = True
        End If

        'Las advertencias
        If listaAdvertencias.Count > 0 Then
            For Each s As String In listaAdvertencias
                If s.Contains("*") Then
                    mvarAdvertencias.Add(s)
                    'Realizamos las separaciones de los errores y advertencias para las polizas colectivas
                    mvarAdvertenciasColectivas.Add(s.Replace("*", ""))
                Else
                    mvarAdvertencias.Add("Tablas de pólizas colectivas*" & My.Resources.Idioma.CarteraColectiva & s)
                    'Realizamos las separaciones de los errores y advertencias para las polizas colectivas
                    mvarAdvertenciasColectivas.Add(My.Resources.Idioma.CarteraColectiva & s)
                End If
            Next
            NumAdvertenciasGlobal += listaAdvertencias.Count
        End If

        'Ahora vamos con los conjuntos
        Dim tablaIncisos As DataTable = dsCartera.Tables("TB_Incisos")
        ' Header check against modelosAutorizados. It must pass before any row is read.
        Dim listaDiferencias As ArrayList = VerificaEncabezadoDeTabla(modelosAutorizados, tablaIncisos.Columns)

        If listaDiferencias.Count > 0 Then
            'Existen diferencias en los encabezados de la tablas
            For Each s As String In listaDiferencias
                mvarErrores.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & My.Resources.Idioma.PolizasColectivas & s)
                'Realizamos las separaciones de los errores y advertencias para las polizas colectivas
                mvarErroresColectivas.Add(My.Resources.Idioma.PolizasColectivas & s)
                NumErroresGlobal += 1
            Next
            tablaIncisos.Dispose()
            Call EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd)
            Exit Sub
        End If
        Dim edificiosProcesados As Integer = 0
        Dim registrosTotales As Integer = 0
        Dim reloj As New Relojito(tablaIncisos.Rows.Count, My.Resources.Idioma.CargandoColectivas)
        For p As Integer = 1 To NumPolizas
            edificiosProcesados = 0
            If CType(Poliza(p), CabezaPoliza).Tipo <> TiposPoliza.Riesgo_No_Valuable Then
                'En esta poliza no se ha definifo si la poliza tiene jerarquia, generamos el arreglo o lista ordenada
                Dim numPoliza As String = mvarPolizas(p).Clave
                polizasOrdenadas = tablaIncisos.Select("NUM_POLIZA = '" & Replace(mvarPolizas(p).Clave, "'", "''") & "'")
                numRegistrosColectivas += polizasOrdenadas.Count
                'El siguiente arreglo tiene la poliza que vamos a revisar, ya se trate de una poliza jerarquizada o no
                For Each dataRowElement As DataRow In polizasOrdenadas
                    Dim NPoliza As String = dataRowElement("NUM_POLIZA").ToString.Trim
                    Dim CodRamo As String = dataRowElement("RAMO").ToString.Trim
                    Dim Datos As New DatosEdificio(CodRamo)
                    Dim resultados As CResultadosValidacion = Datos.LlenaEdificioAccess(dataRowElement, fechaDeCorte, mvarPolizas(p), paisesAutorizados, modelosAutorizados)
                    Dim reservaInciso As Byte
                    Try
                        Byte.TryParse(CType(dataRowElement.Item("RESERVA"), String), reservaInciso)
                    Catch ex As Exception
                        mvarErrores.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & String.Format(My.Resources.Idioma.NoCampoReserva, NPoliza))
                        'Realizamos las separaciones de los errores y advertencias para las polizas colectivas
                        mvarErroresColectivas.Add(String.Format(My.Resources.Idioma.NoCampoReserva, NPoliza))
                        NumErroresGlobal += 1
                        NumErrColectivas += 1
                        Continue For
                    End Try
                    If VersionCompleta Then
                        'Si se esta corriendo una simulación y es la corrida con polizas de reserva, si este edificio/riesgo no es de reserva pasarlo de largo para el siguiente
                        If Not RealizandoEvalEsc And Not RealizandoVerificacion Then
                            Select Case NumCorrida
                                Case 2 'Se está procesando la corrida de la cartera vigente...
                                    If reservaInciso = 1 Then
                                        'este es de reserva no se agrega
                                        Continue For
                                    End If
                                Case 1 'Se está procesando la corrida de la cartera de reserva
                                    If reservaInciso = 0 Then
                                        'este es de vigencia no se agrega
                                        Continue For
                                    End If
                            End Select
                        End If
                    End If
                    'Si se realiza la evaluacion por escenario forzosamente se está procesando la vigencia...
                    If resultados.Errores.Count = 0 Then

                        Call AgregaEdificio(Datos, fechaDeCorte, mvarPolizas(p))
                    Else
                        'Hay errores al validar la existencia de uno o más datos del edificio
                        'Se agrega el mensaje a la coleccion de mensajes (generalmente o siempre
                        'será error
                        For Each s As String In resultados.Errores
                            mvarErrores.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & My.Resources.Idioma.ErrorEnElRegistro & dataRowElement("NUM_REGISTRO").ToString & ": " & s)
                            'Realizamos las separaciones de los errores y advertencias de las polizas colectivas
                            mvarErroresColectivas.Add(My.Resources.Idioma.ErrorEnElRegistro & dataRowElement("NUM_REGISTRO").ToString & ": " & s)
                            NumErroresGlobal += 1
                            TieneErrores = True
                            NumErrColectivas += 1
                        Next
                    End If
                    For Each s As String In resultados.Advertencias
                        mvarAdvertencias.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & My.Resources.Idioma.AdverEnElRegistro & dataRowElement("NUM_REGISTRO").ToString & ": " & s)
                        'Realizamos las separaciones de los errores y advertencias de las polizas colectivas
                        mvarAdvertenciasColectivas.Add(My.Resources.Idioma.AdverEnElRegistro & dataRowElement("NUM_REGISTRO").ToString & ": " & s)
                        NumAdvertenciasGlobal += 1
                    Next
                    edificiosProcesados += 1
                    registrosTotales += 1
                    NumRevisadasGlobal += 1
                    TieneErrores = False


                    'Verificamos si es momento de actualizar los números de registros procesados, errores y advertencias
                    'en la consola que le sirve de interfaz al usuario
                    If reloj.Dice Then
                        RaiseEvent Avance(reloj.Mensaje(registrosTotales), reloj.AvancePorcentaje(registrosTotales))
                    End If
                    RaiseEvent NumeroPolizas(String.Format(My.Resources.Idioma.NumPoliza, numPoliza))
                    RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.RegistrosNdeM, edificiosProcesados, polizasOrdenadas.LongLength), String.Format(My.Resources.Idioma.RegistrosConErrores, NumErroresGlobal))
                    RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.RegistrosAdvertencia, CStr(NumAdvertenciasGlobal)))
                    If Matar Then
                        'Se soolicito la terminacion de la célula de proceso, no hay necesidad de continuar revisando los edificio
                        Call EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd)
                        Exit Sub
                    End If
                Next 'No hay mas registros en el conjunto actual
                Dim fChoque As Double = mvarPolizas(p).FactorRetenidoPoliza
                Dim EdificioInicial As Integer = mvarPolizas(p).EdificioInicial
                Dim EdificioFinal As Integer = mvarPolizas(p).EdificioFinal
                For ptrEdificio As Integer = EdificioInicial To EdificioFinal
                    Call SetFactorRetencionPoliza(ptrEdificio, fChoque)
                Next
            End If
        Next 'No hay más pólizas por revisar

        RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.TotalRegistros, NumRevisadasGlobal), String.Format(My.Resources.Idioma.TotalErrores, NumErroresGlobal))
        RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.TotalAdvertencias, NumAdvertenciasGlobal))

        'Antes de imprimir los errores o advertencias, es necesario conocer el total de errores de indenpendientes
        'para poder realizar las sumas correctamente
        RaiseEvent GeneraConteoErroresXCartera(2, NumErrColectivas, numRegistrosColectivas, mvarAdvertenciasColectivas.Count)
        mvarTablaColectivas = tablaColectivas
        If Not RealizandoEvalEsc And Not RealizandoVerificacion Then
            'Se pueden o deben escribir los errores o advertencias
            Select Case NumCorrida
                Case 1 'Se está procesando la corrida de la cartera de reserva
                    Call EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd, NumCorrida)

                Case 2 'Se está procesando la corrida de la cartera vigente...
                    Call EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd)


            End Select
        Else
            'Se deben escribir los errores
            Call EscribeErroresAdvertencias(ArchivoErrores, TipoErrAd)
        End If
        TieneErrores = False
        RaiseEvent Avance(My.Resources.Idioma.RegistrosColectivosCargados, 100)

        Call AlmacenaAmenazas(listaAmenazas)
    End Sub
    ''' <summary>
    ''' Writes the errors, then the warnings, of one policy kind to a text file in folder ruta. Both
    ''' header lines are written even when the lists are empty.
    ''' </summary>
    Public Sub EscribeErroresAdvertencias(ByVal ruta As String, ByVal tipoPoliza As CCartera.TipoPoliza, Optional ByVal NumeroCorrida As Integer = 0)
        Dim StreamWriterOutput As StreamWriter = Nothing
        Dim archivo As String = Nothing
        Dim estructuraErrores, estructuraAdvertencias As String
        Try

            RaiseEvent Avance(My.Resources.Idioma.EscribiendoArchivoErrores, 99)

            'Creamos el nombre de los archivos, dependiendo del tipo de poliza, así será el
            'nombre del archivo en que se almacenen los errores
            Select Case NumeroCorrida
                Case 1 'Se está procesando la corrida de la cartera de reserva
                    If tipoPoliza = CCartera.TipoPoliza.independiente Then
                        archivo = "_Errores_Reserva.txt"
                    ElseIf tipoPoliza = CCartera.TipoPoliza.colectiva Then
                        archivo = "_ErroresColectiva_Reserva.txt"
                    ElseIf tipoPoliza = CCartera.TipoPoliza.riesgosNoValuables Then
                        archivo = "_ErroresRiesgosNoValuables_Reserva.txt"
                    ElseIf tipoPoliza = CCartera.TipoPoliza.cumulos Then
                        archivo = "_ErroresCumulos_Reserva.txt"
                    End If

                Case Else
                    If tipoPoliza = CCartera.TipoPoliza.independiente Then
                        archivo = "_Errores.txt"
                    ElseIf tipoPoliza = CCartera.TipoPoliza.colectiva Then
                        archivo = "_ErroresColectiva.txt"
                    ElseIf tipoPoliza = CCartera.TipoPoliza.riesgosNoValuables Then
                        archivo = "_ErroresRiesgosNoValuables.txt"
                    ElseIf tipoPoliza = CCartera.TipoPoliza.cumulos Then
                        archivo = "_ErroresCumulos.txt"
                    End If

            End Select
            ' ruta is taken as a folder. E.g. ruta "out", colectiva, NumeroCorrida 1 gives
            ' "out\_ErroresColectiva_Reserva.txt". A kind not listed above leaves archivo as
            ' Nothing, so Path.Combine throws and no file is written.
            ruta = Path.Combine(ruta, archivo)

            'La primera posición en cada conjunto de mensaje de error o advertencia, establece si se
            'trata de un mensaje para polizas independientes o colectivas
            StreamWriterOutput = New StreamWriter(ruta)

            ' The writer replaces any existing file of that name. Colectiva lines carry no table
            ' prefix, unlike mvarErrores.
            If tipoPoliza = CCartera.TipoPoliza.independiente Then

                StreamWriterOutput.WriteLine(My.Resources.Idioma.Errores_)
                For Each estructuraErrores In mvarErroresIndependientes
                    StreamWriterOutput.WriteLine(estructuraErrores)
                Next
                StreamWriterOutput.WriteLine(My.Resources.Idioma.Advertencias_)
                For Each estructuraAdvertencias In mvarAdvertenciasIndependientes
                    StreamWriterOutput.WriteLine(estructuraAdvertencias)
                Next
            ElseIf tipoPoliza = CCartera.TipoPoliza.colectiva Then
                StreamWriterOutput.WriteLine(My.Resources.Idioma.Errores_)
                For Each estructuraErrores In mvarErroresColectivas
                    StreamWriterOutput.WriteLine(estructuraErrores)
                Next
                StreamWriterOutput.WriteLine(My.Resources.Idioma.Advertencias_)
                For Each estructuraAdvertencias In mvarAdvertenciasColectivas
                    StreamWriterOutput.WriteLine(estructuraAdvertencias)
                Next

            ElseIf tipoPoliza = CCartera.TipoPoliza.riesgosNoValuables Then
                StreamWriterOutput.WriteLine(My.Resources.Idioma.Errores_)
                For Each estructuraErrores In mvarErroresRiesgosNoValuables
                    StreamWriterOutput.WriteLine(estructuraErrores)
                Next
                StreamWriterOutput.WriteLine(My.Resources.Idioma.Advertencias_)
                For Each estructuraAdvertencias In mvarAdvertenciasRiesgosNoValuables
                    StreamWriterOutput.WriteLine(estructuraAdvertencias)
                Next

            ElseIf tipoPoliza = CCartera.TipoPoliza.cumulos Then
                StreamWriterOutput.WriteLine(My.Resources.Idioma.Errores_)
                For Each estructuraErrores In mvarErroresCumulos
                    StreamWriterOutput.WriteLine(estructuraErrores)
                Next
                StreamWriterOutput.WriteLine(My.Resources.Idioma.Advertencias_)
                For Each estructuraAdvertencias In mvarAdvertenciasCumulos
                    StreamWriterOutput.WriteLine(estructuraAdvertencias)
                Next
            End If
        Catch ex As Exception
        Finally
            ' The empty Catch swallows every exception, so the caller gets no sign that writing
            ' failed. Finally still closes the writer, so lines written before a failure are
            ' flushed.
            If StreamWriterOutput IsNot Nothing Then
                StreamWriterOutput.Close()
            End If
        End Try


    End Sub
#End Region
End Class
