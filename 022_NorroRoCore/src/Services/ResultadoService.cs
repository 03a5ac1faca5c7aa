/*
 * Turns the output files of a finished calculation into stored results. It reads them from a
 * per-user folder under the TMP_SISTEMA setting and writes a serialized Resultado onto a
 * TB_Evaluacion. It also builds an archive in a Store folder named by the MD5 of the evaluation id
 * and sets a final status. A queue item goes to an analysis pass or a results pass, and each
 * branch picks a reader by evaluation type, core engine and configuration. The shared resultado
 * field is passed through the reader by ref. The evaluacion field must be set before
 * InsertaResultado, which writes TB_Resultado rows in transactional batches of 50,000 once
 * TotalIncisos has set the count.
 */
using EFCore.BulkExtensions;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Storage;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using NorroRo.Calculo;
using NorroRo.Calculo.Resultados;
using NorroRo.Calculo.Resultados.Plus;
using NorroRo.Calculo.Resultados.R_Core;
using NorroRo.Calculo.Resultados.Regulatorio;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.Resultados;
using NorroRo.Config;
using NorroRo.Config.Configs;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using NorroRo.PDF;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;
using NorroRo.Locale;
using RH_Mex.Utils;

namespace NorroRo.Core.Services
{
    /// <summary>
    /// Keeps per-evaluation state in fields: the accumulated resultado, the current evaluacion and
    /// the batch counters for TB_Resultado inserts. One instance should therefore process one
    /// evaluation at a time. The processing methods pass the instance itself to readers as the
    /// IResultados sink.
    /// </summary>
    public class ResultadoService : BaseService, IResultados
    {
        private readonly IConfiguration configuration;
        private readonly ILogger _logger;
        /// <summary>
        /// Accumulates notifications, messages and results across reader calls passed by ref.
        /// Branches reload it from evaluacion.Resultados when that column is not null, so earlier
        /// stored results carry forward. Otherwise it keeps whatever this instance already holds.
        /// </summary>
        private Resultado resultado;

        public ResultadoService(IConfiguration configuration, ILogger logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            this.configuration = configuration;
            this._logger = logger;
            resultado = new Resultado();
        }

        /// <summary>
        /// Presets the evaluacion field so InsertaResultado can attach rows to this evaluation
        /// without going through a processing method first.
        /// </summary>
        public ResultadoService(TB_Evaluacion evaluacion, IConfiguration configuration, ILogger logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            this.evaluacion = evaluacion;
            this.configuration = configuration;
            this._logger = logger;
            resultado = new Resultado();
        }

        /// <summary>
        /// Leaves configuration, _logger and resultado null. On such an instance only members that
        /// need just the database context and ConfigManager, such as DeleteResultados, can run.
        /// </summary>
        public ResultadoService(ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
        }

        public async Task ProcesaResultados(TB_Queue queue, EvaluacionService evaluacionService)
        {
            // Loads the evaluation named by queue.ReferenceId together with its Cartera. If the
            // response state is not OK, nothing else happens and the evaluation status is left
            // untouched.
            DataBaseResponse response = await evaluacionService.GetEvaluacionWithCartera(queue.ReferenceId);
            if (response.dataBaseState == DataBaseState.OK)
            {
                evaluacion = response.RawData as TB_Evaluacion;
                // Only ANALISIS queue items take the analysis pass. Every other queue type goes to
                // the results overload that takes the loaded evaluation.
                if (queue.Tipo == TIPO_QUEUE.ANALISIS)
                    await ProcesaAnalisis(queue, evaluacion);
                else
                    await ProcesaResultados(queue, evaluacion);
            }
        }

        /// <summary>
        /// Handles the analysis phase only. Each branch ends in ANALIZADO, or in Error
        /// when the results folder is missing. Any exception marks the evaluation ERROR.
        /// </summary>
        public async Task ProcesaAnalisis(TB_Queue queue, TB_Evaluacion evaluacion)
        {
            try
            {
                this.evaluacion = evaluacion;
                // The Store folder is TMP_SISTEMA/Store/<MD5 of the decimal id text>.
                // GetPathResultados, GetPathResultadosAnalisis and both archive methods build the
                // same path, so a change here has to be made in all of them.
                string hash = HashHelper.CreateMD5(evaluacion.EvaluacionId.ToString());
                string path_store = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, "Store", hash);

                #region Analisis de Riesgo
                // ACTUALIZADA, CUMULOS and RNV all read one folder per user,
                // TMP_SISTEMA/<AppUserId>/Resultados, with no ramo level in the path.
                if (evaluacion.TipoEvaluacion == TIPO_CALCULO.ACTUALIZADA || evaluacion.TipoEvaluacion == TIPO_CALCULO.CUMULOS || evaluacion.TipoEvaluacion == TIPO_CALCULO.RNV)
                {
                    string path_resultados = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, queue.AppUserId.ToString(), "Resultados");

                    // A missing folder ends the pass with ERROR and the current time as finish
                    // date, before any reader or archive step runs.
                    if (!Directory.Exists(path_resultados))
                    {
                        evaluacion.Estatus = ESTATUS_EVALUACION.ERROR;
                        evaluacion.FechaFinalizacion = DateTime.Now;
                        _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                        await _applicationDbContext.SaveChangesAsync();
                        return;
                    }

                    #region Sismo - Hidro
                    Calculo.Resultados.ResultadosBase resultados = null;

                    if (evaluacion.Resultados != null)
                        resultado = ResultadoTools.DeserializeResultados(evaluacion.Resultados);

                    // RCORE selects ResultadosCore. Any other core value selects the Plus reader.
                    if (queue.Core == CORE_EVALUACION.RCORE)
                        resultados = new Calculo.Resultados.R_Core.ResultadosCore(_logger);
                    else
                        resultados = new NorroRo.Calculo.Resultados.Plus.Resultados(_logger);

                    resultados.DirResultados = path_resultados;
                    // The file set returned here is what Notificaciones and Advertencias_Errores
                    // read. PathStoreResults is set on it afterwards so readers know the Store
                    // folder.
                    var archivos_resultados = resultados.ValidaArchivosAnalisis();
                    archivos_resultados.PathStoreResults = path_store;

                    //Conservar los resultados del Sismo/Hidro
                    var tmp_mensajes = resultado.Mensajes?.GetRange(0, resultado.Mensajes.Count);

                    //Cargar mensajes de resultadados - Analisis
                    resultados.Notificaciones(archivos_resultados, ref resultado);
                    resultados.Advertencias_Errores(archivos_resultados, ref resultado);
                    // Here the binaries step runs before the message swap. In the REGULATORIA
                    // Sismo branch the swap comes first; both orders leave the same serialized
                    // result.
                    resultados.DeleteBinariesRCore();

                    //Actualiza resultados en la evaluacion
                    resultado.MensajesAnalisis = resultado.Mensajes;
                    resultado.Mensajes = tmp_mensajes;
                    // Serialization happens before archiving. ProcesaArchivosAnalisis logs and
                    // swallows its own errors, so a failed archive still ends in ANALIZADO.
                    evaluacion.Resultados = ResultadoTools.SerializeResultados(resultado);
                    ProcesaArchivosAnalisis(evaluacion, path_resultados);

                    evaluacion.Estatus = ESTATUS_EVALUACION.ANALIZADO;
                    // The finish date is taken from the reader, not from the clock, unlike the
                    // missing-folder path above.
                    evaluacion.FechaFinalizacion = resultados.FechaFinalizacion;
                    _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                    await _applicationDbContext.SaveChangesAsync();

                    path_resultados = null;
                    resultados = null;
                    archivos_resultados = null;
                    tmp_mensajes = null;
                    #endregion
                }
                #endregion

                #region Cartera Masiva
                else if (evaluacion.TipoEvaluacion == TIPO_CALCULO.REGULATORIA)
                {
                    // Regulatory output sits one level deeper, under the queue's ramo name. For
                    // example, AppUserId 7 with ramo HIDRO gives TMP_SISTEMA/7/HIDRO/Resultados.
                    string path_resultados = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, queue.AppUserId.ToString(), queue.Ramo.ToString(), "Resultados");
                    string path_resultados2 = null;
                    #region Select Resultados
                    // With both ramos, earthquake output is read from the Sismo folder and flood
                    // output from the HIDRO folder, whatever ramo the queue names.
                    // path_resultados2 stays null for a single ramo, and the archive steps use
                    // that to pick the flat layout.
                    if (evaluacion.Ramos == RAMO.AMBOS)
                    {
                        path_resultados = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, queue.AppUserId.ToString(), RAMO.SISMO.ToString(), "Resultados");
                        path_resultados2 = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, queue.AppUserId.ToString(), RAMO.HIDRO.ToString(), "Resultados");
                    }
                    else
                    {
                        //No hace falta ningun caso solo los 2.
                    }
                    #endregion
                    // Only path_resultados is checked. With AMBOS, the presence of the HIDRO
                    // folder is checked only by the archive step, which skips a missing folder.
                    // This path sets ERROR without a finish date.
                    if (!Directory.Exists(path_resultados))
                    {
                        evaluacion.Estatus = ESTATUS_EVALUACION.ERROR;
                        _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                        await _applicationDbContext.SaveChangesAsync();
                        return;
                    }

                    // A queue ramo of SISMO or AMBOS runs only the Sismo reader in this pass. The
                    // Hidro analysis runs only for a queue item whose ramo is neither of those.
                    if (queue.Ramo == RAMO.SISMO || queue.Ramo == RAMO.AMBOS)
                    {
                        #region Sismo
                        Calculo.Resultados.ResultadosBase resultados = null;

                        if (evaluacion.Resultados != null)
                            resultado = ResultadoTools.DeserializeResultados(evaluacion.Resultados);

                        // RCORE selects ResultadosCore. Other cores select the regulatory Sismo
                        // reader.
                        if (queue.Core == CORE_EVALUACION.RCORE)
                            resultados = new Calculo.Resultados.R_Core.ResultadosCore(_logger);
                        else
                            resultados = new NorroRo.Calculo.Resultados.Regulatorio.ResultadosSismo(_logger);

                        resultados.DirResultados = path_resultados;
                        var archivos_resultados = resultados.ValidaArchivosAnalisis();
                        archivos_resultados.PathStoreResults = path_store;

                        //Conservar los resultados del Sismo/Hidro
                        var tmp_mensajes = resultado.Mensajes == null ? null : resultado.Mensajes.GetRange(0, resultado.Mensajes.Count);
                        resultados.Notificaciones(archivos_resultados, ref resultado);
                        resultados.Advertencias_Errores(archivos_resultados, ref resultado);
                        resultado.MensajesAnalisis = resultado.Mensajes;
                        resultado.Mensajes = tmp_mensajes;
                        resultados.DeleteBinariesRCore();
                        //Actualiza resultados en la evaluacion
                        evaluacion.Resultados = ResultadoTools.SerializeResultados(resultado);

                        // Passing path_resultados2 makes the archive hold two top-level folders
                        // for AMBOS. Otherwise it holds the flat file list of the single folder.
                        ProcesaArchivosAnalisis(evaluacion, path_resultados, path_resultados2);
                        evaluacion.Estatus = ESTATUS_EVALUACION.ANALIZADO;
                        evaluacion.FechaFinalizacion = resultados.FechaFinalizacion;
                        _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                        await _applicationDbContext.SaveChangesAsync();

                        resultados = null;
                        archivos_resultados = null;
                        tmp_mensajes = null;
                        #endregion
                    }
                    else
                    {
                        #region Hidro
                        // Reloads from evaluacion.Resultados so the Hidro pass continues from what
                        // is already stored for the evaluation.
                        if (evaluacion.Resultados != null)
                            resultado = ResultadoTools.DeserializeResultados(evaluacion.Resultados);

                        Calculo.Resultados.ResultadosBase resultados_hidro = null;
                        // RCORE selects ResultadosCore_RHMEX. Other cores select the regulatory
                        // Hidro reader.
                        if (queue.Core == CORE_EVALUACION.RCORE)
                            resultados_hidro = new Calculo.Resultados.R_Core.ResultadosCore_RHMEX(_logger);
                        else
                            resultados_hidro = new Calculo.Resultados.Regulatorio.ResultadosHidro(_logger);

                        // With AMBOS the HIDRO folder comes from path_resultados2. Otherwise
                        // path_resultados already ends in the queue's ramo.
                        if (evaluacion.Ramos == RAMO.AMBOS)
                            resultados_hidro.DirResultados = path_resultados2;
                        else
                            resultados_hidro.DirResultados = path_resultados;

                        var archivos_resultados_hidro = resultados_hidro.ValidaArchivosAnalisis();
                        // A null message list becomes an empty list here. After this pass,
                        // Mensajes is therefore never null on this path.
                        var tmp_mensajes_hidro = resultado.Mensajes == null ? new List<MensajePATM>() : resultado.Mensajes.GetRange(0, resultado.Mensajes.Count);
                        resultado.Mensajes = null; //Dejar en null para que solo se cargen los mensajes de resultados no de otro analisis.
                        // This reader fills messages through RecuperaAnalisis instead of the
                        // Notificaciones and Advertencias_Errores pair used for Sismo.
                        resultados_hidro.RecuperaAnalisis(archivos_resultados_hidro, ref resultado);
                        resultado.MensajesAnalisis = resultado.Mensajes;
                        resultado.Mensajes = tmp_mensajes_hidro;
                        resultados_hidro.DeleteBinariesRCore();
                        evaluacion.Resultados = ResultadoTools.SerializeResultados(resultado);

                        ProcesaArchivosAnalisis(evaluacion, path_resultados, path_resultados2);
                        // With AMBOS, the new Resultados are saved but status and finish date are
                        // left as they are, so ANALIZADO comes from the Sismo queue item. A single
                        // HIDRO ramo sets ANALIZADO here.
                        if (evaluacion.Ramos == RAMO.AMBOS)
                        {
                            _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                            await _applicationDbContext.SaveChangesAsync();
                        }
                        else
                        { evaluacion.Estatus = ESTATUS_EVALUACION.ANALIZADO;
                            evaluacion.FechaFinalizacion = resultados_hidro.FechaFinalizacion;
                            _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                            await _applicationDbContext.SaveChangesAsync();
                        }

                        resultados_hidro = null;
                        archivos_resultados_hidro = null;
                        tmp_mensajes_hidro = null;
                        #endregion
                    }

                    path_resultados = null; path_resultados2 = null;
                }
                #endregion
            }
            catch (Exception ex)
            {
                // Any exception in either evaluation type is logged and marks the evaluation
                // ERROR. If this save throws in turn, that exception leaves the method.
                _logger.LogError(ex, "ProcesaAnalisis");
                evaluacion.Estatus = ESTATUS_EVALUACION.ERROR;
                _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                await _applicationDbContext.SaveChangesAsync();
            }
        }

        /// <summary>
        /// Handles the final results phase and sets EVALUADO on success. This overload takes the
        /// evaluation directly; the one above loads it by queue.ReferenceId.
        /// </summary>
        public async Task ProcesaResultados(TB_Queue queue, TB_Evaluacion evaluacion)
        {
            try
            {
                // Sets the field as well as using the parameter, because
                // EvaluacionPorcentajeRetencion and InsertaResultado read the field.
                this.evaluacion = evaluacion;
                string hash = HashHelper.CreateMD5(evaluacion.EvaluacionId.ToString());
                string path_store = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, "Store", hash);

                #region Cartera - Cumulos
                // RNV is handled in its own branch further down in this pass, unlike in the
                // analysis pass where it shares this one.
                if (evaluacion.TipoEvaluacion == TIPO_CALCULO.ACTUALIZADA || evaluacion.TipoEvaluacion == TIPO_CALCULO.CUMULOS)
                {
                    string path_resultados = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, queue.AppUserId.ToString(), "Resultados");

                    //Eliminar resultado- Solo cuando se va a reprocesar
                    await DeleteResultados(evaluacion.EvaluacionId);
                    if (!Directory.Exists(path_resultados))
                    {
                        evaluacion.Estatus = ESTATUS_EVALUACION.ERROR;
                        evaluacion.FechaFinalizacion = DateTime.Now;
                        _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                        await _applicationDbContext.SaveChangesAsync();
                        return;
                    }

                    #region Sismo - Hidro
                    Calculo.Resultados.ResultadosBase resultados = null;

                    // In this pass the ARCHIVOS_REGULATORIOS flag also matters. ResultadosCore is
                    // used only for RCORE with the flag off, and the Plus reader is used in every
                    // other case.
                    if (queue.Core == CORE_EVALUACION.RCORE && !ConfigManager.GetConfig().ARCHIVOS_REGULATORIOS)
                        resultados = new Calculo.Resultados.R_Core.ResultadosCore(_logger);
                    else
                        resultados = new Calculo.Resultados.Plus.Resultados(_logger);

                    resultados.DirResultados = path_resultados;

                    // Starts with the warnings-and-errors file set for the message steps. The
                    // non-retention branch replaces it with the result file set.
                    var archivos_resultados = resultados.ValidaArchivosAdvertenciasErrores();
                    // This branch does not reload evaluacion.Resultados first, so messages go into
                    // the instance's current resultado.
                    resultados.Notificaciones(archivos_resultados, ref resultado);
                    resultados.Advertencias_Errores(archivos_resultados, ref resultado);
                    //Agregar notificaciones - Notificaciones
                    resultados.Notificaciones_Advertencias_Errores(ref resultado);

                    //Confirmar que la evaluacion tiene habilitado el porcentaje de retencion
                    bool pctRet = await EvaluacionPorcentajeRetencion();

                    // The retention path calls neither ProcesaArchivos nor ZonasToGeoJSON, so the
                    // Store folder is not rebuilt here. This service is also not handed to any
                    // reader on this path.
                    if (pctRet)
                    {
                        //Cargar archivos y sumar resultados
                        ProcesaResultadosPorcentajeRetencion(resultados, evaluacion, path_store);
                        evaluacion.Resultados = ResultadoTools.SerializeResultados(resultado);
                    }
                    else
                    {
                        //SISMO - CUMULOS
                        if (evaluacion.TipoEvaluacion == TIPO_CALCULO.CUMULOS)
                            archivos_resultados = resultados.ValidaArchivosResultadosCumulos(evaluacion.Ramos, "");
                        else
                            archivos_resultados = resultados.ValidaArchivosResultados(evaluacion.Ramos);

                        archivos_resultados.PathStoreResults = path_store;

                        // ACTUALIZADA recovers per-ramo results. CUMULOS recovers accumulations
                        // and also passes the evaluation's Regulatoria flag.
                        if (evaluacion.TipoEvaluacion == TIPO_CALCULO.ACTUALIZADA)
                            resultados.RecuperaResultados(archivos_resultados, ref resultado, evaluacion.Ramos);

                        if (evaluacion.TipoEvaluacion == TIPO_CALCULO.CUMULOS)
                            resultados.RecuperaCumulos(archivos_resultados, ref resultado, evaluacion.Ramos, evaluacion.Regulatoria);

                        // Technical rates are skipped for CUMULOS. For other types this service is
                        // passed in, and its TotalIncisos and InsertaResultado write TB_Resultado
                        // rows in batches.
                        if (!(evaluacion.TipoEvaluacion == TIPO_CALCULO.CUMULOS))
                            resultados.ResultadosTarifasTecnicas(archivos_resultados, this);
                        resultados.ResultadosZonasAgrupacion(archivos_resultados, ref resultado);
                        resultados.DeleteBinariesRCore();
                        //Actualiza resultados en la evaluacion
                        evaluacion.Resultados = ResultadoTools.SerializeResultados(resultado);

                        // ProcesaArchivos deletes and recreates the Store folder. ZonasToGeoJSON
                        // runs after it, so anything it writes there survives; moving it earlier
                        // would lose that output.
                        ProcesaArchivos(evaluacion, path_resultados);
                        resultados.ZonasToGeoJSON(archivos_resultados, evaluacion.Ramos);
                    }

                    // Both branches reach EVALUADO. The finish date comes from the reader.
                    evaluacion.Estatus = ESTATUS_EVALUACION.EVALUADO;
                    // The finish date comes from the reader used in whichever branch ran.
                    evaluacion.FechaFinalizacion = resultados.FechaFinalizacion;
                    _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                    await _applicationDbContext.SaveChangesAsync();
                    path_resultados = null;
                    resultados = null;
                    archivos_resultados = null;
                    #endregion
                }
                #endregion

                #region Cartera Masiva - Sismo-Hidro
                else if (evaluacion.TipoEvaluacion == TIPO_CALCULO.REGULATORIA)
                {
                    // Same folder layout as the analysis pass: the queue's ramo by default, and
                    // fixed SISMO and HIDRO folders when the evaluation covers both.
                    string path_resultados = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, queue.AppUserId.ToString(), queue.Ramo.ToString(), "Resultados");
                    string path_resultados2 = null;
                    #region Select Resultados
                    if (evaluacion.Ramos == RAMO.AMBOS)
                    {
                        path_resultados = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, queue.AppUserId.ToString(), RAMO.SISMO.ToString(), "Resultados");
                        path_resultados2 = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, queue.AppUserId.ToString(), RAMO.HIDRO.ToString(), "Resultados");
                    }
                    else
                    {
                        //No hace falta ningun caso solo los 2.
                    }
                    #endregion
                    //Eliminar resultado- Solo cuando se va a reprocesar
                    await DeleteResultados(evaluacion.EvaluacionId, queue.Ramo);
                    // Stricter than the other branches: an existing but empty folder also ends in
                    // ERROR.
                    if (!Directory.Exists(path_resultados) || !Directory.EnumerateFileSystemEntries(path_resultados).Any())
                    {
                        evaluacion.Estatus = ESTATUS_EVALUACION.ERROR;
                        _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                        await _applicationDbContext.SaveChangesAsync();
                        return;
                    }

                    // Unlike the analysis pass, Sismo and Hidro are two independent checks. A
                    // queue ramo of AMBOS runs both blocks in one call, Sismo first.
                    if (queue.Ramo == RAMO.SISMO || queue.Ramo == RAMO.AMBOS)
                    {
                        #region Sismo
                        Calculo.Resultados.ResultadosBase resultados = null;

                        if (evaluacion.Resultados != null)
                            resultado = ResultadoTools.DeserializeResultados(evaluacion.Resultados);

                        // ResultadosCore is used only for RCORE with ARCHIVOS_REGULATORIOS off.
                        // Every other case uses the regulatory Sismo reader.
                        if (queue.Core == CORE_EVALUACION.RCORE && !ConfigManager.GetConfig().ARCHIVOS_REGULATORIOS)
                            resultados = new Calculo.Resultados.R_Core.ResultadosCore(_logger);
                        else
                            resultados = new Calculo.Resultados.Regulatorio.ResultadosSismo(_logger);

                        resultados.DirResultados = path_resultados;
                        var archivos_resultados = resultados.ValidaArchivosResultados(evaluacion.Ramos);
                        archivos_resultados.PathStoreResults = path_store;

                        //Agregar notificaciones - Notificaciones
                        resultados.Notificaciones_Advertencias_Errores(ref resultado);
                        resultados.Notificaciones(archivos_resultados, ref resultado);
                        resultados.Advertencias_Errores(archivos_resultados, ref resultado);

                        // The RCORE reader without the regulatory flag receives the evaluation's
                        // ramos. The regulatory reader is called without them.
                        if (queue.Core == CORE_EVALUACION.RCORE && !ConfigManager.GetConfig().ARCHIVOS_REGULATORIOS)
                            resultados.RecuperaResultados(archivos_resultados, ref resultado, evaluacion.Ramos);
                        else
                            resultados.RecuperaResultados(archivos_resultados, ref resultado);

                        // The check compares simple type names. When the active config's class is
                        // named like Config_Regulatorio, technical rates and zone groupings are
                        // skipped.
                        if (typeof(Config_Regulatorio).Name != ConfigManager.GetConfig().GetType().Name)
                            resultados.ResultadosTarifasTecnicas(archivos_resultados, this);

                        if (typeof(Config_Regulatorio).Name != ConfigManager.GetConfig().GetType().Name)
                            resultados.ResultadosZonasAgrupacion(archivos_resultados, ref resultado);

                        // FixFiles needs RCORE, the regulatory flag and the regulatory config
                        // class together. The Hidro block below checks only the first two.
                        if (queue.Core == CORE_EVALUACION.RCORE && ConfigManager.GetConfig().ARCHIVOS_REGULATORIOS && typeof(Config_Regulatorio).Name == ConfigManager.GetConfig().GetType().Name)
                        {
                            resultados.FixFiles(evaluacion.Ramos);
                        }

                        resultados.DeleteBinariesRCore();
                        //Actualiza resultados en la evaluacion
                        evaluacion.Resultados = ResultadoTools.SerializeResultados(resultado);

                        // With AMBOS this archive already includes the HIDRO folder. The Hidro
                        // block then rebuilds the whole Store folder again after its own reader
                        // has run.
                        ProcesaArchivos(evaluacion, path_resultados, path_resultados2);
                        resultados.ZonasToGeoJSON(archivos_resultados, evaluacion.Ramos);

                        // Sismo sets EVALUADO and saves before Hidro runs. With an AMBOS queue the
                        // evaluation is therefore EVALUADO before the Hidro results are written.
                        evaluacion.Estatus = ESTATUS_EVALUACION.EVALUADO;
                        evaluacion.FechaFinalizacion = resultados.FechaFinalizacion;
                        _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                        await _applicationDbContext.SaveChangesAsync();

                        resultados = null;
                        archivos_resultados = null;
                        #endregion
                    }

                    if (queue.Ramo == RAMO.HIDRO || queue.Ramo == RAMO.AMBOS)
                    {
                        #region Hidro
                        // evaluacion.Resultados now holds what the Sismo block serialized, so
                        // Hidro continues from those results.
                        if (evaluacion.Resultados != null)
                            resultado = ResultadoTools.DeserializeResultados(evaluacion.Resultados);

                        Calculo.Resultados.ResultadosBase resultados_hidro = null;
                        if (queue.Core == CORE_EVALUACION.RCORE && !ConfigManager.GetConfig().ARCHIVOS_REGULATORIOS)
                            resultados_hidro = new Calculo.Resultados.R_Core.ResultadosCore_RHMEX(_logger);
                        else
                            resultados_hidro = new Calculo.Resultados.Regulatorio.ResultadosHidro(_logger);

                        if (evaluacion.Ramos == RAMO.AMBOS)
                            resultados_hidro.DirResultados = path_resultados2;
                        else
                            resultados_hidro.DirResultados = path_resultados;

                        var archivos_resultados_hidro = resultados_hidro.ValidaArchivosResultados(evaluacion.Ramos);
                        // The Hidro reader always receives the evaluation's ramos, whichever
                        // reader class was picked.
                        resultados_hidro.RecuperaResultados(archivos_resultados_hidro, ref resultado, evaluacion.Ramos);
                        if (queue.Core == CORE_EVALUACION.RCORE && ConfigManager.GetConfig().ARCHIVOS_REGULATORIOS)
                        {
                            resultados_hidro.FixFiles(evaluacion.Ramos);
                        }
                        resultados_hidro.DeleteBinariesRCore();
                        evaluacion.Resultados = ResultadoTools.SerializeResultados(resultado);

                        ProcesaArchivos(evaluacion, path_resultados, path_resultados2);
                        // With AMBOS the status is left as it is, normally EVALUADO from the Sismo
                        // block. A single HIDRO ramo sets EVALUADO and the reader's finish date
                        // here.
                        if (evaluacion.Ramos == RAMO.AMBOS)
                        {
                            _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                            await _applicationDbContext.SaveChangesAsync();
                        }
                        else
                        { evaluacion.Estatus = ESTATUS_EVALUACION.EVALUADO;
                            evaluacion.FechaFinalizacion = resultados_hidro.FechaFinalizacion;
                            _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                            await _applicationDbContext.SaveChangesAsync();
                        }

                        resultados_hidro = null;
                        archivos_resultados_hidro = null;
                        #endregion
                    }

                    path_resultados = null; path_resultados2 = null;
                }
                #endregion

                #region Escenario
                else if (evaluacion.TipoEvaluacion == TIPO_CALCULO.ESCENARIO)
                {
                    string path_resultados = "";
                    // Only an active Regulatoria flag adds the queue's ramo level to the folder
                    // path.
                    if (evaluacion.Regulatoria == ESTATUS.ACTIVO)
                        path_resultados = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, queue.AppUserId.ToString(), queue.Ramo.ToString(), "Resultados");
                    else
                        path_resultados = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, queue.AppUserId.ToString(), "Resultados");

                    //Eliminar resultado- Solo cuando se va a reprocesar
                    await DeleteResultados(evaluacion.EvaluacionId);
                    if (!Directory.Exists(path_resultados))
                    {
                        evaluacion.Estatus = ESTATUS_EVALUACION.ERROR;
                        _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                        await _applicationDbContext.SaveChangesAsync();
                        return;
                    }

                    Calculo.Resultados.ResultadosBase resultados = null;

                    // Three cases. RCORE with the regulatory flag off uses ResultadosCore. RCORE
                    // with the flag on, an active Regulatoria and a HIDRO queue uses
                    // ResultadosCore_RHMEX. Everything else uses the Plus reader.
                    if (queue.Core == CORE_EVALUACION.RCORE && !ConfigManager.GetConfig().ARCHIVOS_REGULATORIOS)
                        resultados = new Calculo.Resultados.R_Core.ResultadosCore(_logger);
                    else if (queue.Core == CORE_EVALUACION.RCORE && evaluacion.Regulatoria == ESTATUS.ACTIVO && queue.Ramo == RAMO.HIDRO)
                        resultados = new Calculo.Resultados.R_Core.ResultadosCore_RHMEX(_logger);
                    else
                        resultados = new Calculo.Resultados.Plus.Resultados(_logger);

                    resultados.DirResultados = path_resultados;
                    var archivos_resultados = resultados.ValidaArchivosResultadosEscenario(evaluacion.Ramos);
                    archivos_resultados.PathStoreResults = path_store;

                    resultados.Notificaciones(archivos_resultados, ref resultado);
                    resultados.Advertencias_Errores(archivos_resultados, ref resultado);
                    // Scenario results and per-location losses are read after the messages. This
                    // service is passed to the loss step as the row sink.
                    resultados.RecuperaResultadosEscenario(archivos_resultados, ref resultado);
                    resultados.ResultadosPerdidasUbicacion(archivos_resultados, this, evaluacion.Ramos, ref resultado);
                    resultados.ResultadosZonasAgrupacion(archivos_resultados, ref resultado);

                    resultados.DeleteBinariesRCore();
                    if (queue.Core == CORE_EVALUACION.RCORE)
                    {
                        // RCORE runs may leave no scenario block, so one is created with zero
                        // currency strings before the scenario name and peril are set.
                        if (resultado.ESCENARIO == null)
                            resultado.ESCENARIO = new Common.Resultados.ResultadoEscenario() { PerdidaRetenida = $"$0.00", PerdidaTotal = $"$0.00", ValorAsegurable = $"$0.00", ValorRetenido = "$0.00" };
                        resultado.ESCENARIO.Escenario = evaluacion.Escenario;
                        // The peril is the localized text for the ramo enum's name.
                        resultado.ESCENARIO.Peligro = CultureHelper.GetValue(evaluacion.Ramos.ToString());
                    }
                    //Actualiza resultados en la evaluacion
                    evaluacion.Resultados = ResultadoTools.SerializeResultados(resultado);

                    ProcesaArchivos(evaluacion, path_resultados);
                    resultados.ZonasToGeoJSON(archivos_resultados, evaluacion.Ramos);

                    evaluacion.Estatus = ESTATUS_EVALUACION.EVALUADO;
                    evaluacion.FechaFinalizacion = resultados.FechaFinalizacion;
                    _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                    await _applicationDbContext.SaveChangesAsync();

                    path_resultados = null;
                    resultados = null;
                    archivos_resultados = null;
                }
                #endregion

                #region Cumulo RiesgosNaturales
                else if (evaluacion.TipoEvaluacion == TIPO_CALCULO.RNV)
                {
                    // RNV does not delete earlier rows and does not rebuild the Store archive. It
                    // also leaves resultado without reloading it from the evaluation.
                    string path_resultados = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, queue.AppUserId.ToString(), "Resultados");
                    if (!Directory.Exists(path_resultados))
                    {
                        evaluacion.Estatus = ESTATUS_EVALUACION.ERROR;
                        _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                        await _applicationDbContext.SaveChangesAsync();
                        return;
                    }

                    #region Select Resultados
                    Calculo.Resultados.ResultadosBase resultados = null;

                    // RNV always uses ResultadosCore, whatever the queue's core value.
                    resultados = new Calculo.Resultados.R_Core.ResultadosCore(_logger);
                    resultados.DirResultados = path_resultados;
                    var archivos_resultados = resultados.ValidaArchivosRNV();
                    archivos_resultados.PathStoreResults = path_store;
                    resultados.RecuperaResultadosRNV(archivos_resultados, ref resultado);
                    //Actualiza resultados en la evaluacion
                    evaluacion.Resultados = ResultadoTools.SerializeResultados(resultado);
                    #endregion

                    evaluacion.Estatus = ESTATUS_EVALUACION.EVALUADO;
                    evaluacion.FechaFinalizacion = resultados.FechaFinalizacion;
                    _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                    await _applicationDbContext.SaveChangesAsync();
                    path_resultados = null;
                    resultados = null;
                    archivos_resultados = null;
                }
                #endregion
            }
            catch (Exception ex)
            {
                // Same handling as the analysis pass: log, mark ERROR, save. A failing save
                // rethrows.
                _logger.LogError(ex, "ProcesaResultados");
                evaluacion.Estatus = ESTATUS_EVALUACION.ERROR;
                _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
                await _applicationDbContext.SaveChangesAsync();
            }
        }

        /// <summary>
        /// Uses the evaluacion field, so that field must be set first. For id 15 the lookup key is
        /// "E_15". The result is true only when a stored configuration exists (id above zero) and
        /// its pctRet flag is set.
        /// </summary>
        private async Task<bool> EvaluacionPorcentajeRetencion()
        {
            ConfigurationService _configurationService = new ConfigurationService(_logger, _applicationDbContext);
            ConfiguracionEspecial configuracion_ = await _configurationService.GetEvaluationConfg($"E_{evaluacion.EvaluacionId}");
            return configuracion_.ConfiguracionId > 0 && configuracion_.pctRet;
        }

        /// <summary>
        /// Runs five passes with the suffixes _PORCENTAJE_RETENCION, _CP, _FAC, _X1 and _X2. Each
        /// pass validates the suffixed files, points them at the Store folder, then recovers
        /// results and zone groupings per ramo. For example, Ramos SISMO gives five recoveries and
        /// AMBOS gives ten.
        /// </summary>
        private void ProcesaResultadosPorcentajeRetencion(Calculo.Resultados.ResultadosBase resultados, TB_Evaluacion evaluacion, string pathStoreResultados)
        {
            var archivos_resultados = resultados.ValidaArchivosResultados(evaluacion.Ramos, "_PORCENTAJE_RETENCION");
            archivos_resultados.PathStoreResults = pathStoreResultados;

            if (evaluacion.Ramos == RAMO.SISMO || evaluacion.Ramos == RAMO.AMBOS)
            {
                // The first pass fills the plain SISMO and HIDRO results. Later passes pass their
                // suffix, and the matching CP_, FAC_, X1_ or X2_ property is then dereferenced, so
                // it must be non-null after each call.
                resultados.RecuperaResultados(archivos_resultados, ref resultado, RAMO.SISMO);
                resultado.SISMO.ZonaAgrupacion = resultados.ResultadosZonasAgrupacion(archivos_resultados, RAMO.SISMO);
            }

            if (evaluacion.Ramos == RAMO.HIDRO || evaluacion.Ramos == RAMO.AMBOS)
            {
                resultados.RecuperaResultados(archivos_resultados, ref resultado, RAMO.HIDRO);
                resultado.HIDRO.ZonaAgrupacion = resultados.ResultadosZonasAgrupacion(archivos_resultados, RAMO.HIDRO);
            }


            // Each pass replaces the file set and sets PathStoreResults again, because the new set
            // does not carry the previous store path.
            archivos_resultados = resultados.ValidaArchivosResultados(evaluacion.Ramos, "_CP");
            archivos_resultados.PathStoreResults = pathStoreResultados;

            if (evaluacion.Ramos == RAMO.SISMO || evaluacion.Ramos == RAMO.AMBOS)
            {
                resultados.RecuperaResultados(archivos_resultados, ref resultado, RAMO.SISMO, "_CP");
                resultado.CP_SISMO.ZonaAgrupacion = resultados.ResultadosZonasAgrupacion(archivos_resultados, RAMO.SISMO);
            }

            if (evaluacion.Ramos == RAMO.HIDRO || evaluacion.Ramos == RAMO.AMBOS)
            {
                resultados.RecuperaResultados(archivos_resultados, ref resultado, RAMO.HIDRO, "_CP");
                resultado.CP_HIDRO.ZonaAgrupacion = resultados.ResultadosZonasAgrupacion(archivos_resultados, RAMO.HIDRO);
            }

            archivos_resultados = resultados.ValidaArchivosResultados(evaluacion.Ramos, "_FAC");
            archivos_resultados.PathStoreResults = pathStoreResultados;

            if (evaluacion.Ramos == RAMO.SISMO || evaluacion.Ramos == RAMO.AMBOS)
            {
                resultados.RecuperaResultados(archivos_resultados, ref resultado, RAMO.SISMO, "_FAC");
                resultado.FAC_SISMO.ZonaAgrupacion = resultados.ResultadosZonasAgrupacion(archivos_resultados, RAMO.SISMO);
            }

            if (evaluacion.Ramos == RAMO.HIDRO || evaluacion.Ramos == RAMO.AMBOS)
            {
                resultados.RecuperaResultados(archivos_resultados, ref resultado, RAMO.HIDRO, "_FAC");
                resultado.FAC_HIDRO.ZonaAgrupacion = resultados.ResultadosZonasAgrupacion(archivos_resultados, RAMO.HIDRO);
            }

            archivos_resultados = resultados.ValidaArchivosResultados(evaluacion.Ramos, "_X1");
            archivos_resultados.PathStoreResults = pathStoreResultados;
            if (evaluacion.Ramos == RAMO.SISMO || evaluacion.Ramos == RAMO.AMBOS)
            {
                resultados.RecuperaResultados(archivos_resultados, ref resultado, RAMO.SISMO, "_X1");
                resultado.X1_SISMO.ZonaAgrupacion = resultados.ResultadosZonasAgrupacion(archivos_resultados, RAMO.SISMO);
            }

            if (evaluacion.Ramos == RAMO.HIDRO || evaluacion.Ramos == RAMO.AMBOS)
            {
                resultados.RecuperaResultados(archivos_resultados, ref resultado, RAMO.HIDRO, "_X1");
                resultado.X1_HIDRO.ZonaAgrupacion = resultados.ResultadosZonasAgrupacion(archivos_resultados, RAMO.HIDRO);
            }

            archivos_resultados = resultados.ValidaArchivosResultados(evaluacion.Ramos, "_X2");
            archivos_resultados.PathStoreResults = pathStoreResultados;
            if (evaluacion.Ramos == RAMO.SISMO || evaluacion.Ramos == RAMO.AMBOS)
            {
                resultados.RecuperaResultados(archivos_resultados, ref resultado, RAMO.SISMO, "_X2");
                resultado.X2_SISMO.ZonaAgrupacion = resultados.ResultadosZonasAgrupacion(archivos_resultados, RAMO.SISMO);
            }
            if (evaluacion.Ramos == RAMO.HIDRO || evaluacion.Ramos == RAMO.AMBOS)
            {
                resultados.RecuperaResultados(archivos_resultados, ref resultado, RAMO.HIDRO, "_X2");
                resultado.X2_HIDRO.ZonaAgrupacion = resultados.ResultadosZonasAgrupacion(archivos_resultados, RAMO.HIDRO);
            }

            // Runs once after all five passes, for the single reader instance shared by every
            // pass.
            resultados.DeleteBinariesRCore();
        }

        /// <summary>
        /// Builds Resultados_Analisis.zip in the Store folder. Deleting that folder first also
        /// removes any earlier Resultados.zip for the same evaluation. Errors are logged and
        /// swallowed.
        /// </summary>
        private void ProcesaArchivosAnalisis(TB_Evaluacion evaluacion, string path_resultados, string path_resultados2 = null)
        {
            try
            {
                string hash = HashHelper.CreateMD5(evaluacion.EvaluacionId.ToString());
                string path_save = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, "Store", hash);
                // Recreating the folder matters because ZipArchiveMode.Create opens the file with
                // FileMode.CreateNew, which fails if the archive already exists.
                if (Directory.Exists(path_save))
                    Directory.Delete(path_save, true);
                Directory.CreateDirectory(path_save);
                // With a second folder, each existing folder becomes a top-level entry named by
                // the localized Sismo or Hidro text. A missing folder is simply left out.
                if (!string.IsNullOrEmpty(path_resultados2))
                {
                    //Manejar path
                    FileInfo fi = new FileInfo(path_resultados);
                    FileInfo fi2 = new FileInfo(path_resultados2);
                    using (ZipArchive archive = ZipFile.Open(Path.Combine(path_save, "Resultados_Analisis.zip"), ZipArchiveMode.Create))
                    {
                        if (Directory.Exists(path_resultados))
                            archive.CreateEntryFromDirectory(path_resultados, CultureHelper.GetValue("Sismo"));
                        if (Directory.Exists(path_resultados2))
                            archive.CreateEntryFromDirectory(path_resultados2, CultureHelper.GetValue("Hidro"));
                    }
                }
                else
                {
                    FileInfo fi = new FileInfo(path_resultados);
                    using (ZipArchive archive = ZipFile.Open(Path.Combine(path_save, "Resultados_Analisis.zip"), ZipArchiveMode.Create))
                    {
                        // The single-folder layout is flat and covers only top-level files.
                        // Directory.GetFiles is not recursive, so subfolders are not archived.
                        foreach (string filePath in Directory.GetFiles(fi.FullName, "*"))
                        {
                            FileInfo fi2 = new FileInfo(filePath);
                            archive.CreateEntryFromFile(filePath, fi2.Name);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "ProcesaArchivos");
            }
        }

        /// <summary>
        /// Builds Resultados.zip and copies the native result files next to it under fixed names.
        /// Failures are logged and swallowed, so the evaluation can still be marked EVALUADO
        /// without an archive.
        /// </summary>
        private void ProcesaArchivos(TB_Evaluacion evaluacion, string path_resultados, string path_resultados2 = null)
        {
            try
            {
                string hash = HashHelper.CreateMD5(evaluacion.EvaluacionId.ToString());
                string path_save = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, "Store", hash);
                if (Directory.Exists(path_save))
                    Directory.Delete(path_save, true);
                Directory.CreateDirectory(path_save);
                // The two-folder layout takes .resSisR files from the SISMO folder and .resrh
                // files from the HIDRO folder. In the flat layout all four come from the one
                // folder.
                if (!string.IsNullOrEmpty(path_resultados2))
                {
                    //Manejar path
                    FileInfo fi = new FileInfo(path_resultados);
                    FileInfo fi2 = new FileInfo(path_resultados2);
                    using (ZipArchive archive = ZipFile.Open(Path.Combine(path_save, "Resultados.zip"), ZipArchiveMode.Create))
                    {
                        if (Directory.Exists(path_resultados))
                            archive.CreateEntryFromDirectory(path_resultados, CultureHelper.GetValue("Sismo"));
                        if (Directory.Exists(path_resultados2))
                            archive.CreateEntryFromDirectory(path_resultados2, CultureHelper.GetValue("Hidro"));
                    }

                    // File.Copy is called without overwrite, so each destination name can be
                    // filled from only one of its two source names. If both sources exist, the
                    // second copy throws and the rest is skipped through the catch.
                    if (File.Exists(Path.Combine(path_resultados, "results.resSisR")))
                        File.Copy(Path.Combine(path_resultados, "results.resSisR"), Path.Combine(path_save, "Resultados.resSisR"));

                    if (File.Exists(Path.Combine(path_resultados, "Resultados.resSisR")))
                        File.Copy(Path.Combine(path_resultados, "Resultados.resSisR"), Path.Combine(path_save, "Resultados.resSisR"));

                    //RH - NEW Files
                    if (File.Exists(Path.Combine(path_resultados2, "ProyectoResultado.resrh")))
                        File.Copy(Path.Combine(path_resultados2, "ProyectoResultado.resrh"), Path.Combine(path_save, "ProyectoResultado.resrh"));

                    if (File.Exists(Path.Combine(path_resultados2, "ResultsProject.resrh")))
                        File.Copy(Path.Combine(path_resultados2, "ResultsProject.resrh"), Path.Combine(path_save, "ProyectoResultado.resrh"));
                }
                else
                {
                    FileInfo fi = new FileInfo(path_resultados);
                    using (ZipArchive archive = ZipFile.Open(Path.Combine(path_save, "Resultados.zip"), ZipArchiveMode.Create))
                    {
                        foreach (string filePath in Directory.GetFiles(fi.FullName, "*"))
                        {
                            FileInfo fi2 = new FileInfo(filePath);
                            archive.CreateEntryFromFile(filePath, fi2.Name);
                        }
                    }

                    if (File.Exists(Path.Combine(path_resultados, "results.resSisR")))
                        File.Copy(Path.Combine(path_resultados, "results.resSisR"), Path.Combine(path_save, "Resultados.resSisR"));

                    if (File.Exists(Path.Combine(path_resultados, "Resultados.resSisR")))
                        File.Copy(Path.Combine(path_resultados, "Resultados.resSisR"), Path.Combine(path_save, "Resultados.resSisR"));

                    //RH - NEW Files
                    if (File.Exists(Path.Combine(path_resultados, "ProyectoResultado.resrh")))
                        File.Copy(Path.Combine(path_resultados, "ProyectoResultado.resrh"), Path.Combine(path_save, "ProyectoResultado.resrh"));

                    if (File.Exists(Path.Combine(path_resultados, "ResultsProject.resrh")))
                        File.Copy(Path.Combine(path_resultados, "ResultsProject.resrh"), Path.Combine(path_save, "ProyectoResultado.resrh"));
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "ProcesaArchivos");
            }
        }

        /// <summary>
        /// Returns the archive path only when Resultados.zip exists. Callers get null for an
        /// evaluation never archived or one whose archive step failed.
        /// </summary>
        public string GetPathResultados(int evaluacionId)
        {
            string hash = HashHelper.CreateMD5(evaluacionId.ToString());
            string path_zip = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, "Store", hash, "Resultados.zip");
            if (File.Exists(path_zip))
                return path_zip;

            return null;
        }

        /// <summary>
        /// Same lookup as GetPathResultados but for the analysis archive. It returns null when it
        /// is absent, including after a results pass has replaced the Store folder.
        /// </summary>
        public string GetPathResultadosAnalisis(int evaluacionId)
        {
            string hash = HashHelper.CreateMD5(evaluacionId.ToString());
            string path_zip = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, "Store", hash, "Resultados_Analisis.zip");
            if (File.Exists(path_zip))
                return path_zip;

            return null;
        }

        /// <summary>
        /// Removes every stored row of the evaluation. MySQL gets bare identifiers, and the other
        /// servers get double-quoted ones that keep the exact table and column case.
        /// </summary>
        public async Task DeleteResultados(int EvaluacionId)
        {
            if (ConfigManager.GetConfig().TypeServerDataBase == Common.Config.TypeServerDataBase.MYSQL)
                await _applicationDbContext.Database.ExecuteSqlRawAsync($"DELETE FROM TB_Resultado WHERE EvaluacionId = {EvaluacionId};");
            else
                await _applicationDbContext.Database.ExecuteSqlRawAsync($"DELETE FROM \"TB_Resultado\" WHERE \"EvaluacionId\" = {EvaluacionId}");
        }

        /// <summary>
        /// Narrows the delete to one ramo, written into the SQL as the enum's integer value.
        /// </summary>
        public async Task DeleteResultados(int EvaluacionId, RAMO ramo)
        {
            if (ConfigManager.GetConfig().TypeServerDataBase == Common.Config.TypeServerDataBase.MYSQL)
                await _applicationDbContext.Database.ExecuteSqlRawAsync($"DELETE FROM TB_Resultado WHERE EvaluacionId = {EvaluacionId} AND Ramo = {(int)ramo};");
            else
                await _applicationDbContext.Database.ExecuteSqlRawAsync($"DELETE FROM \"TB_Resultado\" WHERE \"EvaluacionId\" = {EvaluacionId} AND \"Ramo\" = {(int)ramo}");
        }

        /// <summary>
        /// Batch counters for InsertaResultado. Inicio is the 1-based position within the current
        /// batch, Fin is that batch's last position, AC is the number of rows in completed batches,
        /// and Steps is the batch size.
        /// </summary>
        int Total = 0;
        readonly int Steps = 50000;
        int Inicio = 1;
        int Fin = 50000;
        int AC = 0;

        /// <summary>
        /// Opened at the first row of each batch and committed after that batch's last row, so each
        /// batch is stored as one unit.
        /// </summary>
        IDbContextTransaction transaction = null;

        /// <summary>
        /// Rows of the current batch only. Local variables named resultados in the processing
        /// methods shadow this field and refer to readers.
        /// </summary>
        List<TB_Resultado> resultados = new List<TB_Resultado>();

        TB_Evaluacion evaluacion = null;
        /// <summary>
        /// Buffers one row and flushes when the batch is full. generic saves through tracked EF
        /// entities; otherwise the batch goes through BulkInsert. TotalIncisos must have set the
        /// counts first, or batches keep the default size.
        /// </summary>
        public void InsertaResultado(TarifaTecnica tarifa, bool generic)
        {
            UpdateValores(tarifa);

            // Entered on the first call after a flush. With a total of 120,000, the third batch
            // finds AC at 100,000 and shrinks Fin to 20,000, so the last flush happens exactly at
            // the final row.
            if (Inicio > Fin)
            {
                AC += Fin;
                Inicio = 1;
                if (AC + Steps > Total)
                {
                    Fin = Total - AC;
                }
                resultados = new List<TB_Resultado>();
            }

            if (Inicio == 1)
            {
                transaction = _applicationDbContext.Database.BeginTransaction();
            }

            // Copies the rate record field by field. EvaluacionId comes from the evaluacion field,
            // which must be set by a constructor or a processing method.
            resultados.Add(new TB_Resultado()
            {
                EvaluacionId = evaluacion.EvaluacionId,
                Asegurable = tarifa.ASEGURABLE,
                Asegurada = tarifa.ASEGURADA,
                GroundUp = tarifa.GroundUp,
                NUMREG = tarifa.NUMREG,
                NUM_POLIZA = tarifa.NUMPOLIZA,
                PMAX_R = tarifa.PMAX_R,
                PMAX_T = tarifa.PMAX_T,
                PR_R = tarifa.PR_R,
                PR_R_AM = tarifa.PR_R_AM,
                PR_R_DEV = tarifa.PR_R_DEV,
                PR_R_NODEV = tarifa.PR_R_NODEV,
                PR_T = tarifa.PR_T,
                PR_T_AM = tarifa.PR_T_AM,
                PR_T_DEV = tarifa.PR_T_DEV,
                PR_T_NODEV = tarifa.PR_T_NODEV,
                Ramo = tarifa.RAMO,
                Retenida = tarifa.RETENIDA,
                Tipo = tarifa.TIPO,
                ZAGR = tarifa.ZAGR,
                LATITUD = tarifa.LATITUD,
                LONGITUD = tarifa.LONGITUD
            });
            // The flush and commit happen only when the position reaches Fin. Rows after the last
            // expected one stay in the open transaction until another flush.
            if (Inicio == Fin)
            {
                if (generic)
                {
                    _applicationDbContext.TB_Resultado.AddRange(resultados);
                    _applicationDbContext.SaveChanges();
                }
                else
                    _applicationDbContext.BulkInsert(resultados);
                transaction.Commit();
            }
            Inicio++;
        }

        /// <summary>
        /// Always throws NotSupportedException, so scenario rows never reach TB_Resultado through
        /// this member.
        /// </summary>
        public bool InsertaResultadoEscenario(ResultadoEscenario resultado)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Resets the batches for a new run. For 30,000 rows, Fin becomes 30,000 and one batch is
        /// flushed. For 120,000 rows, Fin starts at 50,000 and Total keeps 120,000 for the
        /// shrinking step in InsertaResultado.
        /// </summary>
        public void TotalIncisos(int total)
        {
            Total = total <= 50000 ? 50000 : total;
            Inicio = 1;
            AC = 0;
            Fin = total <= 50000 ? total : 50000;
            resultados = new List<TB_Resultado>();
        }

        private void UpdateValores(TarifaTecnica tarifa)
        {
        }
    }
}
