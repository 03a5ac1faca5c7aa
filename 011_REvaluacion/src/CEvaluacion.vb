Imports R.ClasesVarias
Imports R.ResEvaluacion
Imports R.Cartera
Imports R.ClasesGenerales
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
Imports WELTEZO.Seguro
Imports WELTEZO.LossFunctions
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports Crisis.Geometry

''' <summary>
''' Clase para realizar la evaluación del riesgo y la distribución de pérdidas
''' </summary>
''' <remarks></remarks>
Public Class CEvaluacion
    ''' <summary>
    ''' The same correlation value is passed to every results object, to the policy limits and
    ''' to the integrability adjustment.
    ''' </summary>
    Const Rho As Double = 0.2     'El valor de rho está harcodeado en todo el código
    Private mvarTemporalidadesModelos As Hashtable = New Hashtable 'Contiene la temporalidad de ocurrencia de los fenómenos en cada modelo
    Private mvarFechaCorte As DateTime = Today 'Da la fecha de corte a la que se hicieron los cálculos
    Public mvarResultados As New Hashtable 'Contiene los resultados de la evaluación
    Public Comentarios As New ArrayList
    Private Ocupacion As ModeloVida 'Tabla de ocupación

    Public Event AvanceCalculo(mensaje As String, porc As Double) 'Indica el avance del cálculo
    ''' <summary>
    ''' Within this class only CalculaPerdidaTotal checks this flag between scenarios. The other
    ''' calculation methods only reset it.
    ''' </summary>
    Public Matar As Boolean = False 'Para indicarle a la clase que debe abortar el cálculo

    Public ResultadosEvaluacionEscenarios As CResEvaluacion
    Public ResultadosAmenaza As ResultadosAmenaza
    Public NombresEscenarios(1) As String
    Public ContenidosDetallado As Double
    Public reportProgress As Boolean = False
    ''' <summary>
    ''' Written only when ProcesaEventosOld is called with perdEscPol and flushed at the end of
    ''' each model.
    ''' </summary>
    Private escritorPerdidas As StreamWriter
    Public EvaluaEscAME As Boolean = False

    ''' <summary>
    ''' Crea una nueva estructura para guardar los resultados de la evaluación
    ''' </summary>
    ''' <param name="modelosAutorizados">Hashtable con los modelos a los que se les van a calcular pérdidas</param>
    ''' <param name="newFechaCorte">Fecha en que se efectua el cálculo</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal modelosAutorizados As Hashtable, ByVal newFechaCorte As Date)
        Dim Fallos As New ArrayList

        AsignarCultura()

        mvarTemporalidadesModelos = New Hashtable
        For Each modelo As DictionaryEntry In modelosAutorizados
            Dim tipoModelo As IModeloWELTEZO = DirectCast(modelo.Value, IModeloWELTEZO)
            ' Hashtable.Add throws on a duplicate key, so two authorised models with the same
            ' Nombre stop the constructor.
            mvarTemporalidadesModelos.Add(tipoModelo.Nombre, tipoModelo.Temporalidad)
        Next
        mvarFechaCorte = newFechaCorte

        If Fallos.Count > 0 Then
            mvarTemporalidadesModelos.Clear()
            mvarFechaCorte = Today
            Throw New Exception(My.Resources.Idioma.ErroresInicializacionClaseCEvaluacion)
        End If
    End Sub
    Public Sub New(ByVal modelosAutorizados As Hashtable, ByVal newFechaCorte As Date, ByVal systemPath As String)
        Dim Fallos As New ArrayList

        AsignarCultura()
        ' Ocupacion is needed for occupant losses in CalPerBruta. The first constructor does
        ' not create it.
        Ocupacion = New ModeloVida(systemPath)

        mvarTemporalidadesModelos = New Hashtable
        For Each modelo As DictionaryEntry In modelosAutorizados
            Dim tipoModelo As IModeloWELTEZO = DirectCast(modelo.Value, IModeloWELTEZO)
            mvarTemporalidadesModelos.Add(tipoModelo.Nombre, tipoModelo.Temporalidad)
        Next
        mvarFechaCorte = newFechaCorte

        If Fallos.Count > 0 Then
            mvarTemporalidadesModelos.Clear()
            mvarFechaCorte = Today
            Throw New Exception(My.Resources.Idioma.ErroresInicializacionClaseCEvaluacion)
        End If
    End Sub

    ''' <summary>
    ''' Crea una nueva estructura para guardar los resultados de la evaluación
    ''' </summary>
    ''' <param name="nombresAMES">Nombre de los AMES a las que se les van a calcular pérdidas</param>
    ''' <param name="modelo">Modelo al que se le va a calcular el MPE de las amenazas seleccionadas</param>
    ''' <param name="newFechaCorte">Fecha en que se efectua el cálculo</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal nombresAMES As ArrayList,
                   ByVal modelo As String,
                   ByVal newFechaCorte As Date,
                   ByVal systemPath As String)
        Dim Fallos As New ArrayList

        AsignarCultura()
        Ocupacion = New ModeloVida(systemPath)

        'Inicializamos la clase de Temporalidad con cada uno de los AMES que se van a seleccionar

        Dim Temporalidad As New CTempo
        Dim NewTempos As New ArrayList

        'En este ciclo For Each cargamos las amenazas al manejador de temporalidades

        Dim NumTemp As Byte = 0

        ' All given hazards are put into temporality 1. Any failure to open or add one is
        ' collected and reported by a single exception at the end.
        For Each AMES As Object In nombresAMES
            Dim NewAMES As WELTEZO.HazardGrid.IAME
            NewAMES = AMEFactory.getAME(AMES.ToString)
            If NewAMES.OpenRead(AMES.ToString) Then
                NewTempos.Add(NewAMES)
            Else
                Fallos.Add(String.Format(My.Resources.Idioma.NoSePuedeAbrirAme, AMES.ToString))
            End If
        Next
        Try
            Temporalidad.AgregaTempo(NewTempos)
        Catch ex As Exception
            Fallos.Add(ex.Message)
        End Try

        mvarTemporalidadesModelos = New Hashtable
        mvarTemporalidadesModelos.Add(modelo, Temporalidad)
        mvarFechaCorte = newFechaCorte

        ' On any failure the model table is cleared and the cut-off date reset before
        ' throwing, so no partly loaded hazards remain.
        If Fallos.Count > 0 Then
            mvarTemporalidadesModelos.Clear()
            mvarFechaCorte = Today
            Throw New Exception(My.Resources.Idioma.ErroresInicializacionClaseCEvaluacion)
        End If
    End Sub

    Private Sub AsignarCultura()
        Dim strCulture As String = CultureInfo.CurrentCulture.Name
        Dim newCultureInfo As CultureInfo

        If strCulture.Length >= 2 Then strCulture = strCulture.Substring(0, 2)
        strCulture = strCulture.ToLower

        newCultureInfo = New CultureInfo("es")
        ' Only English selects English resources. Every other language falls back to Spanish,
        ' and this sets the resource culture for the whole application.
        If strCulture = "en" Then newCultureInfo = New CultureInfo("en")
        My.Resources.Idioma.Culture = newCultureInfo


    End Sub


    ''' <summary>
    ''' Da la fecha de corte en que se hicieron los cálculos
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Es la misma con que fue inicializada la clase</remarks>
    Public ReadOnly Property FechaCorte() As DateTime
        Get
            FechaCorte = mvarFechaCorte
        End Get
    End Property


    ''' <summary>
    ''' Regresa los resultados de un modelo general
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Resultados(ByVal nombreModelo As String) As CResEvaluacion
        Get
            ' Returns Nothing for a model that has no results, including one whose last run
            ' found no scenario.
            If mvarResultados.ContainsKey(nombreModelo) Then
                Return (mvarResultados.Item(nombreModelo))
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Regresa la lista de nombres de amenazas activas en la clase
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ListaDeAmenazasActivas() As ArrayList
        Get
            'La idea es obtener la lista de peligros activos en un solo modelo. Cuando haya dos o mas es facil modificarlo
            Dim r As New ArrayList
            Dim t As ArrayList
            Dim TD As DictionaryEntry

            ' Active hazards from all models are joined into one list.
            For Each TD In mvarTemporalidadesModelos
                t = (CType(mvarTemporalidadesModelos.Item(TD.Key.ToString), CTempo)).ListaDeAmenazasActivas
                r.AddRange(t)
            Next

            Return r

        End Get
    End Property

    Public ReadOnly Property ConjuntoResultados() As Hashtable
        Get
            Return mvarResultados
        End Get
    End Property


    ''' <summary>
    ''' Ésta rutina calcula las pérdidas totales y almacena las frecuencias de ocurrencia de cada escenario.
    ''' No guarda las pérdidas de los escenarios individuales
    ''' </summary>
    ''' <param name="miCartera">Cartera a la que se le van a calcular pérdidas</param>
    ''' <remarks></remarks>
    Public Sub CalculaPerdidaTotal(ByVal miCartera As CCartera, Optional RealizandoEvaluacionEsc As Boolean = False)
        'La cartera se puede acceder a traves de las propiedades públicas de la clase


        Dim Ite As System.Collections.IDictionaryEnumerator
        Dim TD As DictionaryEntry
        Dim MD As CTempo
        Dim NombreModelo As String
        Dim ValorDeMontos As PrimaMultiple
        Dim resModelo As CResEvaluacion
        Dim i As Integer

        'Inicializa el contador de comentarios
        Comentarios.Clear()
        ' Reset at the start so that a cancel from an earlier run does not stop this one.
        Matar = False

        Ite = mvarTemporalidadesModelos.GetEnumerator
        While Ite.MoveNext()
            TD = Ite.Current
            MD = TD.Value
            NombreModelo = TD.Key.ToString
            ValorDeMontos = New PrimaMultiple(miCartera.ValorAsegurable(NombreModelo), miCartera.ValorIndemnizableRetencion(NombreModelo), miCartera.ValorHumano(NombreModelo))
            resModelo = New CResEvaluacion(MD.NumTempos, miCartera.NumEdificios, mvarFechaCorte, Rho, ValorDeMontos, NombreModelo, miCartera.Polizas)


            Dim relojote As New Relojito(MD.NumeroTotalDeEscenarios, My.Resources.Idioma.CalculandoPerdidas & " " & NombreModelo)
            Dim cont As Integer = 0
            Dim PCmax As Double = -10 ^ 20
            Dim TempoMax As Integer = 0
            Dim EscMax As Integer = 0
            Dim EscenarioCritico As ResultadosEscenario
            Dim resTempo As ResultadosAmenaza

            For j As Integer = 1 To MD.NumTempos

                resTempo = New ResultadosAmenaza(MD.NumEscenariosEnTempo(j), miCartera.NumEdificios) 'Creamos un objeto para guardar temporalmente los resultados de un tempo
                resTempo.Activa = False


                ' Temporalities with no active hazard, or whose hazard bounds miss the
                ' portfolio bounds, are not evaluated. Their results object stays inactive,
                ' but it is still added so that temporality indices stay aligned.
                If MD.HayPeligrosActivosEnTempo(j) And MD.LimitesAMESEnTempo(j).Intersects(miCartera.Limites) Then
                    resTempo.Activa = True
                    'Si hay peligros activos en este tempo, evaluamos todos los escenarios
                    For i = 1 To MD.NumEscenariosEnTempo(j)
                        'Los ResultadosEscenario no se guardan en otro array adicional, sólo se agregan los resultados
                        Dim RES As ResultadosEscenario = EvaluaPerdidaUnEscenario(NombreModelo, j, i, miCartera, False)
                        resTempo.AgregaEscenario(i, RES)
                        If RealizandoEvaluacionEsc Then
                            ReDim Preserve NombresEscenarios(NombresEscenarios.Count)
                            NombresEscenarios(NombresEscenarios.Count - 1) = RES.Nombre.Trim

                        End If

                        RES = Nothing

                        cont = cont + 1
                        If relojote.Dice Then
                            RaiseEvent AvanceCalculo(relojote.Mensaje(cont), relojote.AvancePorcentaje(cont))
                        End If
                        ' On cancel the method returns at once. Models finished earlier keep
                        ' their results, and the current model's results are not stored.
                        If Matar Then
                            RaiseEvent AvanceCalculo(My.Resources.Idioma.CalculoPerdidasCancelado, 100)
                            Exit Sub
                        End If
                    Next
                    If resTempo.ContribucionMaximaPrima > PCmax Then
                        PCmax = resTempo.ContribucionMaximaPrima
                        TempoMax = j
                        EscMax = resTempo.NumEscenarioCrítico
                    End If
                Else
                    ' Skipped scenarios are still counted, so the progress percentage reaches
                    ' 100 for the model.
                    cont = cont + MD.NumEscenariosEnTempo(j)
                    If relojote.Dice Then
                        RaiseEvent AvanceCalculo(relojote.Mensaje(cont), relojote.AvancePorcentaje(cont))
                    End If
                End If
                resModelo.AgregaResAme(j, resTempo)
            Next
            If TempoMax > 0 And EscMax > 0 Then
                Dim prueba As New ArrayList
                ' Per-scenario results are not kept, so the scenario with the largest premium
                ' contribution is evaluated again to store its full detail.
                EscenarioCritico = CalculaPerdidaUnEscenario(NombreModelo, TempoMax, EscMax, miCartera, prueba, False)
                resModelo.SetEscenarioMaximo(EscenarioCritico)
                resModelo.SetResultadosCorrectos(True)
                If mvarResultados.ContainsKey(NombreModelo) Then
                    mvarResultados.Remove(NombreModelo)
                End If
                mvarResultados.Add(NombreModelo, resModelo)
            Else
                ' When no scenario was evaluated for the model, any earlier result for that
                ' model is removed rather than left in place.
                If mvarResultados.ContainsKey(NombreModelo) Then
                    mvarResultados.Remove(NombreModelo)
                End If
            End If
        End While
        RaiseEvent AvanceCalculo(My.Resources.Idioma.CalculoPerdidasTerminado, 100)
    End Sub


    Public Function CalculaPerdidaUnEscenario(ByVal nombreModelo As String, ByVal numTemp As Integer, ByVal numEscenario As Integer, ByVal miCartera As CCartera,
                                              ByRef errores As ArrayList, Optional RealizandoEvaluacion As Boolean = False) As ResultadosEscenario
        'Rutina para calcular las perdidas de un escenario especifico
        'Si ya se calculó la función "CalculaPerdidaTotal" se puede usar esta rutina como forma de consulta a los resultados


        'Inicializa la respuesta en 0
        CalculaPerdidaUnEscenario = Nothing
        'Tiene la lista en blanco
        Dim MD As CTempo
        Dim mensaje As String

        ' errores is always replaced with a new list. On invalid input it holds one message
        ' and the function returns Nothing.
        errores = New ArrayList
        MD = mvarTemporalidadesModelos.Item(nombreModelo)
        'Verifica si el numTempo no es cero
        If numTemp <= 0 Or numTemp > MD.NumTempos Then
            mensaje = My.Resources.Idioma.SolicitadoEvaluarEscTemporalidad & " " & numTemp.ToString
            errores.Add(mensaje)
            ' Valid temporalities are 1..NumTempos and valid scenarios are
            ' 1..NumEscenariosEnTempo. Both are 1-based.
            Exit Function
        End If

        'Verifica si en esa temporalidad hay peligros
        If Not MD.HayPeligrosActivosEnTempo(numTemp) Then
            mensaje = My.Resources.Idioma.SolicitadoEvaluarEscTempoSinPeligro & " " & numTemp.ToString
            errores.Add(mensaje)
            Exit Function
        End If

        'Verifica si el escenario es valido
        If numEscenario <= 0 Or numEscenario > MD.NumEscenariosEnTempo(numTemp) Then
            mensaje = String.Format(My.Resources.Idioma.SolicitudEscEvaluarTempo_X_SinEsc_Y, numTemp.ToString, numEscenario.ToString)
            errores.Add(mensaje)
            Exit Function
        End If


        'Evalúa el escenario
        Dim RES As ResultadosEscenario = EvaluaPerdidaUnEscenario(nombreModelo, numTemp, numEscenario, miCartera, RealizandoEvaluacion)
        Return RES

    End Function

    ''' <summary>
    ''' for parallel running. Use GlobalGrouper object to control which events are processed through this sub
    ''' </summary>
    ''' <param name="parteInicial"></param>
    ''' <param name="totalParts"></param>
    ''' <param name="miCartera"></param>
    ''' <param name="rutaRes"></param>
    ''' <param name="RealizandoEvaluacionEsc"></param>
    ''' <param name="ResultadoDetalladoEsc"></param>
    ''' <param name="EvaluaZonasAgr"></param>
    ''' <param name="OmitePML"></param>
    ''' <param name="perdEscPol"></param>
    ''' <param name="reserve"></param>
    ''' <remarks></remarks>
    Public Sub ProcesaEventosOld(parteInicial As Integer, totalParts As Integer, miCartera As CCartera, rutaRes As String,
                                 Optional RealizandoEvaluacionEsc As Boolean = False, Optional ResultadoDetalladoEsc As Boolean = False,
                                 Optional EvaluaZonasAgr As Boolean = False, Optional OmitePML As Boolean = False,
                                 Optional perdEscPol As Boolean = False, Optional reserve As Boolean = False)
        ' method that loops over scenarios and temporalities. It should be used mainly for parallel processing.
        Matar = False
        Dim sufixPart As String = String.Empty

        If reserve Then
            sufixPart = "_reserve"
        End If


        Dim Ite As System.Collections.IDictionaryEnumerator


        Ite = mvarTemporalidadesModelos.GetEnumerator

        While Ite.MoveNext()
            Dim TD As DictionaryEntry
            Dim MD As CTempo
            Dim NombreModelo As String
            Dim ValorDeMontos As PrimaMultiple
            Dim resModelo As CResEvaluacion


            TD = Ite.Current

            Try

                MD = TD.Value ' GETS THE TEMPORALITY MANAGER FOR EACH MODEL
                NombreModelo = TD.Key.ToString

                ValorDeMontos = New PrimaMultiple(miCartera.ValorAsegurable(NombreModelo), miCartera.ValorIndemnizableRetencion(NombreModelo), miCartera.ValorHumano(NombreModelo))
                resModelo = New CResEvaluacion(MD.NumTempos, miCartera.NumEdificios, mvarFechaCorte, Rho, ValorDeMontos, NombreModelo, miCartera.Polizas)
                Dim escenariosTotales As Long = MD.NumeroTotalDeEscenarios


                '''''''''''''''''''''
                ' FOR PROGRESS REPORTING 
                Dim cont As Integer = 0  ' FOR PROGRESS REPORTING
                Dim PCmax As Double = -10 ^ 20
                Dim TempoMax As Integer = 0
                Dim EscMax As Integer = 0
                Dim EscenarioCritico As New ResultadosEscenario(0, "", miCartera.NumEdificios)
                '''''''''''''''''''''

                ' HERE THE LOOP OVER TEMPORALITIES STARTS

                If perdEscPol = True Then
                    ' Only the first character of the model name goes into file names here and
                    ' in the p/a result files. Models whose names start with the same letter
                    ' therefore write to the same files for the same temporality and part.
                    Dim nombreStream As String = Path.Combine(rutaRes, String.Format("{0}_{1}_{2}", NombreModelo(0), parteInicial, "LossesTmp.lss"))
                    Dim fSS As New FileStream(nombreStream, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                    escritorPerdidas = New StreamWriter(fSS)
                End If
                ' Each temporality is split on its own with chunksEscenarios, and this process
                ' takes the range at index parteInicial - 1 (1-based). A temporality with few
                ' scenarios gives fewer ranges than totalParts; the parts beyond them skip it.
                For numTempo = 1 To MD.NumTempos

                    ' TOTAL NUMBER OF SCENARIOS IN THIS TEMPORALITY
                    Dim numEscenariosEnTempo As Integer = MD.NumEscenariosEnTempo(numTempo)
                    ' IF NO SCENARIOS THEN WE SKIP TO NEXT TEMPORALITY. 
                    If numEscenariosEnTempo = 0 Then
                        Continue For
                    End If

                    ' WE DIVIDE THE SCENARIOS IN NUMPARTES SUBSETS
                    Dim chunks As List(Of Tuple(Of Integer, Integer)) = chunksEscenarios(1, numEscenariosEnTempo, totalParts)
                    ' A part beyond the ranges of this temporality has none of its scenarios.
                    If parteInicial > chunks.Count Then
                        Continue For
                    End If
                    ' WE SELECT THE SUBSET CORRESPONDING TO parteINICIAL VARIABLE
                    Dim escToProcess As List(Of Integer) = Enumerable.Range(chunks(parteInicial - 1).Item1, chunks(parteInicial - 1).Item2 - chunks(parteInicial - 1).Item1 + 1).ToList()
                    Dim primasPorEdificio() As PrimaMultiple, prBrutas() As PrimaMultiple = Nothing

                    ' WE VERIFY IF OUTPUT FILE ALREADY EXISTS
                    If File.Exists(Path.Combine(rutaRes, String.Format("p{0}{1}_{2}{3}.bin", NombreModelo(0), numTempo, parteInicial, sufixPart))) Then
                        Try
                            File.Delete(Path.Combine(rutaRes, String.Format("p{0}{1}_{2}{3}.bin", NombreModelo(0), numTempo, parteInicial, sufixPart)))
                        Catch ex As Exception

                        End Try

                    End If

                    ' Creamos el arreglo donde se almacenará la suma de las esperanzas de las perdidas en la temporalidad
                    ReDim primasPorEdificio(miCartera.NumEdificios + 1)

                    Try
                        ' FileMode.CreateNew throws if the file still exists. That is why any
                        ' earlier output is deleted first. If that delete fails, its error is
                        ' ignored and this call raises instead.
                        Dim fstream As New FileStream(Path.Combine(rutaRes, String.Format("p{0}{1}_{2}{3}.bin", NombreModelo(0), numTempo, parteInicial, sufixPart)), FileMode.CreateNew, FileAccess.ReadWrite, FileShare.ReadWrite)
                        Dim bw As New System.IO.BinaryWriter(fstream)

                        ' WE START THE CICLE OVER THE SCENARIOS ASSIGNED TO THIS PART

                        For ii As Integer = 0 To escToProcess.Count - 1

                            Dim scenario As Integer = escToProcess(ii)
                            Try
                                Dim res As ResultadosEscenario = EvaluaPerdidaUnEscenario(NombreModelo, numTempo, scenario, miCartera, RealizandoEvaluacionEsc)

                                ' Each scenario is appended as one record.
                                ' AcumulaResultadosBin reads these back with LeeBinarioV2
                                ' until the end of the stream, so its flags, including zagr
                                ' for EvaluaZonasAgr, must match the ones used here.
                                res.GuardarBinarioV2(bw, True, False, EvaluaZonasAgr, True)

                                For ip As Integer = 1 To miCartera.NumEdificios
                                    ' Premium contribution of a building is expected loss
                                    ' times annual frequency, summed over the scenarios of
                                    ' this part. Example: expected loss 1000 at frequency
                                    ' 0.002 adds 2.
                                    primasPorEdificio(ip) += res.EPEdificio(ip) * res.Frecuencia
                                Next

                                cont = cont + 1
                                If reportProgress Then
                                    ' Progress is written as model|temporality|count|total.
                                    ' count runs on across the temporalities of a model.
                                    System.Console.WriteLine(String.Format("{0}|{1}|{2}|{3}", NombreModelo, numTempo, cont, MD.NumeroTotalDeEscenarios))
                                End If
                            Catch ex As Exception
                                ' Any failing scenario stops the whole part. The message names
                                ' the scenario number.
                                Throw New Exception(String.Format("An error occurred during the computing of scenario {0}: {1}", scenario, ex.Message))
                            End Try

                        Next

                        bw.Close()
                        bw.Dispose()
                        bw = Nothing
                        fstream.Close()
                        fstream.Dispose()
                        fstream = Nothing

                        ' PRIMAS SE GUARDA POR EVENTO TBIEN
                        If File.Exists(Path.Combine(rutaRes, String.Format("a{0}{1}_{2}{3}.bin", NombreModelo(0), numTempo, parteInicial, sufixPart))) Then
                            Try
                                File.Delete(Path.Combine(rutaRes, String.Format("a{0}{1}_{2}{3}.bin", NombreModelo(0), numTempo, parteInicial, sufixPart)))
                            Catch ex As Exception

                            End Try

                        End If

                        fstream = New FileStream(Path.Combine(rutaRes, String.Format("a{0}{1}_{2}{3}.bin", NombreModelo(0), numTempo, parteInicial, sufixPart)), FileMode.CreateNew, FileAccess.ReadWrite, FileShare.ReadWrite)
                        bw = New System.IO.BinaryWriter(fstream)
                        ' The a-file layout is the building count as Int32, followed by one
                        ' PrimaMultiple for each building 1..NumEdificios, in building order.
                        bw.Write(miCartera.NumEdificios)
                        For ip = 1 To miCartera.NumEdificios
                            primasPorEdificio(ip).GuardarBinario(bw) ' Guardamos la suma de las prmas por edificio
                        Next

                        bw.Dispose()
                        bw.Close()
                        bw = Nothing
                        fstream.Dispose()
                        fstream.Close()
                        fstream = Nothing

                    Catch ex As Exception
                        Throw New Exception(ex.Message)
                    End Try

                Next numTempo

                If perdEscPol = True Then
                    escritorPerdidas.Flush()
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End While


    End Sub

    ''' <summary>
    ''' Merges the p- and a-files written by ProcesaEventosOld for parts 1..numPartes, without
    ''' the reserve suffix, into one CResEvaluacion per model. Any read failure is rethrown and
    ''' stops the merge.
    ''' </summary>
    Public Sub AcumulaResultadosBin(OED As Boolean, numPartes As Integer, miCartera As CCartera,
                                    resultados As CResEvaluacion, listaVivos As List(Of Integer),
                                    resultsPath As String, Optional zagr As Boolean = False)

        Dim Ite As System.Collections.IDictionaryEnumerator
        Dim exposurearray As New List(Of ResultadosAmenaza)
        Dim prBrutasTemp As New List(Of PrimaMultiple)


        'Inicializa el contador de comentarios
        Comentarios.Clear()
        Matar = False

        Dim contTempos As Integer = 0
        Dim Key As String = String.Empty
        Dim AllPerdidasDist As New Dictionary(Of TipoAmenaza, PrimaMultiple)
        Dim AllPerdidasPor As New Dictionary(Of TipoAmenaza, PrimaMultiple())

        Ite = mvarTemporalidadesModelos.GetEnumerator

        While Ite.MoveNext()
            Dim TD As DictionaryEntry
            Dim MD As CTempo
            Dim NombreModelo As String
            Dim ValorDeMontos As PrimaMultiple
            ' PCmax, TempoMax and EscMax start again for each model, so each model's critical
            ' scenario is one of its own. Starting at -1E20 lets the first scenario read become
            ' the maximum.
            Dim PCmax As Double = -10 ^ 20
            Dim TempoMax As Integer = 0
            Dim EscMax As Integer = 0

            TD = Ite.Current
            MD = TD.Value
            NombreModelo = TD.Key.ToString
            ValorDeMontos = New PrimaMultiple(miCartera.ValorAsegurable(NombreModelo), miCartera.ValorIndemnizableRetencion(NombreModelo), miCartera.ValorHumano(NombreModelo))
            If OED = True Then
                prBrutasTemp.Add(ValorDeMontos)
            End If
            ' The resultados argument is replaced by a new object for each model. The merged
            ' results are reached through mvarResultados under the model name.
            resultados = New CResEvaluacion(MD.NumTempos, miCartera.NumEdificios, mvarFechaCorte, Rho, ValorDeMontos, NombreModelo, miCartera.Polizas)
            Dim escenariosTotales As Long = MD.NumeroTotalDeEscenarios

            Dim relojote As New Relojito(escenariosTotales, My.Resources.Idioma.CalculandoPerdidas & " " & My.Resources.Idioma.ResourceManager.GetString(NombreModelo, My.Resources.Idioma.Culture))
            Dim cont As Integer = 0
            Dim numEscmax As Integer = 0
            Dim pcTemporalityMax As Double = 0.0 ' to choose the maximum scenario
            Dim escenarioCritico As ResultadosEscenario = Nothing

            For numTempo = 1 To MD.NumTempos

                Dim numEscTempo As Integer
                Dim PmaxSegTempo As Double

                contTempos = contTempos + 1
                cont = 0
                Dim resTempo As ResultadosAmenaza

                resTempo = New ResultadosAmenaza(MD.NumEscenariosEnTempo(numTempo), miCartera.NumEdificios) 'Creamos un objeto para guardar temporalmente los resultados de un tempo
                resTempo.Activa = False

                Dim amenazasTempo() As WELTEZO.HazardGrid.IAME = MD.AmenazasEnTemporalidad(numTempo)

                ' Arrays of hazards are 1-based, and every temporality needs at least one
                ' hazard. The first hazard's type is the key under which OED totals are
                ' grouped.
                Dim tipoPrimeraAmenaza As TipoAmenaza = amenazasTempo(1).HazardType

                resTempo.Activa = True

                ' THIS AVOID CREATING FOR ONE PARTICULAR MODEL WHICH AMENAZA HAS NO SCENARIOS
                If NombreModelo = "HIDRO" And numTempo = 5 Then
                    ' Temporality 5 of the HIDRO model is skipped before any file is read, so
                    ' no results are added for it.
                    Continue For
                End If

                Dim primasPorEdificio() As PrimaMultiple, prBrutas() As PrimaMultiple, primasNetas() As PrimaMultiple = Nothing

                ReDim primasPorEdificio(miCartera.NumEdificios)
                ReDim prBrutas(miCartera.NumEdificios)
                For ip = 1 To numPartes
                    Try
                        Dim fileNamebin As String = Path.Combine(resultsPath, String.Format("p{0}{1}_{2}.bin", NombreModelo(0), numTempo, ip))
                        ' A part with no p-file is skipped along with its a-file. This happens
                        ' when a part produced no output for this temporality.
                        If Not File.Exists(fileNamebin) Then
                            Continue For
                        End If
                        Dim fstream As New FileStream(fileNamebin, FileMode.Open, FileAccess.Read, FileShare.Read)
                        ' An empty p-file also skips reading the a-file of the same part.
                        If fstream.Length = 0 Then
                            Continue For
                        End If
                        Dim br As New BinaryReader(fstream, Text.Encoding.UTF8)

                        While Not fstream.Length = fstream.Position
                            Dim resolutionesc As ResultadosEscenario = WELTEZO.LossFunctions.ResultadosEscenario.LeeBinarioV2(br, True, False, zagr, True)
                            resTempo.AgregaEscenarioV2(resolutionesc.IndexEsc, resolutionesc)
                            Dim prasegurada As Double = resolutionesc.Perdida.Total.Esperanza * resolutionesc.Frecuencia
                            If prasegurada > PmaxSegTempo Then
                                numEscTempo = resolutionesc.IndexEsc
                                PmaxSegTempo = prasegurada
                            End If
                            ' The check runs after every record, so the critical scenario ends
                            ' up as the one with the largest premium contribution across all
                            ' parts and temporalities.
                            If resTempo.ContribucionMaximaPrima > PCmax Then
                                PCmax = resTempo.ContribucionMaximaPrima
                                TempoMax = numTempo
                                EscMax = resTempo.NumEscenarioCrítico
                                escenarioCritico = resolutionesc
                                Key = NombreModelo
                            End If
                            resolutionesc = Nothing
                        End While
                        fstream.Dispose()
                        fstream.Close()
                        fstream = Nothing
                        br.Dispose()
                        br.Close()
                        br = Nothing
                        Dim filenameBinArray As String = Path.Combine(resultsPath, String.Format("a{0}{1}_{2}.bin", NombreModelo(0), numTempo, ip))
                        Dim fstreamArray As New FileStream(filenameBinArray, FileMode.Open, FileAccess.Read, FileShare.Read)
                        Dim brArray As New BinaryReader(fstreamArray)
                        ' The stored count is read only to move past it. The loop uses the
                        ' portfolio's NumEdificios, so the portfolio must have the same number
                        ' of buildings as when the parts were written.
                        Dim NumEdificios As Integer = brArray.ReadInt32()
                        For nn = 1 To miCartera.NumEdificios
                            Dim edifileCopy As PrimaMultiple = WELTEZO.LossFunctions.PrimaMultiple.LeerBinario(brArray)
                            primasPorEdificio(nn) += edifileCopy
                            prBrutas(nn) += edifileCopy
                        Next

                        fstreamArray.Dispose()
                        brArray.Dispose()
                        fstreamArray.Close()
                        brArray.Close()
                        fstreamArray = Nothing
                        brArray = Nothing

                    Catch ex As Exception
                        System.Console.WriteLine(ex.Message)
                        Throw New Exception(ex.Message)
                    End Try
                Next ip
                If OED = True Then
                    If Not AllPerdidasDist.ContainsKey(tipoPrimeraAmenaza) Then
                        AllPerdidasDist.Add(tipoPrimeraAmenaza, resTempo.Prima)
                        ' On the first temporality of a hazard type, the prBrutas array itself
                        ' becomes the accumulator. Later temporalities of the same type add
                        ' into it element by element.
                        AllPerdidasPor.Add(tipoPrimeraAmenaza, prBrutas)
                    Else
                        AllPerdidasDist(tipoPrimeraAmenaza) += resTempo.Prima
                        For ip = 1 To miCartera.NumEdificios
                            AllPerdidasPor(tipoPrimeraAmenaza)(ip) += prBrutas(ip)
                        Next
                    End If
                End If

                resultados.AgregaResAmev2(numTempo, resTempo, primasPorEdificio, primasNetas)
                If OED = True Then
                    exposurearray.Add(resTempo)
                End If
            Next
            If TempoMax > 0 And EscMax > 0 Then
                Dim prueba As New ArrayList
                ' Per-scenario results are not kept in memory, so the critical scenario is
                ' computed again from the hazard files, using EvaluaEscAME.
                Dim escenarioMaximo As ResultadosEscenario = CalculaPerdidaUnEscenario(NombreModelo, TempoMax, EscMax, miCartera, prueba, EvaluaEscAME)
                resultados.SetEscenarioMaximo(escenarioMaximo)
                resultados.SetResultadosCorrectos(True)
                If mvarResultados.ContainsKey(NombreModelo) Then
                    mvarResultados.Remove(NombreModelo)
                End If
                mvarResultados.Add(NombreModelo, resultados)
            Else
                If mvarResultados.ContainsKey(NombreModelo) Then
                    mvarResultados.Remove(NombreModelo)
                End If
            End If

        End While

        RaiseEvent AvanceCalculo(My.Resources.Idioma.CalculoPerdidasTerminado, 100)

    End Sub

    ''' <summary>
    ''' Same merge as AcumulaResultadosBin, but for the files with the "_reserve" suffix. Here a
    ''' read failure is only written to the console and the remaining parts are still merged.
    ''' </summary>
    Public Sub AcumulaResultadosBinReserva(numPartes As Integer,
                                    miCartera As CCartera,
                                    resultados As CResEvaluacion,
                                    listaVivos As List(Of Integer),
                                    resultsPath As String,
                                    Optional zagr As Boolean = False)

        'Inicializa el contador de comentarios
        Comentarios.Clear()
        Matar = False

        Dim Ite As System.Collections.IDictionaryEnumerator = mvarTemporalidadesModelos.GetEnumerator
        While Ite.MoveNext()
            Dim TD As DictionaryEntry
            Dim MD As CTempo
            Dim NombreModelo As String
            Dim ValorDeMontos As PrimaMultiple
            Dim PCmax As Double = -10 ^ 20
            Dim TempoMax As Integer = 0
            Dim EscMax As Integer = 0

            TD = Ite.Current
            MD = TD.Value
            NombreModelo = TD.Key.ToString
            ValorDeMontos = New PrimaMultiple(miCartera.ValorAsegurable(NombreModelo), miCartera.ValorIndemnizableRetencion(NombreModelo), miCartera.ValorHumano(NombreModelo))
            resultados = New CResEvaluacion(MD.NumTempos, miCartera.NumEdificios, mvarFechaCorte, Rho, ValorDeMontos, NombreModelo, miCartera.Polizas)
            Dim escenariosTotales As Long = MD.NumeroTotalDeEscenarios

            Dim relojote As New Relojito(escenariosTotales, My.Resources.Idioma.CalculandoPerdidas & " " & My.Resources.Idioma.ResourceManager.GetString(NombreModelo, My.Resources.Idioma.Culture))
            Dim cont As Integer = 0
            Dim numEscmax As Integer = 0
            Dim pcTemporalityMax As Double = 0.0 ' to choose the maximum scenario
            Dim escenarioCritico As ResultadosEscenario = Nothing

            For numTempo = 1 To MD.NumTempos
                cont = 0
                Dim resTempo As ResultadosAmenaza
                resTempo = New ResultadosAmenaza(MD.NumEscenariosEnTempo(numTempo), miCartera.NumEdificios) 'Creamos un objeto para guardar temporalmente los resultados de un tempo
                resTempo.Activa = False
                Dim numAmenazas As Integer

                ' A temporality is taken into account only if at least one building has the
                ' model name as its Ramo. Otherwise no results are added for it.
                numAmenazas = miCartera.Edificios.Where(Function(e As DatosEdificioInterno) e.Ramo = NombreModelo).Count
                If numAmenazas = 0 Then Continue For
                resTempo.Activa = True

                Dim primasPorEdificio() As PrimaMultiple = Nothing
                Dim prBrutas() As PrimaMultiple = Nothing
                ReDim primasPorEdificio(miCartera.NumEdificios)
                For ip = 1 To numPartes
                    Try
                        Dim fileNamebin As String = Path.Combine(resultsPath, String.Format("p{0}{1}_{2}_reserve.bin", NombreModelo(0), numTempo, ip))
                        If Not File.Exists(fileNamebin) Then
                            Continue For
                        End If
                        Dim fstream As New FileStream(fileNamebin, FileMode.Open, FileAccess.Read, FileShare.Read)
                        Dim bindata As New BinaryReader(fstream, Text.Encoding.UTF8)

                        While Not fstream.Length = fstream.Position
                            Dim resolutionesc As ResultadosEscenario = WELTEZO.LossFunctions.ResultadosEscenario.LeeBinarioV2(bindata, False, False, False, False)
                            resTempo.AgregaEscenarioV2(resolutionesc.IndexEsc, resolutionesc)
                            If resTempo.ContribucionMaximaPrima > PCmax Then
                                PCmax = resTempo.ContribucionMaximaPrima
                                TempoMax = numTempo
                                EscMax = resTempo.NumEscenarioCrítico
                                escenarioCritico = resolutionesc
                            End If
                            resolutionesc = Nothing
                        End While
                        fstream.Dispose()
                        fstream.Close()
                        fstream = Nothing
                        bindata.Dispose()
                        bindata.Close()
                        bindata = Nothing
                        Dim filenameBinArray As String = Path.Combine(resultsPath, String.Format("a{0}{1}_{2}_reserve.bin", NombreModelo(0), numTempo, ip))
                        Dim fstreamArray As New FileStream(filenameBinArray, FileMode.Open, FileAccess.Read, FileShare.Read)
                        Dim brArray As New BinaryReader(fstreamArray)
                        Dim NumEdificios As Integer = brArray.ReadInt32()
                        For nn = 1 To miCartera.NumEdificios
                            primasPorEdificio(nn) += WELTEZO.LossFunctions.PrimaMultiple.LeerBinario(brArray)
                        Next
                        fstreamArray.Dispose()
                        brArray.Dispose()
                        fstreamArray.Close()
                        brArray.Close()
                        fstreamArray = Nothing
                        brArray = Nothing

                    Catch ex As Exception
                        System.Console.WriteLine(ex.Message)
                    End Try
                Next ip
                resultados.AgregaResAmev2(numTempo, resTempo, primasPorEdificio, prBrutas)
            Next
            If TempoMax > 0 And EscMax > 0 Then
                Dim prueba As New ArrayList
                Dim escenarioMaximo As ResultadosEscenario
                ' The critical scenario is taken as read from the part files rather than
                ' computed again.
                escenarioMaximo = escenarioCritico
                resultados.SetEscenarioMaximo(escenarioMaximo)
                resultados.SetResultadosCorrectos(True)
                If mvarResultados.ContainsKey(NombreModelo) Then
                    mvarResultados.Remove(NombreModelo)
                End If
                mvarResultados.Add(NombreModelo, resultados)
            Else
                If mvarResultados.ContainsKey(NombreModelo) Then
                    mvarResultados.Remove(NombreModelo)
                End If

            End If

        End While
        RaiseEvent AvanceCalculo(My.Resources.Idioma.CalculoPerdidasTerminado, 100)
    End Sub

    ''' <summary>
    ''' Splits scenarios escInicial..escFinal into consecutive inclusive ranges, one tuple
    ''' (first, last) per part. The number of parts is halved until each part holds at least
    ''' minRowsPerPart scenarios or only one part is left, so the list can have fewer entries
    ''' than NumGrupos. The range always starts at 1, and the remainder goes to the last part.
    ''' Example: escFinal 105 with 8 groups gives 13 per part, seven ranges 1-13 … 79-91 and a
    ''' last range 92-105. Example: escFinal 50 with 8 groups gives 6 per part, below 10, so 4
    ''' parts of 12 each, and the last one is 37-50.
    ''' </summary>
    Public Function chunksEscenarios(escInicial As Integer, escFinal As Integer, NumGrupos As Integer) As List(Of Tuple(Of Integer, Integer))

        'Returns the initial and final scenarios of evenly distibuted chunks to be processed.
        'The maximum number of chunks is determined by NumGrupos (number of parallel processes running)
        'The minimum number of rows of scenaros per class is determined by minRowsPerPart
        Dim minRowsPerPart As Integer = 10 ' the minimum number of scenarios per class
        Dim numPartes As Integer = NumGrupos
        Dim rowsPerArea As Integer = 0
        Dim done As Boolean = False
        Do While Not done
            ' Floating division then floor, so 105 / 8 gives 13. numPartes never drops below
            ' 1, because the loop stops at 1.
            rowsPerArea = Math.Floor(escFinal / numPartes)
            If rowsPerArea >= minRowsPerPart Or numPartes = 1 Then
                done = True
            Else
                numPartes = numPartes \ 2
            End If
        Loop

        Dim lists(numPartes - 1) As List(Of Integer)
        Dim areaStart As Integer = 0
        Dim areaEnd As Integer = 0

        For nthParte = 0 To numPartes - 1
            lists(nthParte) = New List(Of Integer)
            areaStart = areaEnd + 1
            areaEnd = areaStart + rowsPerArea - 1

            For i = areaStart To areaEnd
                lists(nthParte).Add(i)
            Next i
        Next nthParte

        ' The floor in rowsPerArea leaves up to numPartes - 1 scenarios uncovered. They are
        ' added to the last part so that every scenario up to escFinal is processed exactly
        ' once.
        If lists(lists.Count - 1).Max < escFinal Then
            Dim rIni = lists(lists.Count - 1).Max + 1
            Dim rfin = escFinal
            For i = rIni To rfin
                lists(lists.Count - 1).Add(i)
            Next
        End If

        Dim returnList As List(Of Tuple(Of Integer, Integer)) = (From l In lists
                                                          Select Tuple.Create(l.Min(), l.Max())).ToList()
        Return returnList


    End Function


    ''' <summary>
    ''' Inicia la selección de amenazas que se van a considerar
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EditaTempo()
        Dim FormaEditaTempo As New FrmSeleccionDeAmenazas
        Dim TablaDeControl As New Hashtable
        Dim pag As TabPage
        Dim tabla As DataGridView
        Dim rowtabla As DataGridViewRow
        Dim na As String

        FormaEditaTempo.TabControl1.TabPages.Clear()

        Dim Ite As System.Collections.IDictionaryEnumerator
        Dim TD As DictionaryEntry


        Ite = mvarTemporalidadesModelos.GetEnumerator
        While Ite.MoveNext()
            TD = Ite.Current

            pag = New TabPage
            pag.Name = TD.Key.ToString
            pag.Text = TD.Key.ToString

            tabla = New DataGridView
            tabla.Name = "g" & pag.Name
            tabla.Width = FormaEditaTempo.TabControl1.Width
            tabla.Height = FormaEditaTempo.TabControl1.Height

            tabla.Columns.Add("Amenaza", "Amenaza")
            tabla.Columns.Add("Activa", "¿Activa?")
            tabla.Columns("Activa").Width = 100
            tabla.Columns("Amenaza").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            tabla.Columns("Amenaza").ReadOnly = True
            tabla.AllowUserToAddRows = False

            'Iniciamos el conteo de las temporalidades
            Dim temp As CTempo
            temp = TD.Value
            For i As Integer = 1 To temp.NumTempos

                'Examinamos cada peligro en el Tempo correspondiente al índice i
                Dim z() As WELTEZO.HazardGrid.IAME
                z = temp.AmenazasEnTemporalidad(i)

                For j As Integer = 1 To UBound(z)
                    ' The key uses the row count before the row is added, which equals that
                    ' row's Index. The read-back after the dialog rebuilds the same key from
                    ' rito.Index.
                    na = pag.Name & "Row" & tabla.RowCount
                    TablaDeControl.Add(na, z(j))
                    rowtabla = New DataGridViewRow()
                    rowtabla.CreateCells(tabla)
                    rowtabla.Cells(0).Value = z(j).HazardType.ToString
                    rowtabla.Cells(1).Value = IIf(z(j).Active, My.Resources.Idioma.Si, "No")
                    tabla.Rows.Add(rowtabla)
                Next
            Next

            tabla.Dock = DockStyle.Fill
            AddHandler tabla.CellClick, AddressOf FormaEditaTempo.Tabla_CellClick

            pag.Controls.Add(tabla)
            FormaEditaTempo.TabControl1.TabPages.Add(pag)
        End While

        ' Hazard activation changes only when the dialog returns Yes. Any other result leaves
        ' every hazard as it was.
        If FormaEditaTempo.ShowDialog = DialogResult.Yes Then

            For Each mitab As TabPage In FormaEditaTempo.TabControl1.TabPages
                Dim mitabla As DataGridView = mitab.Controls.Item("g" & mitab.Name)

                For Each rito As DataGridViewRow In mitabla.Rows
                    Dim imen As String = mitab.Name & "Row" & rito.Index.ToString
                    Dim ame As WELTEZO.HazardGrid.IAME = TablaDeControl.Item(imen)
                    ' Only the literal "No" marks a hazard inactive, the same text used when
                    ' filling the grid. Any other cell text activates it.
                    If rito.Cells("Activa").Value.ToString = "No" Then
                        ame.Active = False
                    Else
                        ame.Active = True
                    End If
                Next

            Next


        End If

    End Sub


    ''' <summary>
    ''' Calcula las perdidas por un solo evento para un solo edificio.
    ''' </summary>
    ''' <remarks>
    ''' El parámetro de escenario se debe pasar ya normalizado antes de llamar a ésta función</remarks>
    Private Function CalPerBruta(ByVal Peligro As WELTEZO.HazardGrid.IAME, ByVal numEscenario As Integer, ByVal Edificio As DatosEdificioInterno) As PerdidaPorRubro

        'Valuamos rápidamente si existe intensidad en el punto donde se localiza el edificio

        If Not Peligro.CurrentScenarioGridHeader(1, 1).InsideGrid(Edificio.Coordenadas) Then
            'Resultado indefinido por que la intensidad en éste sitio es cero siempre
            Return New PerdidaPorRubro
        End If

        'Objeto para guardar la variable aleatoria de intensidad
        Dim V As New VariableAleatoria(Peligro.RandomVariableType)

        '----> de aquí para abajo se debe optimizar sacando todo lo que sea constante en la búsqueda de intensidades

        'Verificamos el peligro que se está procesando
        Select Case Peligro.HazardType
            'Vientos
            Case TipoAmenaza.Viento

                Dim Peligro2 As AMEParametrico = Peligro
                ' Wind intensity is interpolated at the building's structural period for
                ' tropical wind vulnerability.
                Dim T As Double = Edificio.claseVulnerabilidad(TipoAmenaza.Viento).Periodo
                V = Peligro2.GetIntensidadInterpolada(numEscenario, T, Edificio.Coordenadas)
            Case Else
                V.Central = Peligro.GetIntensidad(numEscenario, 1, 1, Edificio.Coordenadas, Nothing)
                V.Dispersion = Peligro.GetIntensidad(numEscenario, 1, 2, Edificio.Coordenadas, Nothing)
        End Select

        ' A NaN central intensity means the hazard is undefined at the building, so the
        ' building gets an empty loss.
        If Double.IsNaN(V.Central) Then
            'Resultado indefinido porque en el punto del edificio la amenaza es indefinida
            Return New PerdidaPorRubro
        End If

        Dim factordesitio As Double = 0
        Dim ContenidosArray(1) As Double
        Dim DispContenidosArray(1) As Double

        ' For tropical wind the site factor is looked up with the central intensity before the
        ' site factor is applied. The contents arrays get the two intensity points at index 0
        ' and ContenidosDetallado at index 1.
        If Peligro.HazardType = TipoAmenaza.Viento Then

            'Obtenemos la información de la variable aleatoria sin el factor de sitio.
            Dim DropV As New VariableAleatoria(Peligro.RandomVariableType)
            DropV.Central = Peligro.GetIntensidad(numEscenario, 1, 1, Edificio.Coordenadas, Nothing)
            'Obtenemos los parámetros de la vulnerabilidad para calcular la función
            factordesitio = Edificio.FactorDeSitio(Peligro.HazardType, 1, DropV.Central)
            Dim ExtraFactor As Double = 0
            DropV.Dispersion = Peligro.GetIntensidad(numEscenario, 1, 2, Edificio.Coordenadas, Nothing)

            ExtraFactor = Edificio.FactorDeSitio(Peligro.HazardType, 2, DropV.Central)
            DropV.Central = DropV.Central * ExtraFactor
            Dim Dropfactorsitio() As ProbabilityConcentration
            Dropfactorsitio = DropV.SacaDosConcentraciones()
            ContenidosArray(0) = Dropfactorsitio(1).Value
            DispContenidosArray(0) = Dropfactorsitio(2).Value

            'Tenemos que cambiar la esperanza del contenido por la esperanza del elemento detallado 
            ContenidosArray(1) = ContenidosDetallado
            ' ContenidosDetallado is used both as the mean and as the dispersion for index 1.
            ' For other hazards both contents arrays stay at zero.
            DispContenidosArray(1) = ContenidosDetallado

        Else
            ' For hazards other than wind, the site factor is looked up with an intensity of
            ' 0.
            factordesitio = Edificio.FactorDeSitio(Peligro.HazardType, 1, 0) 'La intensidad central se usa como profundidad 
        End If


        '¡¡Esto depende del tipo de función de vulnerabilidad con ésta función!!
        'Por simplicidad, suponemos que todos los predios tienen las mismas amenazas con idénticas funciones

        'Multiplicamos la esperanza de la intensidad por el factor de sitio
        V.Central = V.Central * factordesitio
        ' The site factor scales the central value of every type. The dispersion is scaled
        ' only for fixed, normal and uniform types, and is left as is for any other type.
        Select Case V.Tipo
            Case TipoDistribucion.Indefinida
                'El tipo indefinido no tiene dispersion. está toda centrada en la esperanza
            Case TipoDistribucion.Fija, TipoDistribucion.Normal, TipoDistribucion.Uniforme
                'Para variables fijas, uniformes o normales el factor de sitio actúa sin afectar la forma de la distribución
                V.Dispersion = V.Dispersion * factordesitio
        End Select

        'Ésta parte es específica si el tipo de distribución es concentrado
        Dim FactorSitio() As ProbabilityConcentration
        Dim Perdrub() As VariableAleatoria, pernocont() As VariableAleatoria
        ' The intensity is reduced to two weighted points. Loss is computed at each point and
        ' the two are combined with their weights in PerdidaHumana and PerdidaEconomica.
        FactorSitio = V.SacaDosConcentraciones()
        'Contenidos y edificio se consideran como pérdidas independientes
        Perdrub = Edificio.claseVulnerabilidad(Peligro.HazardType).PerdidaRelativa(FactorSitio(1).Value, ContenidosArray)

        pernocont = Edificio.claseVulnerabilidad(Peligro.HazardType).PerdidaRelativa(FactorSitio(2).Value, DispContenidosArray)

        'DE AQUI PARA ABAJO ES COMÚN PARA TODOS LOS CASOS

        Dim umax As Integer = UBound(Perdrub)
        Dim piBruta(umax) As PerdidaIndividual

        For i = 1 To umax
            'Verifica si el rubro está activo o no
            Dim TipoR As TiposRubro = CType(i, TiposRubro)
            Select Case TipoR
                Case TiposRubro.Ocupantes


                    'Obtenemos los factores de corrección de la tabla de ocupación
                    Dim ESPOCUP As Double = Ocupacion.EspOcupacion(Edificio.Uso)
                    Dim CV2OCUP As Double = Ocupacion.CV2Ocupacion(Edificio.Uso)
                    Dim MaxOcup As Double = Ocupacion.MaxOcupacion(Edificio.Uso)

                    ' Occupancy factors depend on the building's use. Ocupacion is created
                    ' only by the constructors that take systemPath.
                    piBruta(i) = PerdidaHumana(Edificio.ElementosSeguro.Ocupantes, ESPOCUP, CV2OCUP, MaxOcup, Perdrub(i), pernocont(i), FactorSitio(1).Weight,
                      FactorSitio(2).Weight)

                Case Else

                    Dim expuesto As Double = Edificio.ElementosSeguro.Seguro(TipoR).Asegurable
                    piBruta(i) = PerdidaEconomica(expuesto, Perdrub(i), pernocont(i), FactorSitio(1).Weight,
                        FactorSitio(2).Weight)
            End Select
        Next
        ' The five rubros are taken from positions 1 to 5, so PerdidaRelativa must return
        ' arrays with an upper bound of at least 5.
        Dim respuesta As New PerdidaPorRubro(piBruta(1), piBruta(2), piBruta(3), piBruta(4), piBruta(5))

        Return respuesta

    End Function

    ''' <summary>
    ''' Responde la pregunta ¿Cuánto pierde un edificio por el impacto de un peligro? 
    ''' </summary>
    ''' <param name="Ocupantes">Número de ocupantes asignado</param>
    ''' <param name="CV2Ocup"></param>
    ''' <param name="EOcup"></param>
    ''' <param name="Beta1"></param>
    ''' <param name="Beta2"></param>
    ''' <param name="W1"></param>
    ''' <param name="W2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function PerdidaHumana(ByVal Ocupantes As Double, ByVal EOcup As Double, ByVal CV2Ocup As Double, ByVal MaxOcup As Double, ByVal Beta1 As VariableAleatoria, ByVal Beta2 As VariableAleatoria, ByVal W1 As Double, ByVal W2 As Double) As PerdidaIndividual
        'Esta función calcula la perdida humana
        'No aplica el seguro

        Dim BFinal As VariableAleatoria
        Dim Pvacio As Double

        ' The maximum exposed people is occupants times the maximum occupancy factor. Zero or
        ' less gives no human loss.
        Pvacio = Ocupantes * MaxOcup
        'Inicializa Beta para calcular perdidas humanas
        If Pvacio <= 0 Then
            'No hay perdidas humanas
            PerdidaHumana = New PerdidaIndividual
            Exit Function

        Else
            Dim vecbeta(2) As VariableAleatoria
            vecbeta(1) = New VariableAleatoria
            vecbeta(2) = New VariableAleatoria
            vecbeta(1) = CorrigeBetasOcupacion(Beta1, EOcup, CV2Ocup)
            vecbeta(2) = CorrigeBetasOcupacion(Beta2, EOcup, CV2Ocup)
            vecbeta(1).Peso = W1
            vecbeta(2).Peso = W2
            BFinal = VariableAleatoria.CombinaMedia(vecbeta)
            'En el calculo con Media y Desviaciones
            Dim PerCen As Double = BFinal.Central * Ocupantes
            ' Central and dispersion are per occupant, so both are scaled by the number of
            ' occupants. Insurance is not applied to human loss.
            Dim PerDis As Double = BFinal.Dispersion * Ocupantes
            Return New PerdidaIndividual(PerCen, PerDis, Pvacio, 0, 0)
        End If

    End Function

    Private Shared Function CorrigeBetasOcupacion(ByVal Beta As VariableAleatoria, ByVal EOcup As Double, ByVal C2Ocup As Double) As VariableAleatoria
        Dim C2beta As Double
        Dim C2Final As Double
        ' A zero central value would divide by zero. C2beta is set to 0 instead, and the
        ' corrected central and dispersion both come out 0.
        If Beta.Central <> 0 Then
            C2beta = Beta.Dispersion / Beta.Central
        Else
            C2beta = 0
        End If
        ' Combines the dispersion ratio of the loss with the occupancy term as (1 + a)(1 + b)
        ' - 1. Example: Central 0.1 and Dispersion 0.02 give C2beta 0.2. With C2Ocup 0.25,
        ' C2Final is 1.2 × 1.25 - 1 = 0.5. With EOcup 0.6 the new Central is 0.06 and the
        ' Dispersion is sqrt(0.5) × 0.06 ≈ 0.042.
        C2Final = (1 + C2beta) * (1 + C2Ocup) - 1
        CorrigeBetasOcupacion = New VariableAleatoria(Beta.Tipo)
        CorrigeBetasOcupacion.Central = Beta.Central * EOcup
        CorrigeBetasOcupacion.Dispersion = Math.Sqrt(C2Final) * CorrigeBetasOcupacion.Central
    End Function

    Private Shared Function PerdidaEconomica(ByVal Expuesto As Double,
                                                                    ByVal Beta1 As VariableAleatoria,
                                                                    ByVal Beta2 As VariableAleatoria,
                                                                    ByVal W1 As Double,
                                                                    ByVal W2 As Double) As PerdidaIndividual

        Dim BFinal As VariableAleatoria
        'Esta función calcula la perdida econonomica (No aplica el seguro)
        If Expuesto <= 0 Then
            'No hay perdidas disponibles
            Return New PerdidaIndividual
        End If

        Dim vecbeta(2) As VariableAleatoria

        vecbeta(1) = New VariableAleatoria
        vecbeta(2) = New VariableAleatoria
        vecbeta(1) = Beta1
        vecbeta(2) = Beta2
        vecbeta(1).Peso = W1
        vecbeta(2).Peso = W2

        ' Combines the two concentration points with their weights. The result is a relative
        ' loss, scaled here by the insurable value, and zero or negative exposure gives no
        ' loss.
        BFinal = VariableAleatoria.CombinaMedia(vecbeta)
        'En el calculo con Media y Desviaciones
        Dim PerCen As Double = BFinal.Central * Expuesto
        Dim PerDis As Double = BFinal.Dispersion * Expuesto
        Return New PerdidaIndividual(PerCen, PerDis, Expuesto, 0, 0)
    End Function

    Private Function EvaluaPerdidaUnEscenario(nombreModelo As String, indexTemp As Integer, indexEscenario As Integer, miCartera As CCartera, Optional RealizandoEvaluacionEsc As Boolean = False) As ResultadosEscenario
        Dim MD As CTempo = mvarTemporalidadesModelos.Item(nombreModelo)
        ' The frequency, name and index are set before any early return, so even an empty
        ' result can be written and merged.
        Dim resultado As New ResultadosEscenario(MD.Frecuencia(indexTemp, indexEscenario), MD.NombreEscenario(indexTemp, indexEscenario), miCartera.NumEdificios)
        resultado.IndexEsc = indexEscenario 'ADDING THE SCENARIO INDEX
        'Si eL tempo está vacío, no se hace nada 
        If Not MD.HayPeligrosActivosEnTempo(indexTemp) Then
            Return resultado
        End If

        'Se verifica  si los peligros de la temporalidad intersectan con los limites
        Dim Limite As BoundingBox
        Dim limites() As WELTEZO.HazardGrid.IAME
        Dim iyy As Integer

        Limite = BoundingBox.Null
        limites = MD.AmenazasEnTemporalidad(indexTemp)

        For iyy = 1 To UBound(limites)
            Limite.JoinWith(CType(limites(iyy), WELTEZO.HazardGrid.IAMEGeneral).GetOnlyScenarioGridHeader(indexEscenario).ToBoundingBox)
        Next


        ' The joined bounds of all hazards for this scenario are tested against the portfolio.
        ' If they do not meet, the result keeps its frequency, name and index but no losses.
        If Not miCartera.Limites.Intersects(Limite) Then
            'El peligro y la cartera no tienen intersección
            Return resultado
        End If

        'La cartera y las amenazas intersectan

        'Obtenemos los datos del escenario del peligro y lo guardamos en el mismo objeto para acelerar los cálculos

        For iyy = 1 To UBound(limites)
            ' CalPerBruta reads the hazard's current scenario grid, so each hazard must load
            ' this scenario before any building is evaluated.
            limites(iyy).ReadScenario(indexEscenario)
        Next

        'Iniciamos el ciclo de cálculo de las pérdidas por cada póliza

        For j As Integer = 1 To miCartera.NumPolizas

            Dim PerdidaPoliza As New PerdidaColectivaMultiple
            Dim polizaActual As CabezaPoliza = miCartera.Poliza(j)

            'Crea las matriz para guardar los factores de corrección
            Dim primasporedificio(polizaActual.Numedificios) As PrimaMultiple

            'Ciclo para sumar las perdidas de cada edificio
            For i As Integer = 1 To polizaActual.Numedificios
                Dim ip As Integer = polizaActual.EdificioInicial + i - 1
                ' Buildings of a policy are contiguous, starting at EdificioInicial. Only
                ' buildings whose Ramo equals the upper-cased model name are evaluated.
                Dim dat As DatosEdificioInterno = miCartera.Edificio(ip)

                'Verifica si el predio que se está evaluando es el mismo que el que se asegura y que corresponde al nombre del peligro de esta temporalidad
                If dat.Ramo = nombreModelo.ToUpper Then

                    'Encuentra las esperanzas de la perdida producida por cada peligro en el edificio por el escenario
                    Dim PerdidaCadena(UBound(limites)) As PerdidaPorRubro
                    For l As Integer = 1 To UBound(limites)
                        'Carga el array con cada valor de perdida bruta por peligro

                        PerdidaCadena(l) = New PerdidaPorRubro
                        ' Inactive hazards keep an empty loss, so the cascade always gets one
                        ' entry per hazard in the temporality.
                        If limites(l).Active Then
                            PerdidaCadena(l) = CalPerBruta(limites(l), indexEscenario, dat)
                        End If
                    Next

                    'Aplica el operador de composición de pérdidas por cascada combinando todos los peligros en UNO SOLO.
                    Dim PerdidaBruta As PerdidaPorRubro = PerdidaPorRubro.CombinaAmenazasCascada(PerdidaCadena)

                    'Aplica el seguro al módulo completo para el edificio
                    Dim PerdidaApoyada As PerdidaIndividualMultiple = PerdidaBruta.AplicaSeguroIndividual(dat.ElementosSeguro)

                    'Agrega la pérdida del predio a la pérdida del conjunto de predios
                    PerdidaPoliza.AgregaIndividualMultiple(PerdidaApoyada)
                    'Actualizamos el valor de las primas para el edificio
                    primasporedificio(i).AgregaIndividualMultiple(PerdidaApoyada)

                End If

            Next

            'Aplica el límite a la pérdida de la póliza sin reinstalamentos

            Dim PerdidaFinal As New PerdidaColectivaMultiple
            Dim primascapa(0) As Double

            ' The policy limit is applied to the pooled loss of all its buildings. primascapa
            ' receives the layer premiums that are added for the policy below.
            PerdidaFinal = PerdidaPoliza.AplicaLimitePoliza(polizaActual, Rho, primascapa)

            'Agrega los resultados al responso del escenario

            resultado.AgregaPerdidaDePoliza(PerdidaFinal)
            Dim Frec As Double = MD.Frecuencia(indexTemp, indexEscenario)
            resultado.AgregaPrimasPorCapa(polizaActual.Clave, primascapa, Frec)


            ' The correction factors compare expectations before and after the policy limit.
            ' They are the same for the whole policy, while each building keeps its own loss.
            Dim factorescorreccion() As Double
            'Calcula los factores de corrección
            factorescorreccion = PerdidaColectivaMultiple.CocientesDeEsperanzas(PerdidaPoliza, PerdidaFinal)

            'Los Factores k(ik) son comunes a toda la póliza, pero las σk(ik) dependen del edificio dentro de cada póliza

            'Aplica los factores de corrección a las pérdidas de cada edificio (que son individuales)
            For i As Integer = 1 To polizaActual.Numedificios

                Dim ie As Integer = polizaActual.EdificioInicial + i - 1

                'Si la póliza no es el 01, se convierten las primas en a pérdidas
                If polizaActual.Tipo > TipoAseguradoManejador.Compania_Y_una_aseguradora Then
                    ' Only policies whose type is above Compania_Y_una_aseguradora have their
                    ' building premiums scaled by the policy factors.
                    primasporedificio(i).MultiplicaPorFactores(factorescorreccion)
                End If

                ' primasporedificio is indexed by position within the policy. ie maps it back
                ' to the portfolio building number.
                resultado.SetEPEdificio(ie, primasporedificio(i), miCartera.Edificio(ie).FactorDevengado, miCartera.Edificio(ie).FactorNoDevengado)
            Next

        Next

        Dim comment As String
        ' Any note from the integrability adjustment is stored with its temporality and
        ' scenario, so the notes from a run can be traced to their scenario.
        comment = resultado.AjustaIntegrabilidadPerdida(Rho)
        If comment <> "" Then
            Comentarios.Add("TMP " & indexTemp & ", ESC " & indexEscenario & ": " & comment)
        End If

        If RealizandoEvaluacionEsc Then
            Dim ValorDeMontos As New PrimaMultiple(miCartera.ValorAsegurable(nombreModelo), miCartera.ValorIndemnizableRetencion(nombreModelo), miCartera.ValorHumano(nombreModelo))
            ' Each call with this flag replaces ResultadosEvaluacionEscenarios with a new,
            ' empty results object for the model.
            ResultadosEvaluacionEscenarios = New CResEvaluacion(MD.NumTempos, miCartera.NumEdificios, mvarFechaCorte, Rho, ValorDeMontos, nombreModelo, miCartera.Polizas)

        End If

        'Retorna la clase con los resultados de la evaluación
        Return resultado

    End Function


End Class
