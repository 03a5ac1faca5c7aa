using NorroRo.Common;
using NorroRo.Core.Services;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;

namespace NorroRo.Web
{
    /// <summary>
    /// Takes the engine runs of the evaluations on, every QUEUE_INTERVAL seconds (setting): each
    /// TB_Queue row whose engine process has ended goes to its next step. A run of the evaluation
    /// core (RCORE) goes CALCULO (load) -> INTEGRACION (chunks) -> ANALISIS (join); when the join
    /// has ended, or the single process of a PATM engine run, the run's results are read and stored,
    /// its engine copy given back, its row removed and its notice left for the hub's
    /// CheckNotification.
    /// </summary>
    public class QueueWorker : BackgroundService
    {
        private static readonly List<TIPO_QUEUE> Pasos = new List<TIPO_QUEUE> { TIPO_QUEUE.CALCULO, TIPO_QUEUE.INTEGRACION, TIPO_QUEUE.ANALISIS };

        private readonly IServiceScopeFactory ambitos;
        private readonly IConfiguration configuration;
        private readonly ILogger<QueueWorker> logger;

        public QueueWorker(IServiceScopeFactory ambitos, IConfiguration configuration, ILogger<QueueWorker> logger)
        {
            this.ambitos = ambitos;
            this.configuration = configuration;
            this.logger = logger;
        }

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            while (!stoppingToken.IsCancellationRequested)
            {
                try
                {
                    List<TB_Queue> cola;
                    using (IServiceScope ambito = ambitos.CreateScope())
                        cola = await new QueueService(logger, ambito.ServiceProvider.GetRequiredService<ApplicationDbContext>()).GetProcesosQueue(Pasos);
                    foreach (TB_Queue queue in cola)
                    {
                        using IServiceScope ambito = ambitos.CreateScope();
                        var contexto = ambito.ServiceProvider.GetRequiredService<ApplicationDbContext>();
                        var queueService = new QueueService(logger, contexto);
                        if (!queueService.ProcessExists(queue.ProcesoPID))
                            await Avanza(queue, queueService, contexto);
                    }
                }
                catch (Exception ex)
                {
                    logger.LogError(ex, "QueueWorker");
                }
                await Task.Delay(TimeSpan.FromSeconds(configuration.GetValue("QUEUE_INTERVAL", 10)), stoppingToken);
            }
        }

        private async Task Avanza(TB_Queue queue, QueueService queueService, ApplicationDbContext contexto)
        {
            EvaluacionService evaluacionService = queue.Core == CORE_EVALUACION.RCORE
                ? new EvaluacionRCoreService(configuration, logger, contexto)
                : new EvaluacionService(configuration, logger, contexto);
            var resultadoService = new ResultadoService(configuration, logger, contexto);
            switch (queue.Tipo)
            {
                case TIPO_QUEUE.CALCULO when queue.Core == CORE_EVALUACION.RCORE:
                    await evaluacionService.EjecutaCalculoRCore(queue);
                    return;
                case TIPO_QUEUE.INTEGRACION:
                    await evaluacionService.EjecutaIntegracionRCore(queue);
                    return;
                case TIPO_QUEUE.ANALISIS:
                    // The analysis of the run where the engine left its files (ResultadoService
                    // routes an ANALISIS row to it), then the run's results.
                    if (await evaluacionService.ExistenArchivosAnalisis(queue))
                        await resultadoService.ProcesaResultados(queue, evaluacionService);
                    if ((await evaluacionService.GetEvaluacionWithCartera(queue.ReferenceId)).RawData is TB_Evaluacion evaluada)
                        await resultadoService.ProcesaResultados(queue, evaluada);
                    break;
                default:
                    // The single process of a PATM engine run: its results.
                    await resultadoService.ProcesaResultados(queue, evaluacionService);
                    break;
            }

            evaluacionService.LiberaPATM(queue.PATM);
            await queueService.DeleteQueue(queue);

            if ((await evaluacionService.GetEvaluacion(queue.ReferenceId)).RawData is TB_Evaluacion evaluacion)
                await new NotificacionService(logger, contexto).SetNotificacion(new TB_Notificacion
                {
                    FechaCreacion = DateTime.Now,
                    Mensaje = $"Evaluación {evaluacion.Identificador} finalizada: {evaluacion.Estatus}.",
                    IdReferencia = evaluacion.EvaluacionId,
                    CarteraId = evaluacion.CarteraId,
                    TipoNotificacion = evaluacion.Estatus == ESTATUS_EVALUACION.ERROR ? TIPO_NOTIFICATION.ERROR : TIPO_NOTIFICATION.EVENTO_CALCULO_FINALIZADO,
                });
        }
    }
}
