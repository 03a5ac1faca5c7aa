/*
 * Reads, stores and starts the evaluations of a portfolio, and turns their stored results into the
 * view models the screens and reports use. EjecutaEvaluacion and EjecutaEvaluacionPoliza copy the
 * request onto the stored row and pick an engine run by portfolio type and configured core.
 * CheckStatusEvaluation and ExistenArchivosAnalisis let callers check the queue and the result
 * folders around a run. The Resultados region deserializes the JSON kept in
 * TB_Evaluacion.Resultados and, when asked, adds the per-location rows read from TB_Resultado.
 * Every member works on the one ApplicationDbContext given to the constructor, which the helper
 * services built there also share.
 */
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.Resultados;
using NorroRo.Common.ViewsModels;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using WELTEZO.WebAuth.Models.Entities;

namespace NorroRo.Core.Services
{
    /// <summary>
    /// The evaluations of a portfolio: stored runs (TB_Evaluacion), the engine runs that start
    /// them (EvaluacionService.cs, EvaluacionService.Escenarios.cs) and their stored results. The engine
    /// folders come from the settings TMP_SISTEMA (each user's working folder) and PATM (the engine
    /// copies), the hazard events from EVENTOS and MONITOR.
    /// </summary>
    public partial class EvaluacionService
    {
        /// <summary>
        /// Protected so that engine-specific subclasses can log and read settings such as
        /// TMP_SISTEMA, PATM and EVENTOS through the same instances.
        /// </summary>
        protected readonly ILogger _logger;
        protected readonly IConfiguration configuration;
        /// <summary>
        /// Each helper service is created in the constructor on this class's own context, so
        /// entities they load or save share its change tracking.
        /// </summary>
        protected CarteraService carteraService;
        protected QueueService queueService;
        protected NotificacionService notificationService;
        protected ConfigurationService configurationService;
        protected AmenazaService _amenazaService;

        /// <summary>
        /// Builds the service with no configuration. The hazard service then gets no MONITOR value,
        /// and the Rutas helpers need configuration, so this overload suits only the query members.
        /// </summary>
        public EvaluacionService(ILogger logger, ApplicationDbContext applicationDbContext) : this(null, logger, applicationDbContext)
        {
        }

        public EvaluacionService(IConfiguration configuration, ILogger logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            _logger = logger;
            this.configuration = configuration;
            carteraService = new CarteraService(logger, applicationDbContext);
            queueService = new QueueService(logger, applicationDbContext);
            notificationService = new NotificacionService(logger, applicationDbContext);
            configurationService = new ConfigurationService(logger, applicationDbContext);
            // The null-conditional keeps construction from failing when configuration is absent;
            // AmenazaService then receives null instead of the MONITOR setting.
            _amenazaService = new AmenazaService(logger, configuration?["MONITOR"]);
        }

        #region Rutas
        /// <summary>
        /// The folders of a run of the user: TMP_SISTEMA/&lt;user&gt; with its Resultados folder and
        /// the settings file config_&lt;chunk&gt;.json, the engines under PATM.
        /// </summary>
        protected RutasPATM ConfiguraRutas(AppUser user) => Rutas(Path.Combine(configuration["TMP_SISTEMA"], user.Id.ToString()));

        /// <summary>
        /// As ConfiguraRutas, in the user's folder of one line of business
        /// (TMP_SISTEMA/&lt;user&gt;/&lt;RAMO&gt;), so the earthquake and flood runs of a regulatory
        /// evaluation keep apart.
        /// </summary>
        protected RutasPATM ConfiguraRutasRegulatorio(AppUser user, RAMO ramo) => Rutas(Path.Combine(configuration["TMP_SISTEMA"], user.Id.ToString(), ramo.ToString()));

        /// <summary>
        /// Directory.CreateDirectory creates every missing level of the path and does nothing if it
        /// already exists, so a run can always write its input straight into the folder. FileConfig
        /// keeps its chunk placeholder, which the engine run fills later, for example with "_1" for
        /// the first chunk.
        /// </summary>
        private RutasPATM Rutas(string dirUsuario)
        {
            Directory.CreateDirectory(dirUsuario);
            return new RutasPATM
            {
                User = dirUsuario,
                Resultados = Path.Combine(dirUsuario, Constants.Resultados),
                FileConfig = Path.Combine(dirUsuario, Constants.File_Config),
                PathSystem = configuration["PATM"],
                PathEventos = configuration["EVENTOS"],
            };
        }
        #endregion

        #region Engine runs of the evaluation core (EvaluacionRCoreService)
        /// <summary>
        /// The base class has no run of its own for these steps. On a plain EvaluacionService they
        /// throw, so the RCORE branch of EjecutaEvaluacion and the queue steps need an overriding
        /// subclass.
        /// </summary>
        protected virtual Task<GenericResponse> EjecutaEvaluacionHIDROV2(TB_Evaluacion evaluacion, TB_Cartera cartera, AppUser user, EvaluacionViewModel evaluacionViewModel)
        {
            throw new NotImplementedException(nameof(EjecutaEvaluacionHIDROV2));
        }

        protected virtual Task<GenericResponse> EjecutaEvaluacionActualizadaV2(TB_Evaluacion evaluacion, TB_Cartera cartera, AppUser user, EvaluacionViewModel evaluacionViewModel)
        {
            throw new NotImplementedException(nameof(EjecutaEvaluacionActualizadaV2));
        }

        /// <summary>
        /// Called by the queue after the load step and after the chunk step. The override decides
        /// whether the row advances or waits.
        /// </summary>
        public virtual Task<GenericResponse> EjecutaCalculoRCore(TB_Queue queue)
        {
            throw new NotImplementedException(nameof(EjecutaCalculoRCore));
        }

        public virtual Task<GenericResponse> EjecutaIntegracionRCore(TB_Queue queue)
        {
            throw new NotImplementedException(nameof(EjecutaIntegracionRCore));
        }
        #endregion

        /// <summary>
        /// Copies the request's settings onto the stored evaluation and starts it by its
        /// portfolio's type.
        /// </summary>
        public async Task<GenericResponse> EjecutaEvaluacion(int evaluacionId, AppUser user, EvaluacionViewModel evaluacionViewModel)
        {
            // A tracking query, because the row is changed below and the chosen run saves it
            // later.
            TB_Evaluacion evaluacion = await _applicationDbContext.TB_Evaluacion.FirstOrDefaultAsync(i => i.EvaluacionId == evaluacionId);
            if (evaluacion == null)
                return new GenericResponse(false, "No existe evaluación.") { RawData = null };
            TB_Cartera cartera = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId == evaluacion.CarteraId);
            if (cartera == null)
                return new GenericResponse(false, "No existe la cartera.") { RawData = null };

            // These four request values are only set on the tracked entity here. They reach the
            // database only if the chosen run saves the evaluation, as the queued runs do when
            // they mark it EVALUANDO.
            evaluacion.Recargo = evaluacionViewModel.Recargo;
            evaluacion.Periodos = evaluacionViewModel.Periodos;
            evaluacion.Temporalidades = evaluacionViewModel.Temporalidades;
            evaluacion.FechaCorte = evaluacionViewModel.FechaCorte;

            // Order matters. A regulatory portfolio always takes the regulatory path, whatever
            // core is configured. Only the others check the NEW_PROCESS switch and the core type
            // before reaching the V2 run.
            if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA)
                return await EjecutaEvaluacionRegulatorio(evaluacion, cartera, user, evaluacionViewModel);
            if (Config.ConfigManager.GetConfig().NEW_PROCESS && await configurationService.GetCoreType() == CORE_EVALUACION.RCORE)
                return await EjecutaEvaluacionActualizadaV2(evaluacion, cartera, user, evaluacionViewModel);
            // This is the fallback when NEW_PROCESS is off or the configured core is not RCORE.
            return await EjecutaEvaluacionActualizada(evaluacion, cartera, user, evaluacionViewModel);
        }

        /// <summary>
        /// The same run over the evaluation's chosen policies.
        /// </summary>
        public async Task<GenericResponse> EjecutaEvaluacionPoliza(int evaluacionId, AppUser user, EvaluacionViewModel evaluacionViewModel)
        {
            TB_Evaluacion evaluacion = await _applicationDbContext.TB_Evaluacion.FirstOrDefaultAsync(i => i.EvaluacionId == evaluacionId);
            if (evaluacion == null)
                return new GenericResponse(false, "No existe evaluación.") { RawData = null };
            // Scope is set on a tracked instance and not saved. It still takes effect because the
            // lookup inside EjecutaEvaluacion runs on the same context and gets back this same
            // tracked instance. The run then writes only the evaluation's chosen policies.
            evaluacion.Scope = SCOPE_EVALUACION.POLIZA;
            return await EjecutaEvaluacion(evaluacionId, user, evaluacionViewModel);
        }

        #region Estado
        /// <summary>
        /// USUARIO when the user already has an engine run in the queue, CARTERA when the
        /// portfolio has an evaluation being run, AVAILABLE otherwise.
        /// </summary>
        public async Task<ESTATUS_CHECK_EVALUACION> CheckStatusEvaluation(int carteraId, Guid appUserId)
        {
            // USUARIO is checked first, so a user with a queued CALCULO row gets USUARIO even if
            // the portfolio is also busy. Rows already moved to INTEGRACION or ANALISIS don't
            // count here.
            if (await _applicationDbContext.TB_Queue.AnyAsync(i => i.AppUserId == appUserId && i.Tipo == TIPO_QUEUE.CALCULO))
                return ESTATUS_CHECK_EVALUACION.USUARIO;
            // Any evaluation of the portfolio in EVALUANDO blocks it, whoever started it.
            if (await _applicationDbContext.TB_Evaluacion.AnyAsync(i => i.CarteraId == carteraId && i.Estatus == ESTATUS_EVALUACION.EVALUANDO))
                return ESTATUS_CHECK_EVALUACION.CARTERA;
            return ESTATUS_CHECK_EVALUACION.AVAILABLE;
        }

        /// <summary>
        /// USUARIO when the user already has a quotation's run in the queue.
        /// </summary>
        public async Task<ESTATUS_CHECK_EVALUACION> CheckStatusEvaluationTariff(Guid appUserId)
        {
            // Only the user's own CALCULO rows are checked; the portfolio is never looked at for a
            // quotation.
            if (await _applicationDbContext.TB_Queue.AnyAsync(i => i.AppUserId == appUserId && i.Tipo == TIPO_QUEUE.CALCULO))
                return ESTATUS_CHECK_EVALUACION.USUARIO;
            return ESTATUS_CHECK_EVALUACION.AVAILABLE;
        }

        /// <summary>
        /// Whether the engine left results for the queued run: a non-empty Resultados folder of the
        /// user (of its line of business for a regulatory run).
        /// </summary>
        public Task<bool> ExistenArchivosAnalisis(TB_Queue queue)
        {
            // Rebuilds the same folder layout that ConfiguraRutas and ConfiguraRutasRegulatorio
            // produce. A regulatory row adds its RAMO level, for example
            // TMP_SISTEMA/<user>/HIDRO/Resultados.
            string dir = Path.Combine(configuration["TMP_SISTEMA"], queue.AppUserId.ToString());
            if (queue.TipoCartera == TIPO_CARTERA.REGULATORIA)
                dir = Path.Combine(dir, queue.Ramo.ToString());
            dir = Path.Combine(dir, Constants.Resultados);
            // A folder that exists but holds no entries counts as no results. The work is
            // synchronous and is wrapped in a finished Task to match the async callers.
            return Task.FromResult(Directory.Exists(dir) && Directory.EnumerateFileSystemEntries(dir).Any());
        }
        #endregion

        #region TB_Evaluacion
        public async Task<DataBaseResponse> GetEvaluacion(int evaluacionId)
        {
            TB_Evaluacion evaluacion = await _applicationDbContext.TB_Evaluacion.FirstOrDefaultAsync(i => i.EvaluacionId == evaluacionId);
            return evaluacion == null ? new DataBaseResponse(DataBaseState.NOT_EXIST) : new DataBaseResponse(DataBaseState.OK) { RawData = evaluacion };
        }

        /// <summary>
        /// Also checks that the evaluation belongs to the portfolio; an id from another portfolio
        /// gives NOT_EXIST, not its row.
        /// </summary>
        public async Task<DataBaseResponse> GetEvaluacion(int evaluacionId, int carteraId)
        {
            TB_Evaluacion evaluacion = await _applicationDbContext.TB_Evaluacion.FirstOrDefaultAsync(i => i.EvaluacionId == evaluacionId && i.CarteraId == carteraId);
            return evaluacion == null ? new DataBaseResponse(DataBaseState.NOT_EXIST) : new DataBaseResponse(DataBaseState.OK) { RawData = evaluacion };
        }

        /// <summary>
        /// The evaluation with its portfolio, as the results step reads it.
        /// </summary>
        public async Task<DataBaseResponse> GetEvaluacionWithCartera(int evaluacionId)
        {
            // Include loads the portfolio in the same query, so the caller can read its type and
            // currency without a second round trip.
            TB_Evaluacion evaluacion = await _applicationDbContext.TB_Evaluacion.Include(i => i.Cartera).FirstOrDefaultAsync(i => i.EvaluacionId == evaluacionId);
            return evaluacion == null ? new DataBaseResponse(DataBaseState.NOT_EXIST) : new DataBaseResponse(DataBaseState.OK) { RawData = evaluacion };
        }

        public async Task<DataBaseResponse> GetEvaluaciones(int carteraId)
        {
            // Returns ZERO_RESULTS with an empty list, not null, so callers can still enumerate
            // RawData.
            var evaluaciones = await _applicationDbContext.TB_Evaluacion.Where(i => i.CarteraId == carteraId).OrderByDescending(i => i.FechaCreacion).ToListAsync();
            return new DataBaseResponse(evaluaciones.Count == 0 ? DataBaseState.ZERO_RESULTS : DataBaseState.OK) { RawData = evaluaciones };
        }

        /// <summary>
        /// A page of the portfolio's evaluations (the scenario runs, or the others), newest first,
        /// filtered by identifier.
        /// </summary>
        public async Task<DataTableData> GetEvaluaciones(DataTableModel dataTable, int carteraId, bool escenarios = false)
        {
            // escenarios picks one of two disjoint sets: only ESCENARIO evaluations, or everything
            // else.
            var query = _applicationDbContext.TB_Evaluacion.Include(i => i.Cartera).Include(i => i.AppUser)
                .Where(i => i.CarteraId == carteraId && (escenarios ? i.TipoEvaluacion == TIPO_CALCULO.ESCENARIO : i.TipoEvaluacion != TIPO_CALCULO.ESCENARIO));
            // recordsTotal is counted before the search filter and recordsFiltered after it, as a
            // DataTables grid expects.
            int total = await query.CountAsync();
            if (!string.IsNullOrEmpty(dataTable.search?.value))
                query = query.Where(i => i.Identificador.Contains(dataTable.search.value));
            int filtrados = await query.CountAsync();
            // A length of zero or less takes every filtered row. For example, with 50 evaluations,
            // a search leaving 12, start 10 and length 10, the page holds 2 rows, with
            // recordsTotal 50 and recordsFiltered 12.
            var pagina = await query.OrderByDescending(i => i.FechaCreacion).Skip(dataTable.start).Take(dataTable.length > 0 ? dataTable.length : filtrados)
                .Select(i => new EvaluacionItemViewModel
                {
                    EvaluacionId = i.EvaluacionId,
                    CarteraId = i.CarteraId,
                    Cartera = i.Cartera.Cartera,
                    Tipo_Cartera = i.Cartera.TipoCartera,
                    Autor = i.AppUser.UserName,
                    Identificador = i.Identificador,
                    Estatus = i.Estatus,
                    Scope = i.Scope,
                    FechaEvaluacion = i.FechaEvaluacion,
                    FechaCreacion = i.FechaCreacion,
                    FechaFinalizacion = i.FechaFinalizacion,
                    Ramo = i.Ramos,
                    TipoCalculo = i.TipoEvaluacion,
                    Escenario = i.Escenario
                }).ToListAsync();
            // draw is echoed back unchanged so the grid can match this answer to its request.
            return new DataTableData { draw = dataTable.draw, recordsTotal = total, recordsFiltered = filtrados, data = pagina };
        }

        /// <summary>
        /// Ordered by FechaEvaluacion, not FechaCreacion, so the newest by evaluation date wins.
        /// Returns null when the portfolio has none.
        /// </summary>
        public async Task<TB_Evaluacion> GetLastEvaluacion(int carteraId) =>
            await _applicationDbContext.TB_Evaluacion.Where(i => i.CarteraId == carteraId).OrderByDescending(i => i.FechaEvaluacion).FirstOrDefaultAsync();

        /// <summary>
        /// The evaluation (if any) whose chosen policies hold the policy. The policy list is a
        /// text column, so the portfolio's evaluations are read and looked through here.
        /// </summary>
        public async Task<DataBaseResponse> ExisteEvaluacionPoliza(int carteraId, int polizaId)
        {
            // AsNoTracking because the rows are only read; each evaluation of the portfolio is
            // loaded in full.
            var evaluaciones = await _applicationDbContext.TB_Evaluacion.AsNoTracking().Where(i => i.CarteraId == carteraId).ToListAsync();
            // The first match in the order the database returns the rows, since the query sets no
            // order. RawData then carries only the id.
            TB_Evaluacion evaluacion = evaluaciones.FirstOrDefault(i => i.Polizas.Contains(polizaId));
            return evaluacion == null ? new DataBaseResponse(DataBaseState.NOT_EXIST) : new DataBaseResponse(DataBaseState.OK) { RawData = evaluacion.EvaluacionId };
        }

        /// <summary>
        /// The quotation's evaluation: the one of the quote policy's portfolio that holds it.
        /// </summary>
        public async Task<DataBaseResponse> ExisteEvaluacionCotizacion(int polizaId)
        {
            // Only the policy's portfolio is needed, so the row is read untracked. An unknown
            // policy gives NOT_EXIST before any evaluation is read.
            TB_Poliza poliza = await _applicationDbContext.TB_Poliza.AsNoTracking().FirstOrDefaultAsync(i => i.PolizaId == polizaId);
            if (poliza == null)
                return new DataBaseResponse(DataBaseState.NOT_EXIST);
            return await ExisteEvaluacionPoliza(poliza.CarteraId, polizaId);
        }

        public async Task<DataBaseResponse> GetEvaluacionPoliza(int polizaId)
        {
            DataBaseResponse response = await ExisteEvaluacionCotizacion(polizaId);
            // RawData holds an int only when the state is OK, so the cast is done only on that
            // branch. Otherwise the lookup's own state is passed on.
            return response.dataBaseState == DataBaseState.OK ? await GetEvaluacion((int)response.RawData) : response;
        }

        /// <summary>
        /// Whether the portfolio already has an evaluation of the scenario (DUPLICATED) or not.
        /// </summary>
        public async Task<DataBaseResponse> RevisaEscenario(int carteraId, string escenario)
        {
            // Matches the scenario name exactly within the portfolio; the same name in another
            // portfolio is not a duplicate.
            bool existe = await _applicationDbContext.TB_Evaluacion.AnyAsync(i => i.CarteraId == carteraId && i.Escenario == escenario);
            return new DataBaseResponse(existe ? DataBaseState.DUPLICATED : DataBaseState.OK);
        }

        public async Task<DataBaseResponse> SetEvaluacion(TB_Evaluacion evaluacion)
        {
            // RawData carries EvaluacionId, read after SaveChangesAsync so it holds the key the
            // database assigned.
            _applicationDbContext.TB_Evaluacion.Add(evaluacion);
            return await _applicationDbContext.SaveChangesAsync() > 0
                ? new DataBaseResponse(DataBaseState.OK) { RawData = evaluacion.EvaluacionId }
                : new DataBaseResponse(DataBaseState.ERROR);
        }

        public async Task<DataBaseResponse> UpdateEvaluacion(TB_Evaluacion evaluacion)
        {
            // Update marks every column as modified, so the whole entity is written, including
            // fields the caller did not change. When nothing is saved, the result is ERROR.
            _applicationDbContext.TB_Evaluacion.Update(evaluacion);
            return await _applicationDbContext.SaveChangesAsync() > 0
                ? new DataBaseResponse(DataBaseState.OK) { RawData = evaluacion }
                : new DataBaseResponse(DataBaseState.ERROR);
        }

        /// <summary>
        /// Stores a new evaluation of the portfolio by the user, not yet run; a scenario's line of
        /// business, when given, is the one it evaluates.
        /// </summary>
        public async Task<DataBaseResponse> ProcesaEvaluacion(TB_Evaluacion evaluacion, int carteraId, Guid appUserId, RAMO ramoEscenario = RAMO.NA)
        {
            // These values override whatever the caller set: the owner, the creation time and the
            // NO_EVALUADO state always come from here.
            evaluacion.CarteraId = carteraId;
            evaluacion.AppUserId = appUserId;
            evaluacion.FechaCreacion = DateTime.Now;
            evaluacion.Estatus = ESTATUS_EVALUACION.NO_EVALUADO;
            // With the default RAMO.NA, the Ramos the caller set is kept. Only a given scenario
            // line of business replaces it.
            if (ramoEscenario != RAMO.NA)
                evaluacion.Ramos = ramoEscenario;
            return await SetEvaluacion(evaluacion);
        }

        /// <summary>
        /// Stores the evaluation of a quotation's policy (a tariff evaluation of that policy alone).
        /// </summary>
        public async Task<DataBaseResponse> ProcesaEvaluacionTariff(TB_Evaluacion evaluacion, Guid appUserId, TIPO_CARTERA tipoCartera, RAMO ramo)
        {
            // A quotation is always an AMIS run over chosen policies. Regulatoria follows the
            // portfolio type, for example ACTIVO for a REGULATORIA portfolio.
            evaluacion.TipoEvaluacion = TIPO_CALCULO.AMIS;
            evaluacion.Scope = SCOPE_EVALUACION.POLIZA;
            evaluacion.Regulatoria = tipoCartera == TIPO_CARTERA.REGULATORIA ? ESTATUS.ACTIVO : ESTATUS.INACTIVO;
            evaluacion.Ramos = ramo;
            // The caller must already have set evaluacion.CarteraId, because that value is passed
            // back in as the portfolio.
            return await ProcesaEvaluacion(evaluacion, evaluacion.CarteraId, appUserId);
        }
        #endregion

        #region Resultados
        /// <summary>
        /// The stored results of the evaluation (TB_Evaluacion.Resultados) as the views and reports
        /// read them; with resultadoDetallado, also its location rows (TB_Resultado) per line.
        /// </summary>
        public async Task<DataBaseResponse> GetEvaluacionResultados(int evaluacionId, int carteraId, bool resultadoDetallado = false)
        {
            // Both the id and the portfolio must match. Cartera is included so that Resultados can
            // read the portfolio's type and currency.
            TB_Evaluacion evaluacion = await _applicationDbContext.TB_Evaluacion.Include(i => i.Cartera).AsNoTracking().FirstOrDefaultAsync(i => i.EvaluacionId == evaluacionId && i.CarteraId == carteraId);
            if (evaluacion == null)
                return new DataBaseResponse(DataBaseState.NOT_EXIST);
            return await Resultados(evaluacion, evaluacion.Cartera.TipoCartera, resultadoDetallado);
        }

        /// <summary>
        /// The same for a quotation, whose kind of results comes from the caller.
        /// </summary>
        public async Task<DataBaseResponse> GetEvaluacionResultados(int evaluacionId, TIPO_CARTERA tipoCartera)
        {
            // The portfolio is not checked here, and the caller's tipoCartera is used in place of
            // the portfolio's own type.
            TB_Evaluacion evaluacion = await _applicationDbContext.TB_Evaluacion.Include(i => i.Cartera).AsNoTracking().FirstOrDefaultAsync(i => i.EvaluacionId == evaluacionId);
            if (evaluacion == null)
                return new DataBaseResponse(DataBaseState.NOT_EXIST);
            return await Resultados(evaluacion, tipoCartera, false);
        }

        public async Task<DataBaseResponse> GetEvaluacionResultadosEscenario(int evaluacionId, int carteraId)
        {
            // Always asks for the detailed rows, which the loss list below needs.
            DataBaseResponse response = await GetEvaluacionResultados(evaluacionId, carteraId, true);
            if (response.dataBaseState != DataBaseState.OK)
                return response;
            var resultados = (ResultadosViewModel)response.RawData;
            return new DataBaseResponse(DataBaseState.OK)
            {
                RawData = new ResultadosEscenarioViewModel
                {
                    EvaluacionId = resultados.EvaluacionId,
                    Ramo = resultados.Ramo,
                    Identificador = resultados.Identificador,
                    ResumenResultados = resultados.ResumenResultados,
                    Perdidas = (resultados.TecnicosSismo ?? new List<ItemTecnico>()).Concat(resultados.TecnicosHidro ?? new List<ItemTecnico>()).ToList(),
                    TotalIncisos = await _applicationDbContext.TB_Resultado.CountAsync(i => i.EvaluacionId == evaluacionId),
                    Mensajes = resultados.MensajesPATM,
                    MensajesAnalisis = resultados.MensajesAnalisis
                }
            };
        }

        /// <summary>
        /// The summary of the portfolio's last evaluation that has results.
        /// </summary>
        public async Task<DataBaseResponse> GetLastSimpleResultados(int carteraId)
        {
            // Only a non-null Resultados column is filtered in SQL. An empty string still gets
            // through and comes back as NOT_RESULTS from Resultados.
            TB_Evaluacion evaluacion = await _applicationDbContext.TB_Evaluacion.AsNoTracking()
                .Where(i => i.CarteraId == carteraId && i.Resultados != null).OrderByDescending(i => i.FechaFinalizacion).FirstOrDefaultAsync();
            if (evaluacion == null)
                return new DataBaseResponse(DataBaseState.NOT_RESULTS);
            DataBaseResponse response = await GetEvaluacionResultados(evaluacion.EvaluacionId, carteraId);
            // On success, only the summary part of the full view model is returned; other states
            // pass through unchanged.
            if (response.dataBaseState == DataBaseState.OK)
                response.RawData = ((ResultadosViewModel)response.RawData).ResumenResultados;
            return response;
        }

        private async Task<DataBaseResponse> Resultados(TB_Evaluacion evaluacion, TIPO_CARTERA tipoCartera, bool detallado)
        {
            // A null or empty column means the engine results were never stored, so nothing is
            // deserialized.
            if (string.IsNullOrEmpty(evaluacion.Resultados))
                return new DataBaseResponse(DataBaseState.NOT_RESULTS);
            Resultado resultado = ResultadoTools.DeserializeResultados(evaluacion.Resultados);

            // Missing dates and values get fixed fallbacks: FechaFinEvaluacion becomes
            // DateTime.MinValue, FechaCorte falls back to FechaEvaluacion, Recargo to 0 and Moneda
            // to NONE. RamoToDisplay is HIDRO only when Ramos is exactly HIDRO and SISMO for any
            // other value.
            var vista = new ResultadosViewModel
            {
                EvaluacionId = evaluacion.EvaluacionId,
                Identificador = evaluacion.Identificador,
                FechaInicioEvaluacion = evaluacion.FechaEvaluacion,
                FechaFinEvaluacion = evaluacion.FechaFinalizacion ?? DateTime.MinValue,
                FechaCorte = evaluacion.FechaCorte ?? evaluacion.FechaEvaluacion,
                Recargo = evaluacion.Recargo ?? 0,
                TipoCartera = tipoCartera,
                Moneda = evaluacion.Cartera?.Moneda ?? TIPO_MONEDA.NONE,
                Ramo = evaluacion.Ramos,
                RamoToDisplay = evaluacion.Ramos == RAMO.HIDRO ? RAMO.HIDRO : RAMO.SISMO,
                MensajesPATM = resultado.Mensajes,
                MensajesAnalisis = resultado.MensajesAnalisis,
                PeriodosSismo = resultado.SISMO?.Periodos,
                PeriodosHidro = resultado.HIDRO?.Periodos,
                PeriodosSismoFAC = resultado.FAC_SISMO?.Periodos,
                PeriodosHidroFAC = resultado.FAC_HIDRO?.Periodos,
                PeriodosSismoCP = resultado.CP_SISMO?.Periodos,
                PeriodosHidroCP = resultado.CP_HIDRO?.Periodos,
                PeriodosSismoX1 = resultado.X1_SISMO?.Periodos,
                PeriodosHidroX1 = resultado.X1_HIDRO?.Periodos,
                PeriodosSismoX2 = resultado.X2_SISMO?.Periodos,
                PeriodosHidroX2 = resultado.X2_HIDRO?.Periodos,
                ResumenResultados = new SimpleResultadosViewModel
                {
                    EvaluacionId = evaluacion.EvaluacionId,
                    Tipo_cartera = tipoCartera,
                    SISMO = Modelo(resultado.SISMO, RAMO.SISMO),
                    FAC_SISMO = Modelo(resultado.FAC_SISMO, RAMO.SISMO),
                    CP_SISMO = Modelo(resultado.CP_SISMO, RAMO.SISMO),
                    X1_SISMO = Modelo(resultado.X1_SISMO, RAMO.SISMO),
                    X2_SISMO = Modelo(resultado.X2_SISMO, RAMO.SISMO),
                    HIDRO = Modelo(resultado.HIDRO, RAMO.HIDRO),
                    FAC_HIDRO = Modelo(resultado.FAC_HIDRO, RAMO.HIDRO),
                    CP_HIDRO = Modelo(resultado.CP_HIDRO, RAMO.HIDRO),
                    X1_HIDRO = Modelo(resultado.X1_HIDRO, RAMO.HIDRO),
                    X2_HIDRO = Modelo(resultado.X2_HIDRO, RAMO.HIDRO),
                    RNV = Modelo(resultado.RNV, RAMO.RIESGOSNOVALUABLES),
                    Escenario = resultado.ESCENARIO
                }
            };
            // The per-location rows are read only on request, since each line of business is one
            // more query over TB_Resultado.
            if (detallado)
            {
                vista.TecnicosSismo = await Tecnicos(evaluacion.EvaluacionId, RAMO.SISMO);
                vista.TecnicosHidro = await Tecnicos(evaluacion.EvaluacionId, RAMO.HIDRO);
            }
            return new DataBaseResponse(DataBaseState.OK) { RawData = vista };
        }

        /// <summary>
        /// One ItemTecnico per stored row of that line of business, read untracked and in no set
        /// order.
        /// </summary>
        private Task<List<ItemTecnico>> Tecnicos(int evaluacionId, RAMO ramo) =>
            _applicationDbContext.TB_Resultado.AsNoTracking().Where(i => i.EvaluacionId == evaluacionId && i.Ramo == ramo)
                .Select(i => new ItemTecnico
                {
                    NUMREG = i.NUMREG,
                    ZAGR = i.ZAGR,
                    NUM_POLIZA = i.NUM_POLIZA,
                    Asegurable = i.Asegurable,
                    Asegurada = i.Asegurada,
                    Retenida = i.Retenida,
                    PR_T = i.PR_T,
                    PR_R = i.PR_R,
                    PR_T_AM = i.PR_T_AM,
                    PR_R_AM = i.PR_R_AM,
                    PR_T_DEV = i.PR_T_DEV,
                    PR_R_DEV = i.PR_R_DEV,
                    PR_T_NODEV = i.PR_T_NODEV,
                    PR_R_NODEV = i.PR_R_NODEV,
                    PMAX_T = i.PMAX_T,
                    PMAX_R = i.PMAX_R,
                    GroundUp = i.GroundUp
                }).ToListAsync();

        /// <summary>
        /// A section the engine did not produce stays null in the summary instead of becoming a
        /// zero-filled model. TotalIncisosEvaluados is taken from RNVRecords only for
        /// RIESGOSNOVALUABLES and is 0 for every other line.
        /// </summary>
        private static ResultadoModel Modelo(ResultadoEvaluacion r, RAMO ramo) => r == null ? null : new ResultadoModel
        {
            Ramo = ramo,
            zonaAgrupacion = r.ZonaAgrupacion,
            ValorAsegurable = r.ValorAsegurable,
            ValorAsegurado = r.ValorAsegurado,
            ValorRetenido = r.ValorRetenido,
            DevengadoTotal = r.Devengado_Total,
            DevengadoRetenido = r.Devengado_Retenido,
            DevengadoGrounUp = r.Devengado_GroundUp,
            NoDevengadoTotal = r.NoDevengado_Total,
            NoDevengadoRetenido = r.NoDevengado_Retenido,
            NoDevengadoGrounUp = r.NoDevengado_GroundUp,
            Reservas = r.Reservas,
            PrimaTotal = r.Prima_Total,
            PrimaRetenida = r.Prima_Retenida,
            PrimaGrounUp = r.Prima_GroundUp,
            PMLTotal = r.PML_Total,
            PMLRetenido = r.PML_Retenido,
            PMLGroundUp = r.PML_GroundUp,
            SPTotal = r.SP_Total,
            SPRetenido = r.SP_Retenido,
            SPGroundUp = r.SP_GroundUp,
            CTT = r.CuotaTecnicaTotal,
            CTR = r.CuotaTecRetenida,
            CTT_Real = r.CuotaTecnicaTotal_Real,
            CTR_Real = r.CuotaTecRetenida_Real,
            TotalIncisosEvaluados = ramo == RAMO.RIESGOSNOVALUABLES ? r.RNVRecords : 0,
            Version = r.Version
        };
        #endregion
    }
}
