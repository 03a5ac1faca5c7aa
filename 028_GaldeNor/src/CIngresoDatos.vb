' Loads insurance policies and their buildings from DataTables into the shared arrays
' G_CABEZA_POLIZA and G_CARTERA. Each policy enters through a CargaVarGlobCabecera overload, which
' appends a header with its building range and layers and then passes the building rows to
' CargaVarGlobTBCartera. That method fills one G_CARTERA slot per row and adds to the shared
' totals Val_Aseg_Total, Val_Indem_Ret and Val_Ind_Total. It also locates each building by
' coordinates or postal code and reports location problems through AgregarAdverTBAdver into
' TBAdvert. Policies must be loaded one at a time, since each call builds on the counters
' G_NUM_POLIZAS and G_NUM_EDIFICIOS left by the previous one.
Imports GaldeNor.CPrincipal
Imports GaldeNor.My.Resources
Imports System.Text.Json
Imports System.Text.Json.Serialization
Public Class CIngresoDatos

    ''' <summary>
    ''' Set only by the general CargaVarGlobCabecera overload. CargaVarGlobTBCartera reads them
    ''' during that same call for policy types other than 1; the type-1 path takes its dates from
    ''' each building row instead.
    ''' </summary>
    Private DateInicio As Date  '* guarda la fecha de inicio de la poliza
    Private DateFin As Date     '* guarda la fecha de finalizacion de la poliza
    ''' <summary>
    ''' One locator is kept for the life of the object. Each CargaVarGlobTBCartera call opens it
    ''' with IniciaLocaliza, loads roughness polygons through it, and closes it with CierraLocaliza
    ''' both at the normal end and on cancel.
    ''' </summary>
    Private OLocaliza As New claseLocaliza
    ''' <summary>
    ''' Receives one row per building with location warnings. Nothing in this class creates it, so
    ''' the caller must assign a table with the Multilenguaje warning columns before any load that
    ''' can raise a warning.
    ''' </summary>
    Public TBAdvert As DataTable

    ''' <summary>
    ''' Needs no setup: OLocaliza is created by its field initializer and TBAdvert is assigned from
    ''' outside.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Registers a type-1 policy whose buildings follow those already loaded. It sets neither
    ''' ValorTotal, the layers nor the policy dates. Type 1 reads its dates and retention from each
    ''' building row, so none of those header values are needed.
    ''' </summary>
    Public Sub CargaVarGlobCabecera(ByVal TablaCartera As DataTable)

        '** Cargamos el la tabla la variable global de datos generales
        G_CABEZA_POLIZA(0).EdificioInicial = 1
        '* Contabilizamos la poliza
        G_NUM_POLIZAS += 1

        '* redimensionamos la varible global a el numero de polizas que contamos
        ReDim Preserve G_CABEZA_POLIZA(G_NUM_POLIZAS)

        '* el edificio inicial de la poliza
        G_CABEZA_POLIZA(G_NUM_POLIZAS).EdificioInicial = G_NUM_EDIFICIOS + 1

        '* numero de edificios de la poliza
        G_CABEZA_POLIZA(G_NUM_POLIZAS).NumEdificios = TablaCartera.Rows.Count

        '* ponemos la bandera para indicar que la poliza es de tipo FHM
        G_CABEZA_POLIZA(G_NUM_POLIZAS).Tipo = 1

        '** mandamos a llamar a la funcion que llena las variables globales de los edificios
        CargaVarGlobTBCartera(TablaCartera, 1)

    End Sub
    ''' <summary>
    ''' Registers a policy of any input type after the previously registered one. Its first building
    ''' follows the previous header's range, input type 1 becomes internal 2 and 2 becomes 3, and
    ''' its dates are kept for the building loop. The layer loop adds each layer's width, net of
    ''' coinsurance and times retention, to Val_Indem_Ret and Val_Ind_Total. Indem_Ret_PC is set to
    ''' the increase of Val_Indem_Ret across that loop, so it holds only this policy's share while
    ''' the global keeps the portfolio sum.
    ''' </summary>
    Public Sub CargaVarGlobCabecera(ByVal TBCarteraXNumPoliza As DataTable, ByVal DRowTBDatosGenerales As DataRow, ByVal TBCapasXNumPoliza As DataTable, ByVal SumaValorAsegurable As Double)

        ' Both are Byte, so layer counts and indices above 255 do not fit; SegundaCapa is the
        ' layer slot written next.
        Dim NumCapas As Byte, SegundaCapa As Byte

        '** Cargamos el la tabla la variable global de datos generales
        G_CABEZA_POLIZA(0).EdificioInicial = 1
        '* Contabilizamos la poliza
        G_NUM_POLIZAS += 1

        '* redimensionamos la varible global a el numero de polizas que contamos
        ReDim Preserve G_CABEZA_POLIZA(G_NUM_POLIZAS)

        '* el edificio inicial lo calculamos basandonos en el numero de edificios de la poliza anterior
        G_CABEZA_POLIZA(G_NUM_POLIZAS).EdificioInicial = G_CABEZA_POLIZA(G_NUM_POLIZAS - 1).EdificioInicial + G_CABEZA_POLIZA(G_NUM_POLIZAS - 1).NumEdificios

        '* numero de edificios de la poliza
        G_CABEZA_POLIZA(G_NUM_POLIZAS).NumEdificios = TBCarteraXNumPoliza.Rows.Count

        '* tipo de poliza
        G_CABEZA_POLIZA(G_NUM_POLIZAS).Tipo = DRowTBDatosGenerales(Multilenguaje.TIPOPOLIZA)

        ' ValorTotal is the divisor used to share Indem_Ret_PC over the buildings. The shares add
        ' up to Indem_Ret_PC only when it equals the sum of the rows' four insurable values.
        G_CABEZA_POLIZA(G_NUM_POLIZAS).ValorTotal = SumaValorAsegurable

        '* convertimos el tipo de poliza de entrada al tipo usado en el calculo
        If G_CABEZA_POLIZA(G_NUM_POLIZAS).Tipo = 1 Then
            ' If/ElseIf runs one branch, so an input 1 ends as 2 and is not carried on to 3. Other
            ' input values are kept as read, and CargaVarGlobTBCartera's Select Case has branches
            ' only for 1, 2 and 3.
            G_CABEZA_POLIZA(G_NUM_POLIZAS).Tipo = 2
        ElseIf G_CABEZA_POLIZA(G_NUM_POLIZAS).Tipo = 2 Then
            G_CABEZA_POLIZA(G_NUM_POLIZAS).Tipo = 3 'poliza de Propiedad por Valores Fijos (facultativa)
        End If

        '* cargamos la fecha de inicio y la de final de poliza
        DateInicio = DRowTBDatosGenerales(Multilenguaje.FECHAINICIO)
        ' These fields keep only the latest policy's dates; CargaVarGlobTBCartera reads them later
        ' in this same call, before another header can replace them.
        DateFin = DRowTBDatosGenerales(Multilenguaje.FECHAFIN)

        '* calculamos el indice que tendra la capa
        If G_CABEZA_POLIZA(G_NUM_POLIZAS).Tipo = 3 Then '* Poliza de Propiedad por Valores Fijos (facultativa)
            ' Type 3 stores its first row only as the floor L(0) and counts the others as layers.
            ' With limits 1000, 5000 and 12000, L becomes 1000, 5000, 12000 and NumCapas is 2. A
            ' first layer with 20% coinsurance and 50% retention adds (5000 - 1000) * 0.8 = 3200
            ' to Val_Ind_Total and 3200 * 0.5 = 1600 to Val_Indem_Ret. An empty layer table makes
            ' Rows.Count - 1 negative, which a Byte cannot hold.
            NumCapas = TBCapasXNumPoliza.Rows.Count - 1
            SegundaCapa = 0
        Else
            NumCapas = TBCapasXNumPoliza.Rows.Count
            ' Other types write rows to slots 1 to N and never write L(0) here. The first layer's
            ' width is therefore measured from whatever Capas.initialize leaves in L(0).
            SegundaCapa = 1
        End If

        '* inicializamos la variable que contendra el numero de capas de la poliza
        G_CABEZA_POLIZA(G_NUM_POLIZAS).Numcapas = NumCapas

        '* inicilizamos las capas de nuestra estructura de las capas
        G_CABEZA_POLIZA(G_NUM_POLIZAS).Capas.initialize(NumCapas)

        '* guardamos el indemnizatorio a retener acumulado hasta ahora
        Indem_Ret_PC = Val_Indem_Ret

        '* recorremos las filas de la de la tabla de capas y las cargamos en las capas de nuestra varible global
        For Each DRowTBCapasXNumPoliza As DataRow In TBCapasXNumPoliza.Rows

            '* primera capa de una poliza facultativa
            If SegundaCapa = 0 And G_CABEZA_POLIZA(G_NUM_POLIZAS).Tipo = 3 Then
                '* Asignamos a nuestras capas sus respectivos limites
                G_CABEZA_POLIZA(G_NUM_POLIZAS).Capas.L(SegundaCapa) = DRowTBCapasXNumPoliza(Multilenguaje.LIMITEMAXIMO)
                ' The floor row contributes no retention, coinsurance or totals. Only later rows,
                ' whose width L(i) - L(i-1) needs this floor, add to Val_Indem_Ret and
                ' Val_Ind_Total.
                SegundaCapa = SegundaCapa + 1

                '* el resto de las capas
            Else
                '* Asignamos a nuestras capas sus respectivos limites
                G_CABEZA_POLIZA(G_NUM_POLIZAS).Capas.L(SegundaCapa) = DRowTBCapasXNumPoliza(Multilenguaje.LIMITEMAXIMO)
                '* y asignamos a nuestras capas sus respectivas retenciones
                G_CABEZA_POLIZA(G_NUM_POLIZAS).Capas.Ret(SegundaCapa) = DRowTBCapasXNumPoliza(Multilenguaje.RETENCION)

                '* Buscamos que la poliza sea facultativa para cargar el coaseguro
                If G_CABEZA_POLIZA(G_NUM_POLIZAS).Tipo = 3 Then

                    '* Almacenamos el coaseguro
                    G_CABEZA_POLIZA(G_NUM_POLIZAS).Capas.Coa(SegundaCapa) = DRowTBCapasXNumPoliza(Multilenguaje.COASEGURO)
                Else
                    ' Non-facultative layers carry no coinsurance, so the factor (1 - Coa / 100)
                    ' below is 1 and their full width counts toward both totals.
                    G_CABEZA_POLIZA(G_NUM_POLIZAS).Capas.Coa(SegundaCapa) = 0
                End If

                '* Obtemos la cantidad total de indemnizatorios a retener
                Val_Indem_Ret += (G_CABEZA_POLIZA(G_NUM_POLIZAS).Capas.L(SegundaCapa) - G_CABEZA_POLIZA(G_NUM_POLIZAS).Capas.L(SegundaCapa - 1)) _
                                * (1 - G_CABEZA_POLIZA(G_NUM_POLIZAS).Capas.Coa(SegundaCapa) / 100) * G_CABEZA_POLIZA(G_NUM_POLIZAS).Capas.Ret(SegundaCapa) / 100

                '* Obtenemos el total de indemnizatorios de la poliza
                Val_Ind_Total += (G_CABEZA_POLIZA(G_NUM_POLIZAS).Capas.L(SegundaCapa) - G_CABEZA_POLIZA(G_NUM_POLIZAS).Capas.L(SegundaCapa - 1)) _
                                * (1 - G_CABEZA_POLIZA(G_NUM_POLIZAS).Capas.Coa(SegundaCapa) / 100)

                '* Incrementamos CONTADOR
                SegundaCapa = SegundaCapa + 1
            End If
        Next

        '* Obtemos la cantidad total de indemnizatorios a retener FINAL
        Indem_Ret_PC = Val_Indem_Ret - Indem_Ret_PC

        '* mandamos a llamar a la funcion que recorre la tabla que contiene las obras de una poliza
        CargaVarGlobTBCartera(TBCarteraXNumPoliza, G_CABEZA_POLIZA(G_NUM_POLIZAS).Tipo)

    End Sub
    ''' <summary>
    ''' Fills the G_CARTERA slots after the G_NUM_EDIFICIOS already loaded, one per row in row
    ''' order, then sets G_NUM_EDIFICIOS to the array's new upper bound. TipoPoliza picks the
    ''' indemnity rules: 1 uses each row's own retention, deductibles, coinsurance and dates; 2
    ''' derives an equivalent deductible and coinsurance; 3 only sets the limit. Types other than 1
    ''' share out Indem_Ret_PC from header G_CABEZA_POLIZA(G_NUM_POLIZAS), so this must run right
    ''' after its policy is registered. Each processed row is deleted and the deletions accepted at
    ''' the end.
    ''' </summary>
    Private Sub CargaVarGlobTBCartera(ByVal TBCartera As DataTable, ByVal TipoPoliza As Byte)
        '************************************************************************************
        '*  Nombre: CargaVarGlobTBCartera                                                   *
        '*  Función: Rellena los datos de la tabla global de edificios con los datos        * 
        '*           cargados en la tabla de cartera Correspondiente                        *
        '************************************************************************************

        Dim HectareasUltimoEdificio As Double

        ' Declared once for the whole loop, so a row whose postal code is in neither lookup range
        ' keeps the value an earlier row left here.
        Dim ResLocaliza As ResLocaliza
        ' Last postal-code result. It is reused for a building without usable coordinates when its
        ' postal code and sea-front flag match those of the last lookup.
        Dim ResAnterior As ResLocaliza '* ultima localizacion por codigo postal

        ' Only its PLEstado flag is read, to decide whether a sea-front lookup is attempted for
        ' the postal code.
        Dim ResVerCoordenada As VerLocaliza
        ' CPAnterior and ValidarPlAnterior start at 0. The first building without usable
        ' coordinates is therefore looked up unless both its postal code and its sea-front flag
        ' are 0.
        Dim CPAnterior As Integer  '* se usa para texto
        Dim ValidarPlAnterior As Byte  '* si es usado para primera linea

        ' Its Mexico flag decides whether the row's own coordinates become the position. It is
        ' cleared at the start of each row, so a row without coordinates does not inherit an
        ' earlier row's test.
        Dim VerCoordenada As FnPoligonos.ResVerCoord
        ' Set when the row supplies a numeric roughness, which then wins over both the sea-front
        ' rule and the located factor.
        Dim Rugosidad As Boolean
        ' Holds a money amount, not a percentage: the building's insurable value after deductibles
        ' and coinsurance. Only type 1 reads it after the Select Case, as the base for IndemRet
        ' and Val_Ind_Total.
        Dim Coaseguro As Double
        ' Slot offset, starting at 1: a row goes to G_NUM_EDIFICIOS + Contador, so with 5
        ' buildings loaded the first row fills slot 6.
        Dim Contador As Integer

        ' Location warning bits for the current row: 40 outside Mexico, 41 point not in the given
        ' state, 42 sea-front lookup not honoured, 43 no municipality or no usable postal code, 44
        ' given state differs from the located one. Each bit is added at most once per row, so the
        ' sum equals a bitwise OR.
        Dim MaskError As Long ''* Contador

        ' Earned and unearned factors below are day differences from this date divided by 365.
        Dim FechaCorte As Date = Program._analysis.CutOffDate

        '* inicializamos nuestra variable para contar en que renglon del edificio nos encontramos
        Contador = 1
        MaskError = 0

        'Hacemos espacio para los edificios de la tabla
        ReDim Preserve G_CARTERA(G_NUM_EDIFICIOS + TBCartera.Rows.Count)


        ' Paired with CierraLocaliza after the loop. The cancel exit inside the loop makes the
        ' same call before it returns.
        OLocaliza.IniciaLocaliza()

        ' Runs once per call, before the first row. The roughness polygons are therefore in place,
        ' and CierraRugosidad has already run, by the time AsignaRugosidad_V2 is called inside the
        ' loop.
        OLocaliza.InicializaRugosidad()
        OLocaliza.CargaPoligonosRugosidad_V2()
        OLocaliza.CierraRugosidad()

        ' Row order matters: consecutive buildings with equal postal code and sea-front flag share
        ' one lookup through ResAnterior.
        For Each DRowTBCartera As DataRow In TBCartera.Rows

            '* Detectamos boton pulsado
            If BanderaPararProceso Then
                ' On cancel the building count drops to 0 and the locator is closed before
                ' leaving. G_NUM_POLIZAS, the headers and the totals added so far stay as they
                ' are, and AcceptChanges and the final count update are skipped.
                G_NUM_EDIFICIOS = 0
                OLocaliza.CierraLocaliza()
                Funciones_Generales.cancelarEvaluacion()
                Exit Sub
            End If

            ' Reset per row so a roughness given on an earlier row does not block the derived
            ' value on this one.
            Rugosidad = False

            '**  Numero de Poliza
            G_CARTERA(G_NUM_EDIFICIOS + Contador).NumPoliza = DRowTBCartera(Multilenguaje.NUM_POLIZA)

            '**  Número de Registro
            G_CARTERA(G_NUM_EDIFICIOS + Contador).NumRegistro = DRowTBCartera(Multilenguaje.NUM_REGISTRO)

            '**  Valor Asegurable
            HectareasUltimoEdificio = DRowTBCartera(Multilenguaje.INM_VALOR_ASEGURABLE) +
                                                DRowTBCartera(Multilenguaje.CONT_VALOR_ASEGURABLE) +
                                                DRowTBCartera(Multilenguaje.CONSEC_VALOR_ASEGURABLE) +
                                                DRowTBCartera(Multilenguaje.CONVENIO_VALOR_ASEGURABLE)

            ' The four coverage values INM, CONT, CONSEC and CONVENIO add up to the building's
            ' value, which also feeds the portfolio total.
            Val_Aseg_Total += HectareasUltimoEdificio
            G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Asegurable = HectareasUltimoEdificio
            ' Each weight is that coverage's share of the total: 600, 300, 100 and 0 give 1000 and
            ' weights 0.6, 0.3, 0.1 and 0. The formulas below rebuild each coverage's value as
            ' Asegurable times its weight.
            G_CARTERA(G_NUM_EDIFICIOS + Contador).PesoInm = DRowTBCartera(Multilenguaje.INM_VALOR_ASEGURABLE) / HectareasUltimoEdificio
            G_CARTERA(G_NUM_EDIFICIOS + Contador).PesoCont = DRowTBCartera(Multilenguaje.CONT_VALOR_ASEGURABLE) / HectareasUltimoEdificio
            G_CARTERA(G_NUM_EDIFICIOS + Contador).PesoConsec = DRowTBCartera(Multilenguaje.CONSEC_VALOR_ASEGURABLE) / HectareasUltimoEdificio
            G_CARTERA(G_NUM_EDIFICIOS + Contador).PesoConvenio = DRowTBCartera(Multilenguaje.CONVENIO_VALOR_ASEGURABLE) / HectareasUltimoEdificio

            '* dependiendo del tipo de poliza efectuamos una serie de operaciones
            Select Case TipoPoliza

                ' Type 1 works per building: retention, deductibles, coinsurance and limits come
                ' from the row, and the retained amount goes straight into Val_Indem_Ret rather
                ' than coming from layers.
                Case 1

                    '*** Equivalente Retencion
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Retencion = DRowTBCartera(Multilenguaje.PORCENTAJE_RETENCION)
                    ' The first-loss kind chooses how the net amount is built: 0 charges each
                    ' coverage's full value, 1 caps INM plus CONT at the first-loss amount, and 2
                    ' caps INM, CONT and CONSEC together. A value outside 0 to 2 sets none of
                    ' these fields and adds nothing to Val_Indem_Ret in this step.
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Tipo_Primer_Riesgo = DRowTBCartera(Multilenguaje.TIPO_PRIMER_RIESGO)

                    '**  Calculamos VI_Total
                    Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).Tipo_Primer_Riesgo
                        Case Is = 0

                            '*** Equivalente Deducible

                            '** Indicamos el % de Deducible que tiene cada oficina
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Deducible = DRowTBCartera(Multilenguaje.INM_DEDUCIBLE)
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).DeducibleCont = DRowTBCartera(Multilenguaje.CONT_DEDUCIBLE)
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).DeducibleConsec = DRowTBCartera(Multilenguaje.CONSEC_DEDUCIBLE)
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).DeducibleConvenio = DRowTBCartera(Multilenguaje.CONVENIO_DEDUCIBLE)

                            '*** Equivalente Coaseguro

                            '** Indicamos el % de Coaseguro que tiene cada oficina
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Coaseguro = DRowTBCartera(Multilenguaje.INM_COASEGURO)
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).CoaseguroCont = DRowTBCartera(Multilenguaje.CONT_COASEGURO)
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).CoaseguroConsec = DRowTBCartera(Multilenguaje.CONSEC_COASEGURO)
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).CoaseguroConvenio = DRowTBCartera(Multilenguaje.CONVENIO_COASEGURO)

                            '**  Calculamos VI_Total

                            With G_CARTERA(G_NUM_EDIFICIOS + Contador)
                                ' Each coverage is reduced by its deductible and then its
                                ' coinsurance, both in percent. An INM value of 600 with a 2%
                                ' deductible and 10% coinsurance gives 600 * 0.98 * 0.9 = 529.2;
                                ' with 50% retention that adds 264.6 to Val_Indem_Ret.
                                Coaseguro = DRowTBCartera(Multilenguaje.INM_VALOR_ASEGURABLE) * (1 - .Equivalente.Deducible / 100) * (1 - .Equivalente.Coaseguro / 100) +
                                            DRowTBCartera(Multilenguaje.CONT_VALOR_ASEGURABLE) * (1 - .DeducibleCont / 100) * (1 - .CoaseguroCont / 100) +
                                            DRowTBCartera(Multilenguaje.CONSEC_VALOR_ASEGURABLE) * (1 - .DeducibleConsec / 100) * (1 - .CoaseguroConsec / 100) +
                                            DRowTBCartera(Multilenguaje.CONVENIO_VALOR_ASEGURABLE) * (1 - .DeducibleConvenio / 100) * (1 - .CoaseguroConvenio / 100)

                                Val_Indem_Ret += .Equivalente.Retencion / 100 * Coaseguro
                            End With

                        Case Is = 1

                            '*** Equivalente Deducible

                            '** Indicamos el % de Deducible que tiene cada oficina
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Deducible = DRowTBCartera(Multilenguaje.INM_DEDUCIBLE)
                            ' No CONT deductible or coinsurance is read here. CONT is covered by
                            ' the first-loss amount together with INM, and the formula below
                            ' charges it with the INM rates through PesoInm + PesoCont.
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).DeducibleConsec = DRowTBCartera(Multilenguaje.CONSEC_DEDUCIBLE)
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).DeducibleConvenio = DRowTBCartera(Multilenguaje.CONVENIO_DEDUCIBLE)

                            '*** Equivalente Coaseguro

                            '** Indicamos el % de Coaseguro que tiene cada oficina
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Coaseguro = DRowTBCartera(Multilenguaje.INM_COASEGURO)
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).CoaseguroConsec = DRowTBCartera(Multilenguaje.CONSEC_COASEGURO)
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).CoaseguroConvenio = DRowTBCartera(Multilenguaje.CONVENIO_COASEGURO)

                            'MONTO DEL PRIMER RIESGO
                            If DRowTBCartera(Multilenguaje.MONTO_PRIMER_RIESGO) > DRowTBCartera(Multilenguaje.INM_VALOR_ASEGURABLE) + DRowTBCartera(Multilenguaje.CONT_VALOR_ASEGURABLE) Then
                                ' The first-loss limit never exceeds INM plus CONT: with 600 and
                                ' 300, an amount of 1200 becomes 900, while 800 stays 800.
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Limite = DRowTBCartera(Multilenguaje.INM_VALOR_ASEGURABLE) + DRowTBCartera(Multilenguaje.CONT_VALOR_ASEGURABLE)
                            Else
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Limite = DRowTBCartera(Multilenguaje.MONTO_PRIMER_RIESGO)
                            End If


                            '* Limite consecuencial: el limite maximo, acotado a (Valor Consecuencial * Periodo de Cobertura) / 365;
                            '* si no hay limite maximo se usa (Valor Consecuencial * Periodo de Cobertura) / 365
                            If DRowTBCartera(Multilenguaje.CONSEC_LIMITE_MAXIMO) > 0 Then
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).LimiteConsec = DRowTBCartera(Multilenguaje.CONSEC_LIMITE_MAXIMO)
                                ' A CONSEC value of 365000 with a 30-day period gives 365000 * 30
                                ' / 365 = 30000. A maximum of 50000 is cut to 30000, a maximum of
                                ' 20000 stays, and no maximum gives 30000. With a positive maximum
                                ' and a period of 0, the maximum is kept unchanged.
                                If DRowTBCartera(Multilenguaje.CONSEC_PERIODO_COBERTURA) > 0 _
                                    And G_CARTERA(G_NUM_EDIFICIOS + Contador).LimiteConsec > (DRowTBCartera(Multilenguaje.CONSEC_VALOR_ASEGURABLE) * DRowTBCartera(Multilenguaje.CONSEC_PERIODO_COBERTURA) / 365) Then
                                    G_CARTERA(G_NUM_EDIFICIOS + Contador).LimiteConsec = (DRowTBCartera(Multilenguaje.CONSEC_VALOR_ASEGURABLE) * DRowTBCartera(Multilenguaje.CONSEC_PERIODO_COBERTURA)) / 365
                                End If
                            Else
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).LimiteConsec = DRowTBCartera(Multilenguaje.CONSEC_VALOR_ASEGURABLE) * DRowTBCartera(Multilenguaje.CONSEC_PERIODO_COBERTURA) / 365
                            End If

                            ' The CONVENIO limit is taken as given, with no cap against its
                            ' insurable value.
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).LimiteConvenio = DRowTBCartera(Multilenguaje.CONVENIO_LIMITE_MAXIMO)

                            With G_CARTERA(G_NUM_EDIFICIOS + Contador)
                                ' Each part is its limit minus the deductible percent of that
                                ' coverage's value, then reduced by coinsurance. With Asegurable
                                ' 1000, PesoInm + PesoCont 0.9, limit 900, a 2% deductible and 10%
                                ' coinsurance, the first part is (900 - 18) * 0.9 = 793.8.
                                Coaseguro = (.Equivalente.Limite - .Equivalente.Deducible / 100 * .Equivalente.Asegurable * (.PesoInm + .PesoCont)) * (1 - .Equivalente.Coaseguro / 100) +
                                        (.LimiteConsec - .DeducibleConsec / 100 * .Equivalente.Asegurable * .PesoConsec) * (1 - .CoaseguroConsec / 100) +
                                        (.LimiteConvenio - .DeducibleConvenio / 100 * .Equivalente.Asegurable * .PesoConvenio) * (1 - .CoaseguroConvenio / 100)

                                Val_Indem_Ret += .Equivalente.Retencion / 100 * Coaseguro
                            End With

                        ' Kind 2 groups CONSEC with INM and CONT under one first-loss amount; only
                        ' CONVENIO keeps its own limit, deductible and coinsurance.
                        Case Is = 2

                            '*** Equivalente Deducible

                            '** Indicamos el % de Deducible que tiene cada oficina
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Deducible = DRowTBCartera(Multilenguaje.INM_DEDUCIBLE)
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).DeducibleConvenio = DRowTBCartera(Multilenguaje.CONVENIO_DEDUCIBLE)

                            '*** Equivalente Coaseguro

                            '** Indicamos el % de Coaseguro que tiene cada oficina
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Coaseguro = DRowTBCartera(Multilenguaje.INM_COASEGURO)
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).CoaseguroConvenio = DRowTBCartera(Multilenguaje.CONVENIO_COASEGURO)

                            'MONTO DEL PRIMER RIESGO
                            If DRowTBCartera(Multilenguaje.MONTO_PRIMER_RIESGO) > DRowTBCartera(Multilenguaje.INM_VALOR_ASEGURABLE) +
                                                                    DRowTBCartera(Multilenguaje.CONT_VALOR_ASEGURABLE) + DRowTBCartera(Multilenguaje.CONSEC_VALOR_ASEGURABLE) Then
                                ' Capped at INM + CONT + CONSEC: with 600, 300 and 100, an amount
                                ' of 1500 becomes 1000.
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Limite = DRowTBCartera(Multilenguaje.INM_VALOR_ASEGURABLE) + DRowTBCartera(Multilenguaje.CONT_VALOR_ASEGURABLE) +
                                                                                                                DRowTBCartera(Multilenguaje.CONSEC_VALOR_ASEGURABLE)
                            Else
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Limite = DRowTBCartera(Multilenguaje.MONTO_PRIMER_RIESGO)
                            End If

                            G_CARTERA(G_NUM_EDIFICIOS + Contador).LimiteConvenio = DRowTBCartera(Multilenguaje.CONVENIO_LIMITE_MAXIMO)

                            With G_CARTERA(G_NUM_EDIFICIOS + Contador)
                                ' Same pattern as kind 1, with the first-loss part's deductible
                                ' applied to the INM, CONT and CONSEC weights together.
                                Coaseguro = (.Equivalente.Limite - .Equivalente.Deducible / 100 * .Equivalente.Asegurable * (.PesoInm + .PesoCont + .PesoConsec)) * (1 - .Equivalente.Coaseguro / 100) +
                                (.LimiteConvenio - .DeducibleConvenio / 100 * .Equivalente.Asegurable * .PesoConvenio) * (1 - .CoaseguroConvenio / 100)

                                Val_Indem_Ret += .Equivalente.Retencion / 100 * Coaseguro
                            End With

                    End Select

                ' Type 2 gets its retention from the layers. Here it only reduces the row to one
                ' equivalent deductible, limit and coinsurance per building, and Coaseguro is not
                ' added to Val_Indem_Ret.
                Case 2

                    '*** Equivalente Deducible

                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Deducible = _
                                                                ((DRowTBCartera(Multilenguaje.INM_DEDUCIBLE) * G_CARTERA(G_NUM_EDIFICIOS + Contador).PesoInm) +
                                                                (DRowTBCartera(Multilenguaje.CONT_DEDUCIBLE) * G_CARTERA(G_NUM_EDIFICIOS + Contador).PesoCont) +
                                                                (DRowTBCartera(Multilenguaje.CONSEC_DEDUCIBLE) * G_CARTERA(G_NUM_EDIFICIOS + Contador).PesoConsec) +
                                                                (DRowTBCartera(Multilenguaje.CONVENIO_DEDUCIBLE) * G_CARTERA(G_NUM_EDIFICIOS + Contador).PesoConvenio))

                    '*** Equivalente Limite
                    ''** Indicamos el limite maximo que tiene cada oficina para las polizas
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Limite = HectareasUltimoEdificio

                    '*** Equivalente Coaseguro
                    '** Indicamos el % de Coaseguro que tiene cada oficina

                    Coaseguro =
                    ((DRowTBCartera(Multilenguaje.INM_VALOR_ASEGURABLE) - ((DRowTBCartera(Multilenguaje.INM_DEDUCIBLE) * DRowTBCartera(Multilenguaje.INM_VALOR_ASEGURABLE)) / 100)) * (1 - (DRowTBCartera(Multilenguaje.INM_COASEGURO) / 100))) +
                     ((DRowTBCartera(Multilenguaje.CONT_VALOR_ASEGURABLE) - ((DRowTBCartera(Multilenguaje.CONT_DEDUCIBLE) * DRowTBCartera(Multilenguaje.CONT_VALOR_ASEGURABLE)) / 100)) * (1 - (DRowTBCartera(Multilenguaje.CONT_COASEGURO) / 100))) +
                     ((DRowTBCartera(Multilenguaje.CONSEC_VALOR_ASEGURABLE) - ((DRowTBCartera(Multilenguaje.CONSEC_DEDUCIBLE) * DRowTBCartera(Multilenguaje.CONSEC_VALOR_ASEGURABLE)) / 100)) * (1 - (DRowTBCartera(Multilenguaje.CONSEC_COASEGURO) / 100))) +
                     ((DRowTBCartera(Multilenguaje.CONVENIO_VALOR_ASEGURABLE) - ((DRowTBCartera(Multilenguaje.CONVENIO_DEDUCIBLE) * DRowTBCartera(Multilenguaje.CONVENIO_VALOR_ASEGURABLE)) / 100)) * (1 - (DRowTBCartera(Multilenguaje.CONVENIO_COASEGURO) / 100)))

                    ' Equivalent coinsurance is the single percentage that yields the same net
                    ' amount as the four coverages: 100 * (1 - net / (value - deductible)). Take
                    ' INM 600 at a 2% deductible and 10% coinsurance, CONT 300 at 4% and 0%, and
                    ' CONSEC 100 at 0%. The weighted deductible is 0.6*2 + 0.3*4 = 2.4%, the net
                    ' is 529.2 + 288 + 100 = 917.2, and 100 * (1 - 917.2 / 976) is about 6.02%.
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Coaseguro = 100 * (1 - (Coaseguro / (G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Limite - (G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Deducible *
                                                            HectareasUltimoEdificio / 100))))

                ' Type 3 sets only the limit; deductible, coinsurance and retention come from the
                ' header's layers.
                Case 3

                    '*** Equivalente Limite
                    ''** Indicamos el limite maximo que tiene cada oficina para las polizas
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Limite = HectareasUltimoEdificio

            End Select

            '*   Equivalente IndemRet

            'Si es una 1er punto se hace el calculo del indemnizatorio a retener por cada una de las oficinas

            If TipoPoliza = 1 Then

                ' Type 1 keeps the building's own retained amount: 50% retention on a net of 529.2
                ' gives 264.6, and the full net is added to Val_Ind_Total.
                G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.IndemRet = G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.Retencion / 100 * Coaseguro

                Val_Ind_Total += Coaseguro

            Else
                '* si no es una 1er punto prorrateamos el indemnizatorio a retener en una pobli donde no es 1er punto
                G_CARTERA(G_NUM_EDIFICIOS + Contador).Equivalente.IndemRet = Indem_Ret_PC * HectareasUltimoEdificio / G_CABEZA_POLIZA(G_NUM_POLIZAS).ValorTotal '* edificio de cada oficina

                ' Other types share the policy's Indem_Ret_PC by value: with 1600 retained,
                ' ValorTotal 10000 and a building worth 1000, IndemRet is 160. Val_Ind_Total here
                ' gains the building's fraction (0.1), not an amount.
                Val_Ind_Total += HectareasUltimoEdificio / G_CABEZA_POLIZA(G_NUM_POLIZAS).ValorTotal

            End If

            ' Primera Linea Mar
            G_CARTERA(G_NUM_EDIFICIOS + Contador).PrimeraLineaMar = DRowTBCartera(Multilenguaje.PRIMERA_LINEA_MAR)

            '* inicializamos las banderas para saber si la coordenada existe en Mexico y en Estado
            VerCoordenada.Mexico = False
            ' Cleared per row, so each warning reports only that building's bits.
            MaskError = 0

            '* Verificar que el Edificio este en Mexico y checar Estado
            If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.LONGITUD)) And Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.LATITUD)) Then

                ' Without a state key, Verifica gets 0 and only the Mexico test can fail (bit 40).
                ' With a key, the point must also fall in that state (bit 41).
                If Convert.IsDBNull(DRowTBCartera(Multilenguaje.CLAVE_ESTADO)) Then
                    '* verificamos primero si el punto que nos entro cae en algun poligo que pertenesca a la republica mexicana
                    VerCoordenada = FnPoligonos.Verifica(DRowTBCartera(Multilenguaje.LONGITUD), DRowTBCartera(Multilenguaje.LATITUD), 0)

                    If Not VerCoordenada.Mexico Then
                        MaskError = MaskError + Math.Pow(2, 40)
                    End If
                Else
                    '* verificamos primero si el punto que nos entro cae en algun poligo que pertenesca a la republica mexicana y a un estado que nos ingresaron 
                    VerCoordenada = FnPoligonos.Verifica(DRowTBCartera(Multilenguaje.LONGITUD), DRowTBCartera(Multilenguaje.LATITUD), DRowTBCartera(Multilenguaje.CLAVE_ESTADO))

                    If Not VerCoordenada.Mexico Then
                        MaskError = MaskError + Math.Pow(2, 40)
                    End If
                    If Not VerCoordenada.Estado Then
                        MaskError = MaskError + Math.Pow(2, 41)
                    End If
                End If

                ' With VersionReaseguro, coordinates are used as the position even when the
                ' polygon test failed; bits 40 and 41 set above are still reported.
                If VersionReaseguro Then
                    VerCoordenada.Mexico = True

                End If

                ' Outside VersionReaseguro, rows with coordinates also get a postal-code lookup,
                ' used only for Municipio and Estado.
                If Not VersionReaseguro Then

                    ' Codes 1000 to 16910 go to BaseDF, and 20000 to 99999 go to Localiza. Any
                    ' other code, such as 17500 or 500, assigns nothing, so Municipio and Estado
                    ' below take ResLocaliza as an earlier row left it.
                    If DRowTBCartera(Multilenguaje.CODIGO_POSTAL) <= 16910 And DRowTBCartera(Multilenguaje.CODIGO_POSTAL) >= 1000 Then
                        ResLocaliza = OLocaliza.BaseDF(DRowTBCartera(Multilenguaje.CODIGO_POSTAL))

                    ElseIf DRowTBCartera(Multilenguaje.CODIGO_POSTAL) <= 99999 And DRowTBCartera(Multilenguaje.CODIGO_POSTAL) >= 20000 Then
                        '*** Conocemos los datos de localizacion por Estado y Municipio segun el Codigo Postal
                        ResVerCoordenada = OLocaliza.LocalizaEstadoMunicipio(DRowTBCartera(Multilenguaje.CODIGO_POSTAL))

                        '*** localizamos con un ResLocaliza la latitid, longitud y altitud segun el CP
                        ResLocaliza = OLocaliza.Localiza(DRowTBCartera(Multilenguaje.CODIGO_POSTAL))
                    End If

                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Municipio = ResLocaliza.ClaveMunicipio
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Estado = ResLocaliza.ClaveEstado

                End If
            End If

            ' A non-string roughness in the row is kept as given; a string value is skipped and
            ' the roughness is derived further on.
            If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.RUGOSIDAD)) Then
                If DRowTBCartera(Multilenguaje.RUGOSIDAD).GetType().ToString() <> "System.String" Then
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.FR = DRowTBCartera(Multilenguaje.RUGOSIDAD)
                    Rugosidad = True
                End If
            End If

            ' A point inside Mexico, or any coordinates under VersionReaseguro, is used directly.
            ' Altitude and the factor FE are then read at that point from Topografia and FactExp.
            If VerCoordenada.Mexico Then

                G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.X = DRowTBCartera(Multilenguaje.LONGITUD)
                G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.Y = DRowTBCartera(Multilenguaje.LATITUD)
                G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.Z = Topografia.SacaAltitud(DRowTBCartera(Multilenguaje.LONGITUD), DRowTBCartera(Multilenguaje.LATITUD), True)
                G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.FE = FactExp.SacaAltitud(DRowTBCartera(Multilenguaje.LONGITUD), DRowTBCartera(Multilenguaje.LATITUD), False)

                '** checamos que la bandera de rugosidad no se haya seteado anteriormente
                If Not Rugosidad Then

                    '* si esta en primera linea de mar la rugosidad es 1
                    If G_CARTERA(G_NUM_EDIFICIOS + Contador).PrimeraLineaMar = 1 Then
                        ' Without a given roughness, a sea-front building gets 1 and any other
                        ' building gets the value from the roughness polygons at its point.
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.FR = 1
                    Else
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.FR = OLocaliza.AsignaRugosidad_V2(DRowTBCartera(Multilenguaje.LONGITUD), DRowTBCartera(Multilenguaje.LATITUD))
                    End If
                End If

            Else
                '* si no se localizo por coordenadas, localizamos por codigo postal cuando cambia respecto al edificio anterior
                If Not VersionReaseguro AndAlso (DRowTBCartera(Multilenguaje.CODIGO_POSTAL) <> CPAnterior Or DRowTBCartera(Multilenguaje.PRIMERA_LINEA_MAR) <> ValidarPlAnterior) Then

                    ' Reached only when the postal code or sea-front flag differs from the last
                    ' lookup and VersionReaseguro is off. Otherwise the Else branch copies
                    ' ResAnterior, which is assigned only in this branch.
                    If DRowTBCartera(Multilenguaje.CODIGO_POSTAL) <= 16910 And DRowTBCartera(Multilenguaje.CODIGO_POSTAL) >= 1000 Then
                        ResLocaliza = OLocaliza.BaseDF(DRowTBCartera(Multilenguaje.CODIGO_POSTAL))

                    ElseIf DRowTBCartera(Multilenguaje.CODIGO_POSTAL) <= 99999 And DRowTBCartera(Multilenguaje.CODIGO_POSTAL) >= 20000 Then
                        '*** Si tenemos CP mayor a 20000 localizamos por Estado
                        '*** Conocemos los datos de localizacion por Estado y Municipio segun el Codigo Postal
                        ResVerCoordenada = OLocaliza.LocalizaEstadoMunicipio(DRowTBCartera(Multilenguaje.CODIGO_POSTAL))

                        ' The sea-front lookup is tried only for a row flagged 1 in a state where
                        ' PLEstado is set. A result with municipality 0 sets bit 42 and falls back
                        ' to the ordinary Localiza.
                        If DRowTBCartera(Multilenguaje.PRIMERA_LINEA_MAR) = 1 And ResVerCoordenada.PLEstado = True Then
                            ResLocaliza = OLocaliza.LocalizaPrimeraLinea(DRowTBCartera(Multilenguaje.CODIGO_POSTAL))
                            If ResLocaliza.ClaveMunicipio = 0 Then
                                MaskError = MaskError + Math.Pow(2, 42)
                                ResLocaliza = OLocaliza.Localiza(DRowTBCartera(Multilenguaje.CODIGO_POSTAL))
                            End If
                        Else
                            '* localizamos rapido sin buscar si es primer punto en mar
                            ResLocaliza = OLocaliza.Localiza(DRowTBCartera(Multilenguaje.CODIGO_POSTAL))
                            ' A sea-front flag that the state does not support is reported with
                            ' the same bit 42.
                            If DRowTBCartera(Multilenguaje.PRIMERA_LINEA_MAR) = 1 Then MaskError = MaskError + Math.Pow(2, 42)
                        End If

                        ' Municipality 0 after the lookup means the code was not located, which is
                        ' bit 43.
                        If ResLocaliza.ClaveMunicipio = 0 Then MaskError = MaskError + Math.Pow(2, 43)

                        '* si la clave de estado no coincide con la localizada se marca error
                        If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.CLAVE_ESTADO)) Then
                            ' A given state key that differs from the located state sets bit 44;
                            ' an empty key skips the check.
                            If DRowTBCartera(Multilenguaje.CLAVE_ESTADO) <> ResLocaliza.ClaveEstado Then
                                MaskError = MaskError + Math.Pow(2, 44)
                            End If
                        End If
                    Else
                        '* Si no se tiene codigo postal ni coordenadas se marca error
                        MaskError = MaskError + Math.Pow(2, 43)

                    End If

                    '* agregamos la ubicacion a las variables globales
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.X = ResLocaliza.Longitud
                    ' For an out-of-range postal code, ResLocaliza was not reassigned on this row.
                    ' These fields therefore take the last lookup's values, while bit 43 flags the
                    ' row.
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.Y = ResLocaliza.Latitud
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.Z = ResLocaliza.Altitud
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.FE = ResLocaliza.FacExpo
                    If Not Rugosidad Then G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.FR = ResLocaliza.FacRugo

                    ' CPAnterior and ValidarPlAnterior are updated after every lookup, including
                    ' an out-of-range code. A next row with the same code and flag then takes the
                    ' Else branch, with no new lookup and no repeated bit 42, 43 or 44.
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Municipio = ResLocaliza.ClaveMunicipio
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Estado = ResLocaliza.ClaveEstado

                    '* actualizamos nuestro codigo postal anterior
                    CPAnterior = DRowTBCartera(Multilenguaje.CODIGO_POSTAL)

                    '* actualizamos nuestra variable de validacion de la primera linea de mar
                    ValidarPlAnterior = DRowTBCartera(Multilenguaje.PRIMERA_LINEA_MAR)

                    '* guardamos la ultima localizacion
                    ResAnterior = ResLocaliza
                Else
                    '* usamos la ultima localizacion obtenida

                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.X = ResAnterior.Longitud
                    ' Cache path: the position, factors and keys are copied from the last lookup,
                    ' and no postal-code bits are set for this row.
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.Y = ResAnterior.Latitud
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.Z = ResAnterior.Altitud
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.FE = ResAnterior.FacExpo
                    If Not Rugosidad Then G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.FR = ResAnterior.FacRugo

                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Municipio = ResAnterior.ClaveMunicipio
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).Estado = ResAnterior.ClaveEstado

                End If
            End If

            ' Only rows with a set bit get a warning. AgregarAdverTBAdver reads the slot's
            ' NumPoliza and NumRegistro, which were filled at the top of the loop.
            If MaskError <> 0 Then AgregarAdverTBAdver(TBCartera.TableName, G_NUM_EDIFICIOS + Contador, MaskError)


            '** usoinmueble
            G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble = DRowTBCartera(Multilenguaje.USO_INMUEBLE)

            '** sobreelevacon
            If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.SOBREELEVACION_DESPLANTE)) Then
                G_CARTERA(G_NUM_EDIFICIOS + Contador).Sobreelevacion = DRowTBCartera(Multilenguaje.SOBREELEVACION_DESPLANTE)
            Else
                ' -999 marks a missing value. Altitude is then raised to at least 2 for positions
                ' from either source.
                G_CARTERA(G_NUM_EDIFICIOS + Contador).Sobreelevacion = -999
            End If

            '** si el valor de la altitud el menor a 2 lo colocamos a 2
            If G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.Z < 2 Then G_CARTERA(G_NUM_EDIFICIOS + Contador).Posicion.Z = 2

            '*** Calculamos Factor Devengado y Factor No Devengado
            '*** determinamos el tipo de poliza que se va ah calcular
            If TipoPoliza = 1 Then

                ' With VersionJalnoZo, both factors are 0 for every policy type.
                If VersionJalnoZo Then
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).FactorDevengado = 0
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).FactorNoDevengado = 0
                Else
                    ' Type 1 takes the period from the row. A policy starting 100 days before the
                    ' cut-off and ending 265 days after it gets 100 / 365 = 0.274 earned and 265 /
                    ' 365 = 0.726 unearned. A cut-off outside the period makes one factor
                    ' negative.
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).FactorDevengado = (FechaCorte.ToOADate() - Convert.ToDateTime(DRowTBCartera(Multilenguaje.FECHA_INICIO)).ToOADate()) / 365
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).FactorNoDevengado = (Convert.ToDateTime(DRowTBCartera(Multilenguaje.FECHA_FIN)).ToOADate() - FechaCorte.ToOADate()) / 365
                End If

            Else

                If VersionJalnoZo Then
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).FactorDevengado = 0
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).FactorNoDevengado = 0
                Else
                    ' Other types share the header dates stored by the general
                    ' CargaVarGlobCabecera overload, so every building of the policy gets the same
                    ' factors.
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).FactorDevengado = (FechaCorte.ToOADate() - DateInicio.ToOADate()) / 365
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).FactorNoDevengado = (DateFin.ToOADate() - FechaCorte.ToOADate()) / 365
                End If


            End If

            '** Primera Linea Lago
            If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.PRIMERA_LINEA_LAGO)) Then
                ' A numeric value is kept and a string value becomes 2; a null leaves the field
                ' unassigned.
                If DRowTBCartera(Multilenguaje.PRIMERA_LINEA_LAGO).GetType().ToString <> "System.String" Then
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).PrimeraLineaLago = DRowTBCartera(Multilenguaje.PRIMERA_LINEA_LAGO)
                Else
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).PrimeraLineaLago = 2
                End If
            End If

            '*** Tipo de Cubierta
            G_CARTERA(G_NUM_EDIFICIOS + Contador).TipoCubierta = DRowTBCartera(Multilenguaje.TIPO_CUBIERTA)

            '*** Número de Pisos
            G_CARTERA(G_NUM_EDIFICIOS + Contador).NoPisos = DRowTBCartera(Multilenguaje.NUM_PISOS)

            ' These traits apply only to uses below 23; for higher uses they are not assigned.
            ' Each follows the same rule: a numeric value is kept, a string value is skipped, and
            ' a null gets a default chosen by use.
            If G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble < 23 Then
                '*** Piso

                If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.PISO)) Then
                    If DRowTBCartera(Multilenguaje.PISO).GetType().ToString <> "System.String" Then
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).Piso = DRowTBCartera(Multilenguaje.PISO)
                    End If
                Else
                    Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble

                        ' Uses 3 and 4 default to floor 1; all others default to 0.
                        Case Is = 3, Is = 4
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).Piso = 1

                        Case Else
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).Piso = 0

                    End Select
                End If

                '*** Forma de la Cubierta
                If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.FORMA_CUBIERTA)) Then
                    If DRowTBCartera(Multilenguaje.FORMA_CUBIERTA).GetType().ToString <> "System.String" Then
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).FormaCubierta = DRowTBCartera(Multilenguaje.FORMA_CUBIERTA)
                    End If
                Else
                    Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble

                        ' Uses 1 to 22 share one rule: shape 1 for cover type 1, and 2 otherwise.
                        ' Given the guard above, Case Else is reached only for uses of 0 or below.
                        Case 1 To 15
                            If G_CARTERA(G_NUM_EDIFICIOS + Contador).TipoCubierta = 1 Then
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).FormaCubierta = 1
                            Else
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).FormaCubierta = 2
                            End If

                        Case 16 To 22
                            If G_CARTERA(G_NUM_EDIFICIOS + Contador).TipoCubierta = 1 Then
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).FormaCubierta = 1
                            Else
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).FormaCubierta = 2
                            End If

                        Case Else
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).FormaCubierta = 1
                    End Select
                End If

                '*** Irregularidad en Planta
                If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.IRRE_PLANTA)) Then
                    If DRowTBCartera(Multilenguaje.IRRE_PLANTA).GetType().ToString <> "System.String" Then
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).IrrePlanta = DRowTBCartera(Multilenguaje.IRRE_PLANTA)
                    End If
                Else
                    Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble

                        ' Use 1 defaults to 1. Uses 2, 3, 4 and 7 default to 3 on the sea front
                        ' and 2 elsewhere, and all others default to 2.
                        Case Is = 1
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).IrrePlanta = 1

                        Case Is = 2, Is = 3, Is = 4, Is = 7
                            If G_CARTERA(G_NUM_EDIFICIOS + Contador).PrimeraLineaMar = 1 Then
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).IrrePlanta = 3
                            Else
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).IrrePlanta = 2
                            End If

                        Case Else
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).IrrePlanta = 2

                    End Select
                End If

                '*** Objetos Cerca
                If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.OBJETOS_CERCA)) Then
                    If DRowTBCartera(Multilenguaje.OBJETOS_CERCA).GetType().ToString <> "System.String" Then
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).ObjetosCerca = DRowTBCartera(Multilenguaje.OBJETOS_CERCA)
                    End If
                Else
                    ' A missing value defaults to 1 for every use.
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).ObjetosCerca = 1
                End If

                '*** Azotea
                If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.AZOTEA)) Then
                    If DRowTBCartera(Multilenguaje.AZOTEA).GetType().ToString <> "System.String" Then
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).Azotea = DRowTBCartera(Multilenguaje.AZOTEA)
                    End If
                Else
                    Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble

                        ' Uses 3, 5, 8 and 22 default to 2; all others default to 1.
                        Case Is = 3, Is = 5, Is = 8, Is = 22
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).Azotea = 2

                        Case Else
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).Azotea = 1

                    End Select
                End If

                ' TAMANNO_CRISTAL
                If TBCartera.Columns.Contains("TAMANNO_CRISTAL") Then
                    If Not Convert.IsDBNull(DRowTBCartera("TAMANNO_CRISTAL")) Then
                        If DRowTBCartera("TAMANNO_CRISTAL").GetType().ToString <> "System.String" Then
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = DRowTBCartera("TAMANNO_CRISTAL")
                        End If
                    Else
                        Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble

                            Case Is = 2, Is = 4, Is = 7, Is = 10, Is = 11, Is = 16, Is = 17
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = 3

                            Case Is = 1, Is = 6, Is = 8, Is = 9
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = 2

                            Case Else
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = 1

                        End Select
                    End If
                Else
                    If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.TAMAÑO_CRISTAL)) Then
                        If DRowTBCartera(Multilenguaje.TAMAÑO_CRISTAL).GetType().ToString <> "System.String" Then
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = DRowTBCartera(Multilenguaje.TAMAÑO_CRISTAL)
                        End If
                    Else
                        Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble

                            Case Is = 2, Is = 4, Is = 7, Is = 10, Is = 11, Is = 16, Is = 17
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = 3

                            Case Is = 1, Is = 6, Is = 8, Is = 9
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = 2

                            Case Else
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = 1

                        End Select
                    End If
                End If

                If TBCartera.Columns.Contains("TAMANNO_CRISTAL") Then
                    If Not Convert.IsDBNull(DRowTBCartera("TAMANNO_CRISTAL")) Then
                        If DRowTBCartera("TAMANNO_CRISTAL").GetType().ToString <> "System.String" Then
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = DRowTBCartera("TAMANNO_CRISTAL")
                        End If
                    Else
                        Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble

                            Case Is = 2, Is = 4, Is = 7, Is = 10, Is = 11, Is = 16, Is = 17
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = 3

                            Case Is = 1, Is = 6, Is = 8, Is = 9
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = 2

                            Case Else
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = 1

                        End Select
                    End If
                Else
                    If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.TAMAÑO_CRISTAL)) Then
                        If DRowTBCartera(Multilenguaje.TAMAÑO_CRISTAL).GetType().ToString <> "System.String" Then
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = DRowTBCartera(Multilenguaje.TAMAÑO_CRISTAL)
                        End If
                    Else
                        Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble

                            Case Is = 2, Is = 4, Is = 7, Is = 10, Is = 11, Is = 16, Is = 17
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = 3

                            Case Is = 1, Is = 6, Is = 8, Is = 9
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = 2

                            Case Else
                                G_CARTERA(G_NUM_EDIFICIOS + Contador).TamañoCristal = 1

                        End Select
                    End If
                End If


                '*** Tipo de Ventanas
                If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.TIPO_VENTANAS)) Then
                    If DRowTBCartera(Multilenguaje.TIPO_VENTANAS).GetType().ToString <> "System.String" Then
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).TipoVentanas = DRowTBCartera(Multilenguaje.TIPO_VENTANAS)
                    End If
                Else
                    ' A missing value defaults to 2 for every use.
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).TipoVentanas = 2
                End If

                '*** Tipo de Domos
                If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.TIPO_DOMOS)) Then
                    If DRowTBCartera(Multilenguaje.TIPO_DOMOS).GetType().ToString <> "System.String" Then
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).TipoDomos = DRowTBCartera(Multilenguaje.TIPO_DOMOS)
                    End If
                Else
                    ' Uses 2, 4, 6, 7, 10, 11, 16 and 17 default to 3; others default to 1.
                    Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble
                        Case 2, 4, 6, 7, 10, 11, 16, 17
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).TipoDomos = 3
                        Case Else
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).TipoDomos = 1
                    End Select
                End If

                '*** Soporte Ventana
                If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.SOPORTE_VENTANA)) Then
                    If DRowTBCartera(Multilenguaje.SOPORTE_VENTANA).GetType().ToString <> "System.String" Then
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).SoporteVentana = DRowTBCartera(Multilenguaje.SOPORTE_VENTANA)
                    End If
                Else
                    ' Uses 1 to 5 and 8 default to 1, use 9 defaults to 3, and others default to
                    ' 2.
                    Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble

                        Case 1 To 5, 8
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).SoporteVentana = 1

                        Case Is = 9
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).SoporteVentana = 3

                        Case Else
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).SoporteVentana = 2

                    End Select
                End If

                '* PORCENTAJE_CRISTAL_FACHADAS

                If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.PORCENTAJE_CRISTAL_FACHADAS)) Then
                    If DRowTBCartera(Multilenguaje.PORCENTAJE_CRISTAL_FACHADAS).GetType().ToString <> "System.String" Then
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).PorcCristalFachada = DRowTBCartera(Multilenguaje.PORCENTAJE_CRISTAL_FACHADAS)
                    End If
                Else
                    ' Uses 2, 4, 10, 11, 16 and 17 default to 2; uses 6, 7 and 22 default to 3;
                    ' others default to 1.
                    Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble

                        Case 2, 4, 10, 11, 16, 17
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).PorcCristalFachada = 2

                        Case 6, 7, 22
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).PorcCristalFachada = 3

                        Case Else
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).PorcCristalFachada = 1

                    End Select

                End If

                '* PORCENTAJE_DOMOS

                If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.PORCENTAJE_DOMOS)) Then
                    If DRowTBCartera(Multilenguaje.PORCENTAJE_DOMOS).GetType().ToString <> "System.String" Then
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).PorcentajeDomos = DRowTBCartera(Multilenguaje.PORCENTAJE_DOMOS)
                    End If
                Else
                    ' Depends on TipoDomos, so it must stay after that block. Type 1 gives 1;
                    ' otherwise uses 7, 10, 11, 16 and 17 give 3 and the rest give 2.
                    Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).TipoDomos

                        Case 1
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).PorcentajeDomos = 1

                        Case Else
                            Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble
                                Case Is = 7, Is = 10, Is = 11, Is = 16, Is = 17
                                    G_CARTERA(G_NUM_EDIFICIOS + Contador).PorcentajeDomos = 3
                                Case Else
                                    G_CARTERA(G_NUM_EDIFICIOS + Contador).PorcentajeDomos = 2
                            End Select

                    End Select
                End If

                ' OTROS_FACHADA

                If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.OTROS_FACHADA)) Then
                    If DRowTBCartera(Multilenguaje.OTROS_FACHADA).GetType().ToString <> "System.String" Then
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).PorcOtrosFachada = DRowTBCartera(Multilenguaje.OTROS_FACHADA)
                    End If
                Else
                    ' Cases are tried in order: 1 to 3, 5 and 8 give 1; 6, 7, 10 and 11 give 3; 16
                    ' to 22 give 4; others, such as 4 or 9, give 2.
                    Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble

                        Case 1 To 3, 5, 8
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).PorcOtrosFachada = 1

                        Case Is = 6, Is = 7, Is = 10, Is = 11
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).PorcOtrosFachada = 3

                        Case 16 To 22
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).PorcOtrosFachada = 4

                        Case Else
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).PorcOtrosFachada = 2

                    End Select

                End If
            End If

            '*** Muros de Contencion
            If Not Convert.IsDBNull(DRowTBCartera(Multilenguaje.MUROS_CONTENCION)) Then
                ' This block sits outside the use guard, so retaining walls are set for every use.
                ' Uses 3, 4 and 6 to 9 default to 2 on the sea front and 4 elsewhere.
                If DRowTBCartera(Multilenguaje.MUROS_CONTENCION).GetType().ToString <> "System.String" Then
                    G_CARTERA(G_NUM_EDIFICIOS + Contador).MurosContencion = DRowTBCartera(Multilenguaje.MUROS_CONTENCION)
                End If
            Else
                Select Case G_CARTERA(G_NUM_EDIFICIOS + Contador).UsoInmueble

                    Case 3, 4, 6 To 9
                        If G_CARTERA(G_NUM_EDIFICIOS + Contador).PrimeraLineaMar = 1 Then
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).MurosContencion = 2
                        Else
                            G_CARTERA(G_NUM_EDIFICIOS + Contador).MurosContencion = 4
                        End If

                    Case Else
                        G_CARTERA(G_NUM_EDIFICIOS + Contador).MurosContencion = 4
                End Select
            End If

            ' Advanced once per row, so slots stay contiguous.
            Contador = Contador + 1
            '* eliminamos la fila con la info que ya cargamos en la tabla cartera de las variales globales
            DRowTBCartera.Delete()

        Next

        ' Commits the deletions so the loaded rows are gone from the caller's table.
        TBCartera.AcceptChanges()

        ' The array was sized to the old count plus the rows, so its upper bound is the new count:
        ' 5 loaded and 3 rows give slots 6 to 8 and a count of 8.
        G_NUM_EDIFICIOS = G_CARTERA.GetUpperBound(0)

        ' * Cerramos LOCALIZAS
        OLocaliza.CierraLocaliza()
    End Sub

    ''' <summary>
    ''' Appends one warning row for the building in slot IndiceEdif, taking its policy and record
    ''' numbers from G_CARTERA, so that slot must be filled first. ClaveError is stored whole. The
    ''' description's leading number is the count of '1' characters in ClaveError written in base 2,
    ''' so bits 40 and 43 together give 2.
    ''' </summary>
    Public Sub AgregarAdverTBAdver(ByVal NombreTabla As String, ByVal IndiceEdif As Integer, ByVal ClaveError As Long)
        Dim FilaTBAdver As DataRow

        Dim OCHerramientas As New CHerramientas
        ' Starts at 0, so after the single addition it is just the count of '1' characters.
        Dim CantidadDeErrores As Integer

        FilaTBAdver = TBAdvert.NewRow

        FilaTBAdver(Multilenguaje.NombreTabla) = NombreTabla
        FilaTBAdver(Multilenguaje.NUMEROPOLIZA) = G_CARTERA(IndiceEdif).NumPoliza
        FilaTBAdver(Multilenguaje.NumeroRegistro) = G_CARTERA(IndiceEdif).NumRegistro
        FilaTBAdver(Multilenguaje.TipoError) = 2
        FilaTBAdver(Multilenguaje.ClaveError) = ClaveError
        ' Provisional text, replaced after the row is added.
        FilaTBAdver(Multilenguaje.DescripcionError) = "1 " + Multilenguaje.Advertencia

        CantidadDeErrores = CantidadDeErrores + OCHerramientas.NumCaracteresRepeti2(OCHerramientas.ConversionBaseN(ClaveError, 2), "1"c)
        ' The row is added before its final description is set; later assignments on the same
        ' DataRow change the row already in TBAdvert.
        TBAdvert.Rows.Add(FilaTBAdver)

        If CantidadDeErrores = 1 Then
            FilaTBAdver(Multilenguaje.DescripcionError) = CantidadDeErrores & " " & Multilenguaje.Advertencia
        Else
            FilaTBAdver(Multilenguaje.DescripcionError) = CantidadDeErrores & " " & Multilenguaje.Advertencia

        End If

    End Sub

End Class
