using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using NorroRo.Calculo;
using NorroRo.Common;
using NorroRo.Common.Exceptions;
using NorroRo.Common.ViewsModels;
using NorroRo.Core.SQLite;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using NorroRo.Locale;
using WELTEZO.WebAuth.Models.Entities;

namespace NorroRo.Core.Services
{
    /// <summary>
    /// Evaluations run by the evaluation core (R_Core, and SistemaR for the regulatory flood
    /// runs), whose input portfolios are SQLite files (the engines load SQLite or Access), driven
    /// by a settings file in three steps: L loads the portfolio (started here), LC
    /// computes each chunk (EjecutaCalculoRCore) and LS puts the chunks together
    /// (EjecutaIntegracionRCore); the queue row moves from CALCULO to INTEGRACION to ANALISIS.
    /// </summary>
    public class EvaluacionRCoreService : EvaluacionService
    {
        public EvaluacionRCoreService(IConfiguration configuration, ILogger logger, ApplicationDbContext applicationDbContext) : base(configuration, logger, applicationDbContext)
        {
        }

        protected override Task<GenericResponse> EjecutaEvaluacionSISMOV2(TB_Evaluacion evaluacion, TB_Cartera cartera, AppUser user, EvaluacionViewModel evaluacionViewModel) =>
            EjecutaRCore(evaluacion, cartera, user, RAMO.SISMO, ConfiguraRutasRegulatorio(user, RAMO.SISMO));

        protected override Task<GenericResponse> EjecutaEvaluacionHIDROV2(TB_Evaluacion evaluacion, TB_Cartera cartera, AppUser user, EvaluacionViewModel evaluacionViewModel) =>
            EjecutaRCore(evaluacion, cartera, user, RAMO.HIDRO, ConfiguraRutasRegulatorio(user, RAMO.HIDRO));

        protected override Task<GenericResponse> EjecutaEvaluacionActualizadaV2(TB_Evaluacion evaluacion, TB_Cartera cartera, AppUser user, EvaluacionViewModel evaluacionViewModel) =>
            EjecutaRCore(evaluacion, cartera, user, evaluacion.Ramos, ConfiguraRutas(user));

        /// <summary>
        /// Writes the portfolio's input, takes an engine copy, writes the settings file and starts
        /// the load step; the run is queued as CALCULO and the evaluation set EVALUANDO.
        /// </summary>
        private async Task<GenericResponse> EjecutaRCore(TB_Evaluacion evaluacion, TB_Cartera cartera, AppUser user, RAMO ramo, RutasPATM rutas)
        {
            PATM patm = null;
            try
            {
                SQLiteService sqliteService = new SQLiteService(_logger, _applicationDbContext);
                RAMO ramoArchivos = cartera.TipoCartera == TIPO_CARTERA.REGULATORIA ? ramo : RAMO.NA;
                ArchivosProceso archivos;
                if (evaluacion.Scope == SCOPE_EVALUACION.POLIZA)
                    archivos = await sqliteService.WritePoliza(cartera.TipoCartera, evaluacion.Polizas, rutas.User, ramoArchivos);
                else if (ramoArchivos == RAMO.NA)
                    archivos = await sqliteService.WriteCartera(cartera, rutas.User, false);
                else
                    archivos = await sqliteService.WriteCartera(cartera, rutas.User, ramoArchivos);

                rutas.FechaCorte = (evaluacion.FechaCorte ?? DateTime.Now).ToString("yyyy-MM-dd");
                rutas.ResultadosRegulatorios = evaluacion.Regulatoria == ESTATUS.ACTIVO;
                rutas.Tr = evaluacion.Periodos?.Select(i => i.Anio).ToArray();

                patm = new PATM(_logger, archivos, rutas);
                patm.configCalculo = new ConfigFactory().GetConfigCalculo(CORE_EVALUACION.RCORE, ramo, cartera.TipoCartera, evaluacion.TipoEvaluacion, rutas, archivos, TIPO_PROCESO.L, 1);
                rutas.WorkingPATM = patm.BlockPATM();
                if (rutas.WorkingPATM == null)
                    return new GenericResponse(false, "PATM no encontrado para la evaluación.");
                patm.configCalculo.WorkingDirectory = rutas.WorkingPATM;
                patm.RebootCarpetaResultados();
                int pid = patm.Calcula();
                if (pid == 0)
                {
                    patm.UnblockPATM(rutas.WorkingPATM);
                    return new GenericResponse(false, CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO"));
                }

                if (await queueService.SetQueue(new TB_Queue
                {
                    AppUserId = user.Id,
                    CarteraId = cartera.CarteraId,
                    FechaInicio = DateTime.Now,
                    PATM = rutas.WorkingPATM,
                    ProcesoPID = pid,
                    ReferenceId = evaluacion.EvaluacionId,
                    Tipo = TIPO_QUEUE.CALCULO,
                    Ramo = ramo,
                    TipoCartera = cartera.TipoCartera,
                    Core = CORE_EVALUACION.RCORE
                }))
                {
                    evaluacion.AppUserId = user.Id;
                    evaluacion.Estatus = ESTATUS_EVALUACION.EVALUANDO;
                    await UpdateEvaluacion(evaluacion);
                    return new GenericResponse(true, "Cálculo Ejecutandose.");
                }
                return new GenericResponse(false, CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO"));
            }
            catch (Exception ex)
            {
                if (patm != null && !string.IsNullOrEmpty(rutas.WorkingPATM))
                    patm.UnblockPATM(rutas.WorkingPATM);
                if (ex is SQLiteServicePolizaException || ex is SQLiteServiceCarteraException)
                    return new GenericResponse(false, ex.Message);
                _logger.LogError(ex, "Error al evaluar.");
                return new GenericResponse(false, "Ha ocurrido un error desconocido. Por favor, contacte a WELTEZO.");
            }
        }

        /// <summary>
        /// After the load step: one LC process per chunk of the run's settings file, each with its
        /// own copy of the file (config_&lt;chunk&gt;.json); their ids are kept beside it
        /// (chunks.pid) and the queue row goes to INTEGRACION with the last chunk's process.
        /// </summary>
        public override async Task<GenericResponse> EjecutaCalculoRCore(TB_Queue queue)
        {
            IConfigCalculoRCore config = ConfigDeCola(queue);
            var pids = new List<int>();
            for (int chunk = 1; chunk <= config.configRCore.pTot; chunk++)
            {
                config.WriteProcess(string.Format(Rutas(queue).FileConfig, "_" + chunk), TIPO_PROCESO.LC, chunk);
                int pid = Inicia(config);
                if (pid == 0)
                    return new GenericResponse(false, CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO"));
                pids.Add(pid);
            }
            File.WriteAllLines(ArchivoChunks(queue), pids.Select(i => i.ToString()));
            return await Avanza(queue, TIPO_QUEUE.INTEGRACION, pids.Last());
        }

        /// <summary>
        /// After the chunks: the LS process that joins them; the queue row goes to ANALISIS, the
        /// step that reads the results. While a chunk still runs (they end in any order), the row
        /// stays at INTEGRACION with that chunk's process.
        /// </summary>
        public override async Task<GenericResponse> EjecutaIntegracionRCore(TB_Queue queue)
        {
            string chunks = ArchivoChunks(queue);
            int enCurso = File.Exists(chunks) ? File.ReadAllLines(chunks).Select(int.Parse).FirstOrDefault(queueService.ProcessExists) : 0;
            if (enCurso != 0)
                return await Avanza(queue, TIPO_QUEUE.INTEGRACION, enCurso);

            IConfigCalculoRCore config = ConfigDeCola(queue);
            config.WriteProcess(config.Path_Json_Config, TIPO_PROCESO.LS, 1);
            int pid = Inicia(config);
            if (pid == 0)
                return new GenericResponse(false, CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO"));
            return await Avanza(queue, TIPO_QUEUE.ANALISIS, pid);
        }

        private RutasPATM Rutas(TB_Queue queue)
        {
            string dir = Path.Combine(configuration["TMP_SISTEMA"], queue.AppUserId.ToString());
            if (queue.TipoCartera == TIPO_CARTERA.REGULATORIA)
                dir = Path.Combine(dir, queue.Ramo.ToString());
            return new RutasPATM { User = dir, FileConfig = Path.Combine(dir, Constants.File_Config) };
        }

        private string ArchivoChunks(TB_Queue queue) => Path.Combine(Rutas(queue).User, "chunks.pid");

        /// <summary>
        /// The settings the load step wrote (config_1.json), for the engine the run started.
        /// </summary>
        private IConfigCalculoRCore ConfigDeCola(TB_Queue queue)
        {
            IConfigCalculoRCore config = queue.TipoCartera == TIPO_CARTERA.REGULATORIA && queue.Ramo == RAMO.HIDRO
                ? new ConfigCalculoRCore_RHMEX { FileName = "SistemaR.exe" }
                : new ConfigCalculoRCore { FileName = "R_Core.exe" };
            config.Path_Json_Config = string.Format(Rutas(queue).FileConfig, "_1");
            config.WorkingDirectory = queue.PATM;
            config.LoadJsonFile();
            return config;
        }

        private int Inicia(IConfigCalculoRCore config)
        {
            try
            {
                using var proceso = System.Diagnostics.Process.Start(config.InformacionSistema());
                return proceso?.Id ?? 0;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "EvaluacionRCoreService");
                return 0;
            }
        }

        private async Task<GenericResponse> Avanza(TB_Queue queue, TIPO_QUEUE tipo, int pid)
        {
            queue.Tipo = tipo;
            queue.ProcesoPID = pid;
            queue.FechaUpdate = DateTime.Now;
            _applicationDbContext.TB_Queue.Update(queue);
            await _applicationDbContext.SaveChangesAsync();
            return new GenericResponse(true, "Cálculo Ejecutandose.");
        }
    }
}
