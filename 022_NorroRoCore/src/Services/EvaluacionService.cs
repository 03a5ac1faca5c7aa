/*
 * Runs evaluations and exports their data. EjecutaEvaluacionTariff loads an evaluation and copies
 * the request settings onto it. It then reads the stored validation config of the evaluation's
 * first policy to get the portfolio type and sends the call to the matching run. The regulatory
 * run checks for invalid policies and the cut-off date, works out the branches (earthquake, flood
 * or both), posts a start notification, and then starts one calculation per branch. Each PATM
 * branch run writes its XML inputs, locks a working folder, starts the process, queues the PID and
 * marks the evaluation EVALUANDO. The ExportaInformacion overloads write a policy's XLSX files to
 * a temp folder and return them zipped as a read-only stream.
 */
using WELTEZO.WebAuth.Models.Entities;
using Microsoft.AspNetCore.Identity;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using NetTopologySuite.Geometries;
using NorroRo.Calculo;
using NorroRo.Common;
using NorroRo.Common.Exceptions;
using NorroRo.Common.Tarificacion;
using NorroRo.Common.ViewsModels;
using NorroRo.Config;
using NorroRo.Core.OpenXML;
using NorroRo.Core.XML;
using NorroRo.Database.Models.Entity;
using NorroRo.Locale;
using System.IO.Compression;

namespace NorroRo.Core.Services
{
    public partial class EvaluacionService : BaseService, IEvaluacionService
    {
        /// <summary>
        /// The settings from the view model are copied onto the entity before any check can fail.
        /// They live only on the in-memory entity and reach the database only if a later step saves
        /// it.
        /// </summary>
        public async Task<GenericResponse> EjecutaEvaluacionTariff(int evaluacionId, AppUser user, EvaluacionViewModel evaluacionViewModel)
        {
            //Obtenemos la evaluación.
            TB_Evaluacion evaluacion = await _applicationDbContext.TB_Evaluacion.FirstOrDefaultAsync(i => i.EvaluacionId == evaluacionId);
            // A missing evaluation gives a failure response, not an exception.
            if (evaluacion == null)
                return new GenericResponse(false, "No existe evaluación.") { RawData = null };

            //Aplicamos la configuración de la evaluación.
            evaluacion.Recargo = evaluacionViewModel.Recargo;
            evaluacion.Periodos = evaluacionViewModel.Periodos;
            evaluacion.Temporalidades = evaluacionViewModel.Temporalidades;
            evaluacion.FechaCorte = evaluacionViewModel.FechaCorte;

            // Empty policy lists are rejected here. So, on this path, the regulatory run's
            // whole-portfolio branch lookup for empty Polizas is never reached.
            if (evaluacion.Polizas == null || evaluacion.Polizas.Length == 0)
                return new GenericResponse(false, "No existe la cotización para la evaluación.") { RawData = null };

            //Obtenemos la póliza
            var policyId = evaluacion.Polizas[0];

            PolizaService _polizaService = new PolizaService(_logger, this._applicationDbContext);
            // Only the first policy decides the portfolio type. The other ids in Polizas are not
            // looked at here.
            var response = await _polizaService.GetPoliza(policyId);

            // Any state other than OK, not just a missing row, counts as a missing quote.
            if (response.dataBaseState != DataBaseState.OK)
                return new GenericResponse(false, "No existe la cotización de la evaluación.") { RawData = null };

            TB_Poliza PolizaValida = ((GenericResponse)response).RawData as TB_Poliza;
            if(string.IsNullOrEmpty(PolizaValida.ValidationResumen))
                return new GenericResponse(false, "No existe la configuración de la evaluación.") { RawData = null };

            // The policy's ValidationResumen holds the serialized TariffConfig. Its
            // Tipo_Resultados is the only input to the choice of path below.
            var ConfigValidacion = TariffConfig.Deserialize(PolizaValida.ValidationResumen);

            TIPO_CARTERA tipoCartera = ConfigValidacion.Tipo_Resultados;
            // This TB_Cartera is built in memory, not loaded. Only CarteraId and TipoCartera are
            // set, so the downstream runs get nothing else from it.
            TB_Cartera cartera = new TB_Cartera
            {
                CarteraId = evaluacion.CarteraId,
                TipoCartera = tipoCartera,
            };

            // ACTUALIZADA picks the V2 path or the older path from the NEW_PROCESS flag.
            // CUMULOS always goes to V2.
            if (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA)
            {
                if (ConfigManager.GetConfig().NEW_PROCESS)
                    return await this.EjecutaEvaluacionActualizadaV2(evaluacion, cartera, user, evaluacionViewModel);
                else
                    return await this.EjecutaEvaluacionActualizada(evaluacion, cartera, user, evaluacionViewModel);
            }
            else if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA)
                return await this.EjecutaEvaluacionRegulatorio(evaluacion, cartera, user, evaluacionViewModel);
            else if (cartera.TipoCartera == TIPO_CARTERA.CUMULOS)
                return await this.EjecutaEvaluacionActualizadaV2(evaluacion, cartera, user, evaluacionViewModel);

            // Portfolio types other than the three handled above throw instead of returning a
            // failure response, so the caller has to deal with the exception.
            throw new NotImplementedException("No implementado");
        }

        /// <summary>
        /// Runs its steps in a fixed order: the invalid-policy check, the cut-off check, the branch
        /// lookup, the earthquake reserve check, the start notification, and then one calculation
        /// per branch. Any failing step returns at once, and any exception becomes a logged generic
        /// failure.
        /// </summary>
        public virtual async Task<GenericResponse> EjecutaEvaluacionRegulatorio(TB_Evaluacion evaluacion, TB_Cartera cartera, AppUser user, EvaluacionViewModel evaluacionViewModel)
        {
            try
            {
                // This assigns the shared carteraService field, not a local. It is replaced again
                // before the branch lookup.
                carteraService = new CarteraService(_logger, _applicationDbContext);
                ConfigurationService _configurationService = new ConfigurationService(_logger, _applicationDbContext);
                var validacionExhaustiva = await _configurationService.GetConfigValidateExhaustive();
                var polizas = await carteraService.PolizasInvalidas(evaluacion.CarteraId, evaluacion.Polizas);
                // The run is blocked only when there are invalid policies and exhaustive
                // validation is on. For example, 3 invalid policies with exhaustive validation off
                // still go ahead.
                if (polizas > 0 & validacionExhaustiva)
                    return new GenericResponse(false, CultureHelper.GetValue("ERROR_POLIZAS_INVALIDAS")) { RawData = null };

                // With no FechaCorte, the check uses a date one year from now. The branch runs
                // instead fall back to today.
                var response = await carteraService.CheckFechaCorte((evaluacion.FechaCorte == null ? DateTime.Now.AddYears(1) : evaluacion.FechaCorte.Value), evaluacion.CarteraId, evaluacion.Polizas);
                if (!response.Success)
                    return new GenericResponse(false, response.Mensaje) { RawData = null };

                carteraService = new CarteraService(_logger, _applicationDbContext);
                // With no policy ids the branches of the whole portfolio are used. Otherwise only
                // the branches of the listed policies are used.
                if (evaluacion.Polizas == null || evaluacion.Polizas.Length == 0)
                    evaluacion.Ramos = await carteraService.GetRamosCartera(evaluacion.CarteraId);          //Load all branches with polizas to Calculate Regulatory
                else
                    evaluacion.Ramos = await carteraService.GetRamosCarteraPolizas(evaluacion.Polizas);     //Load all branches with specific polizas to Calculate Regulatory

                // The reserve check is skipped when the active config object's type name equals
                // Config_Regulatorio.
                if (ConfigManager.GetConfig().GetType().Name != typeof(Config.Configs.Config_Regulatorio).Name)
                {
                    // Obtiene Cat de Sismo - Validacion Agregada para Exhaustiva Multi-Amparos en Calculo Regulatorio.
                    if (evaluacion.Ramos == RAMO.SISMO || evaluacion.Ramos == RAMO.AMBOS)
                    {
                        // With policy ids, the reserve is checked only for those policies.
                        if (evaluacion.Polizas == null || evaluacion.Polizas.Length == 0)
                            response = await carteraService.ValidaReserva(evaluacion.CarteraId);
                        else
                            response = await carteraService.ValidaReserva(evaluacion.CarteraId, evaluacion.Polizas);

                        // Only an ERROR state stops the run. Any other state lets it go on.
                        if (response.dataBaseState == DataBaseState.ERROR)
                        {
                            return new GenericResponse(false, response.Mensaje);
                        }
                    }
                }

                // The start notification must be stored with state OK before any calculation
                // starts. Otherwise the method falls through to the generic not-executed failure.
                response = await notificationService.SetNotificacion(new TB_Notificacion
                {
                    FechaCreacion = DateTime.Now,
                    Mensaje = "Inicializando el cálculo. Espere, por favor.",
                    IdReferencia = evaluacion.EvaluacionId,
                    CarteraId = evaluacion.CarteraId,
                    TipoNotificacion = TIPO_NOTIFICATION.INFO,
                });

                if (response.dataBaseState == DataBaseState.OK)
                {
                    // Both start as null. The branch blocks below set them: SISMO runs earthquake
                    // only and counts flood as done, HIDRO runs flood only and counts earthquake as
                    // done.
                    GenericResponse estatusSismo = null;
                    GenericResponse estatusHidro = null;

                    // FechaFinalizacion is reset to DateTime.MinValue before the runs start.
                    evaluacion.FechaEvaluacion = DateTime.Now;
                    evaluacion.FechaFinalizacion = DateTime.MinValue;

                    // For AMBOS, the earthquake run comes first and the flood run always follows,
                    // even when the earthquake run failed. Both results are checked together
                    // afterwards.
                    if (evaluacion.Ramos == RAMO.AMBOS)
                    {
                        // The V2 path needs NEW_PROCESS and an RCORE core type. In this class
                        // EjecutaEvaluacionSISMOV2 throws NotImplementedException, which the outer
                        // catch turns into the generic error.
                        if (ConfigManager.GetConfig().NEW_PROCESS && await configurationService.GetCoreType() == CORE_EVALUACION.RCORE)
                        {
                            estatusSismo = await EjecutaEvaluacionSISMOV2(evaluacion, cartera, user, evaluacionViewModel);
                        }
                        else
                        {
                            estatusSismo = await EjecutaEvaluacionSISMO(evaluacion, cartera, user, evaluacionViewModel);
                        }

                        // A PATM flood core forces the PATM flood run, whatever NEW_PROCESS or the
                        // main core type say.
                        if (await configurationService.GetRHCoreType() == CORE_EVALUACION.PATM)
                        {
                            if (this is EvaluacionRCoreService)
                            {
                                // A plain EvaluacionService on the same context runs the flood
                                // step. This calls the EjecutaEvaluacionHIDRO defined in this
                                // class, not any override on the current instance.
                                EvaluacionService evaluacionService = new EvaluacionService(configuration, _logger, _applicationDbContext);
                                estatusHidro = await evaluacionService.EjecutaEvaluacionHIDRO(evaluacion, cartera, user, evaluacionViewModel);
                            }
                            else
                            {
                                estatusHidro = await EjecutaEvaluacionHIDRO(evaluacion, cartera, user, evaluacionViewModel);
                            }
                        }
                        else if (ConfigManager.GetConfig().NEW_PROCESS && await configurationService.GetCoreType() == CORE_EVALUACION.RCORE)
                        {
                            estatusHidro = await EjecutaEvaluacionHIDROV2(evaluacion, cartera, user, evaluacionViewModel);
                        }
                        else
                        {
                            estatusHidro = await EjecutaEvaluacionHIDRO(evaluacion, cartera, user, evaluacionViewModel);
                        }
                    }
                    else if (evaluacion.Ramos == RAMO.AMBOS || evaluacion.Ramos == RAMO.SISMO)
                    {
                        // AMBOS is caught by the first branch, so only SISMO reaches this block.
                        if (ConfigManager.GetConfig().NEW_PROCESS && await configurationService.GetCoreType() == CORE_EVALUACION.RCORE)
                        {
                            estatusSismo = await EjecutaEvaluacionSISMOV2(evaluacion, cartera, user, evaluacionViewModel);
                        }
                        else
                        {
                            estatusSismo = await EjecutaEvaluacionSISMO(evaluacion, cartera, user, evaluacionViewModel);
                        }
                        // Flood is marked done with an empty message, so the combined check below
                        // depends only on the earthquake result.
                        estatusHidro = new GenericResponse(true, "");
                    }
                    else if (evaluacion.Ramos == RAMO.AMBOS || evaluacion.Ramos == RAMO.HIDRO)
                    {
                        // Earthquake is marked done, so only the flood result counts. As above,
                        // only HIDRO reaches this block.
                        estatusSismo = new GenericResponse(true, "");

                        if (await configurationService.GetRHCoreType() == CORE_EVALUACION.PATM)
                        {
                            if (this is EvaluacionRCoreService)
                            {
                                EvaluacionService evaluacionService = new EvaluacionService(configuration, _logger, _applicationDbContext);
                                estatusHidro = await evaluacionService.EjecutaEvaluacionHIDRO(evaluacion, cartera, user, evaluacionViewModel);
                            }
                            else
                            {
                                estatusHidro = await EjecutaEvaluacionHIDRO(evaluacion, cartera, user, evaluacionViewModel);
                            }
                        }
                        else if (ConfigManager.GetConfig().NEW_PROCESS && await configurationService.GetCoreType() == CORE_EVALUACION.RCORE)
                        {
                            estatusHidro = await EjecutaEvaluacionHIDROV2(evaluacion, cartera, user, evaluacionViewModel);
                        }
                        else
                        {
                            estatusHidro = await EjecutaEvaluacionHIDRO(evaluacion, cartera, user, evaluacionViewModel);
                        }
                    }

                    // If Ramos matched none of the branches, both results are still null. The
                    // exception raised here is caught below and reported as the generic error.
                    if (estatusSismo.Success && estatusHidro.Success)
                    {
                        await notificationService.SetNotificacion(new TB_Notificacion
                        {
                            FechaCreacion = DateTime.Now,
                            Mensaje = $"Analizando la información de la evaluación {evaluacion.Identificador}.",
                            IdReferencia = evaluacion.EvaluacionId,
                            CarteraId = evaluacion.CarteraId,
                            TipoNotificacion = TIPO_NOTIFICATION.INFO,
                        });

                        // Success means the calculations were started and queued, not that they
                        // have finished.
                        return new GenericResponse(true, "Cálculo Ejecutandose.") { RawData = null };
                    }
                }

                // Reached when the notification was not stored or when either branch failed. The
                // branch's own message is not passed on.
                return new GenericResponse(false, CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO")) { RawData = null };
            }
            catch (Exception ex)
            {
                // Every exception from the steps above is logged and turned into the same failure
                // message.
                _logger.LogError(ex, "Error al evaluar.");
                return new GenericResponse(false, "Ha ocurrido un error al intentar ejecutar la evaluación.") { RawData = null };
            }
        }

        /// <summary>
        /// Runs only when a subclass overrides it. The base version always throws, and callers
        /// reach it only through the NEW_PROCESS and RCORE path.
        /// </summary>
        protected virtual Task<GenericResponse> EjecutaEvaluacionSISMOV2(TB_Evaluacion evaluacion, TB_Cartera cartera, AppUser user, EvaluacionViewModel evaluacionViewModel)
        {
            throw new NotImplementedException(nameof(EjecutaEvaluacionSISMOV2));
        }

        /// <summary>
        /// Writes the XML inputs, locks a PATM working folder, starts the earthquake calculation,
        /// queues it and marks the evaluation EVALUANDO. The lock is released when the process
        /// does not start or when an exception is thrown.
        /// </summary>
        protected virtual async Task<GenericResponse> EjecutaEvaluacionSISMO(TB_Evaluacion evaluacion, TB_Cartera cartera, AppUser user, EvaluacionViewModel evaluacionViewModel)
        {
            //Rutas
            RutasPATM rutas = ConfiguraRutasRegulatorio(user, RAMO.SISMO);
            // Declared outside the try so the catch block can release the locked folder.
            PATM? patm = null;
            try
            {
                XMLService xmlService = new XMLService(_logger, _applicationDbContext);
                //Generamos los XML's
                ArchivosProceso archivosXML;
                // Scopes other than CARTERA or POLIZA return a failure that still carries the
                // text "OK".
                if (evaluacion.Scope == SCOPE_EVALUACION.CARTERA)
                    archivosXML = await xmlService.WriteCartera(cartera, rutas.User, RAMO.SISMO);
                else if (evaluacion.Scope == SCOPE_EVALUACION.POLIZA)
                    archivosXML = await xmlService.WritePoliza(cartera.TipoCartera, evaluacion.Polizas, rutas.User, RAMO.SISMO);
                else
                    return new GenericResponse(false, "OK") { RawData = null };

                // rutas is shared with the PATM object and the config factory. FechaCorte and
                // WorkingPATM are set on it afterwards.
                patm = new PATM(_logger, archivosXML, rutas);
                //Recuperamos la información del cálculo

                ConfigFactory configFactory = new ConfigFactory();
                // The cut-off date is formatted as yyyy-MM-dd, and today's date is used when the
                // evaluation has none. It is set on rutas before rutas is passed to the factory.
                rutas.FechaCorte = (evaluacion.FechaCorte == null ? DateTime.Now.ToString("yyyy-MM-dd") : evaluacion.FechaCorte.Value.ToString("yyyy-MM-dd"));
                patm.configCalculo = configFactory.GetConfigCalculo(CORE_EVALUACION.PATM, RAMO.SISMO, cartera.TipoCartera, evaluacion.TipoEvaluacion, rutas, archivosXML, TIPO_PROCESO.L, 1);

                //Blocking PATM by user
                rutas.WorkingPATM = patm.BlockPATM();
                // A null folder means no lock was taken, so there is nothing to release before
                // returning.
                if (rutas.WorkingPATM == null)
                    return new GenericResponse(false, "PATM no encontrado para la evaluación.");

                // The working directory is known only after the lock succeeds. Old results are
                // cleared before Calcula starts the process.
                patm.configCalculo.WorkingDirectory = rutas.WorkingPATM;
                patm.RebootCarpetaResultados();
                var pid = patm.Calcula();

                // A PID of 0 means no process started, so the lock is released and nothing is
                // queued.
                if (pid == 0)
                {
                    if (patm != null)
                    {
                        if (!string.IsNullOrEmpty(rutas.WorkingPATM))
                            patm.UnblockPATM(rutas.WorkingPATM);
                    }
                    return new GenericResponse(false, CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO")) { RawData = null };
                }

                //Out Queue Server
                if (await queueService.SetQueue(new TB_Queue
                {
                    AppUserId = user.Id,
                    CarteraId = cartera.CarteraId,
                    FechaInicio = DateTime.Now,
                    PATM = rutas.WorkingPATM,
                    ProcesoPID = pid,
                    ReferenceId = evaluacion.EvaluacionId,
                    Tipo = TIPO_QUEUE.CALCULO,
                    Ramo = RAMO.SISMO,
                    TipoCartera = TIPO_CARTERA.REGULATORIA,
                    Core = CORE_EVALUACION.PATM
                }))
                {
                    //Cambio de estatus
                    evaluacion.AppUserId = user.Id;
                    // The status change and the save happen only after the queue entry was
                    // accepted.
                    evaluacion.Estatus = ESTATUS_EVALUACION.EVALUANDO;
                    await UpdateEvaluacion(evaluacion);
                    return new GenericResponse(true, "Cálculo Ejecutandose.") { RawData = null };
                }

                // Reached when SetQueue returns false. The started process and the locked folder
                // are left as they are.
                return new GenericResponse(false, CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO")) { RawData = null };
            }
            catch (Exception ex)
            {
                //Desbloqueamos - solo en caso de error.
                if (patm != null)
                {
                    // A folder is released only when a path was recorded in rutas.WorkingPATM.
                    if (!string.IsNullOrEmpty(rutas.WorkingPATM))
                        patm.UnblockPATM(rutas.WorkingPATM);
                }

                // The two XML service exceptions return their own message without logging. Any
                // other exception is logged and gets a generic message.
                switch (ex)
                {
                    case XmlServicePolizaException:
                        return new GenericResponse(false, ex.Message) { RawData = null };
                    case XmlServiceCarteraException:
                        return new GenericResponse(false, ex.Message) { RawData = null };
                    default:
                        _logger.LogError(ex, "Error al evaluar.");
                        return new GenericResponse(false, "Ha ocurrido un error desconocido. Por favor, contacte a WELTEZO.") { RawData = null };
                }
            }
        }

        /// <summary>
        /// Same steps as the earthquake run with RAMO.HIDRO: write the XML, lock a folder, clear
        /// old results, start the process, queue it and mark the evaluation EVALUANDO. The folder
        /// is released on a PID of 0 or on an exception.
        /// </summary>
        protected virtual async Task<GenericResponse> EjecutaEvaluacionHIDRO(TB_Evaluacion evaluacion, TB_Cartera cartera, AppUser user, EvaluacionViewModel evaluacionViewModel)
        {
            PATM? patm = null;
            //Rutas
            RutasPATM rutas = ConfiguraRutasRegulatorio(user, RAMO.HIDRO);
            try
            {
                XMLService xmlService = new XMLService(_logger, _applicationDbContext);
                //Generamos los XML's
                ArchivosProceso archivosXML;
                // As in the earthquake run, scopes other than CARTERA or POLIZA return a failure
                // whose message is "OK".
                if (evaluacion.Scope == SCOPE_EVALUACION.CARTERA)
                    archivosXML = await xmlService.WriteCartera(cartera, rutas.User, RAMO.HIDRO);
                else if (evaluacion.Scope == SCOPE_EVALUACION.POLIZA)
                    archivosXML = await xmlService.WritePoliza(cartera.TipoCartera, evaluacion.Polizas, rutas.User, RAMO.HIDRO);
                else
                    return new GenericResponse(false, "OK") { RawData = null };

                patm = new PATM(_logger, archivosXML, rutas);
                //Recuperamos la información del cálculo
                ConfigFactory configFactory = new ConfigFactory();
                // Same cut-off formatting and same default to today as the earthquake run.
                rutas.FechaCorte = (evaluacion.FechaCorte == null ? DateTime.Now.ToString("yyyy-MM-dd") : evaluacion.FechaCorte.Value.ToString("yyyy-MM-dd"));
                patm.configCalculo = configFactory.GetConfigCalculo(CORE_EVALUACION.PATM, RAMO.HIDRO, cartera.TipoCartera, evaluacion.TipoEvaluacion, rutas, archivosXML, TIPO_PROCESO.L, 1);

                //Blocking PATM by user
                rutas.WorkingPATM = patm.BlockPATM();
                // No lock was taken, so nothing is released.
                if (rutas.WorkingPATM == null)
                    return new GenericResponse(false, "PATM no encontrado para la evaluación.");

                patm.configCalculo.WorkingDirectory = rutas.WorkingPATM;
                //Delete previous results
                patm.RebootCarpetaResultados();
                var pid = patm.Calcula();

                // The same PID-0 release as the earthquake run. Nothing is queued.
                if (pid == 0)
                {
                    if (patm != null)
                    {
                        if (!string.IsNullOrEmpty(rutas.WorkingPATM))
                            patm.UnblockPATM(rutas.WorkingPATM);
                    }
                    return new GenericResponse(false, CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO")) { RawData = null };
                }

                //Out Queue Server
                if (await queueService.SetQueue(new TB_Queue
                {
                    AppUserId = user.Id,
                    CarteraId = cartera.CarteraId,
                    FechaInicio = DateTime.Now,
                    PATM = rutas.WorkingPATM,
                    ProcesoPID = pid,
                    ReferenceId = evaluacion.EvaluacionId,
                    Tipo = TIPO_QUEUE.CALCULO,
                    Ramo = RAMO.HIDRO,
                    TipoCartera = TIPO_CARTERA.REGULATORIA,
                    Core = CORE_EVALUACION.PATM
                }))
                {
                    //Cambio de estatus
                    evaluacion.AppUserId = user.Id;
                    evaluacion.Estatus = ESTATUS_EVALUACION.EVALUANDO;
                    await UpdateEvaluacion(evaluacion);
                    return new GenericResponse(true, "Cálculo Ejecutandose.") { RawData = null };
                }

                // Reached when SetQueue returns false. Here too the process and the lock are left
                // in place.
                return new GenericResponse(false, CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO")) { RawData = null };
            }
            catch (Exception ex)
            {
                //Desbloqueamos
                if (patm != null)
                {
                    if (!string.IsNullOrEmpty(rutas.WorkingPATM))
                        patm.UnblockPATM(rutas.WorkingPATM);
                }

                // The same split as the earthquake run: XML service errors return their message,
                // and all others are logged with a generic message.
                switch (ex)
                {
                    case XmlServicePolizaException:
                        return new GenericResponse(false, ex.Message) { RawData = null };
                    case XmlServiceCarteraException:
                        return new GenericResponse(false, ex.Message) { RawData = null };
                    default:
                        _logger.LogError(ex, "Error al evaluar.");
                        return new GenericResponse(false, "Ha ocurrido un error desconocido. Por favor, contacte a WELTEZO.") { RawData = null };
                }
            }
        }

        public async Task<GenericResponse> ExportaInformacion(int carteraId, int evaluacionId)
        {
            // The portfolio is loaded with its Polizas, but a missing portfolio is not checked
            // here. Only the evaluation is checked.
            TB_Cartera cartera = await _applicationDbContext.TB_Cartera.Include(i => i.Polizas).FirstOrDefaultAsync(i => i.CarteraId == carteraId);
            TB_Evaluacion evaluacion = await _applicationDbContext.TB_Evaluacion.FirstOrDefaultAsync(i => i.EvaluacionId == evaluacionId);
            if (evaluacion == null)
                return new GenericResponse(false, "No existe evaluación.") { RawData = null };

            // Mensaje is overwritten with the evaluation's Identificador, replacing whatever
            // message the export set.
            GenericResponse response = await ExportaInformacion(cartera, evaluacion.Polizas);
            response.Mensaje = evaluacion.Identificador;
            return response;
        }

        /// <summary>
        /// Returns null, not a failure response, when no policy has the given id, so callers must
        /// check for null.
        /// </summary>
        public async Task<GenericResponse> ExportaInformacion(int polizas)
        {
            TB_Poliza poliza = await _applicationDbContext.TB_Poliza.FirstOrDefaultAsync(i => i.PolizaId == polizas);
            GenericResponse? response = null;

            if(poliza != null)
            {
                response = await ExportaInformacion(poliza);
                if (poliza != null)
                    response.Mensaje = poliza.NumPoliza;
            }

            return response;
        }

        public async Task<GenericResponse> ExportaInformacion(TB_Poliza poliza)
        {
            // A fresh GUID folder under the system temp path holds the generated XLSX files. The
            // Exists check clears it in the unlikely case that it is already there.
            string tempDir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            if (Directory.Exists(tempDir))
                Directory.Delete(tempDir, true);
            Directory.CreateDirectory(tempDir);

            XLSXService xlsxService = new XLSXService(_logger, _applicationDbContext);

            // A missing config returns here after the temp folder was already created.
            if (string.IsNullOrEmpty(poliza.ValidationResumen))
                return new GenericResponse() { Success = false, Mensaje = "No se ha encontrado la configuración." };
            var ConfigValidacion = TariffConfig.Deserialize(poliza.ValidationResumen);
            TIPO_CARTERA TipoCartera = ConfigValidacion.Tipo_Resultados;

            ArchivosProceso archivosProceso;

            // Regulatory policies pass their own Ramo to the writer. Every other type passes 0 in
            // that position.
            if (TipoCartera == TIPO_CARTERA.REGULATORIA)
                archivosProceso = await xlsxService.WritePoliza(poliza.PolizaId, tempDir, poliza.Ramo, TipoCartera);
            else
                archivosProceso = await xlsxService.WritePoliza(poliza.PolizaId, tempDir, 0, TipoCartera);

            // GetTempFileName creates an empty file. Opening it in Update mode starts a new
            // archive in it.
            string tempZipFile = Path.GetTempFileName();
            using (var zip = ZipFile.Open(tempZipFile, ZipArchiveMode.Update))
            {
                // Each of the two files is added only when its path is set, and it is stored under
                // its bare file name with no folders.
                if (!string.IsNullOrEmpty(archivosProceso.Path_Independiente))
                    zip.CreateEntryFromFile(archivosProceso.Path_Independiente, Path.GetFileName(archivosProceso.Path_Independiente), CompressionLevel.Optimal);

                if (!string.IsNullOrEmpty(archivosProceso.Path_Colectiva))
                    zip.CreateEntryFromFile(archivosProceso.Path_Colectiva, Path.GetFileName(archivosProceso.Path_Colectiva), CompressionLevel.Optimal);
            }

            // The returned stream is open on the zip file, so the caller owns it and must dispose
            // it. Neither the zip nor the temp folder is deleted here.
            return new GenericResponse() { Success = true, RawData = new FileStream(tempZipFile, FileMode.Open, FileAccess.Read) };
        }
    }
}
