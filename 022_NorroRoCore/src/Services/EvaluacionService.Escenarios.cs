/*
 * Exports carteras as zipped XLSX files, starts external PATM calculation processes for updated
 * carteras and for hazard scenarios, and keeps cartera monitoring entries in the process queue.
 * Both calculation methods follow the same order: they post a start notification, write the input
 * XML, reserve a PATM working folder with BlockPATM, start the process, record its pid and folder
 * in a CALCULO queue entry, and only then mark the evaluation EVALUANDO. If a step fails after the
 * folder is reserved, the methods release the folder and delete the input files they wrote, which
 * is the same cleanup LiberaPATM performs. The queue, notification and database services are
 * shared instance state used by every method here.
 */
using Microsoft.AspNetCore.Identity;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using NorroRo.Calculo;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.Exceptions;
using NorroRo.Common.ViewsModels;
using NorroRo.Core.OpenXML;
using NorroRo.Core.XML;
using NorroRo.Database;
using NorroRo.Database.Models.Entity;
using NorroRo.Input;
using NorroRo.Locale;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;

namespace NorroRo.Core.Services
{
    using WELTEZO.WebAuth.Models.Entities;

    public partial class EvaluacionService : BaseService, IEvaluacionService
    {
        public async Task<GenericResponse> ExportaInformacion(TB_Cartera cartera, int[] polizas = null)
        {
            ArchivosProceso archivosProcesoRegulatorias = null;

            // A fresh GUID folder keeps concurrent exports apart, because each writer puts its
            // files straight into this folder and the zip is built from their paths.
            string tempDir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            if (Directory.Exists(tempDir)) Directory.Delete(tempDir, true);
            Directory.CreateDirectory(tempDir);

            // ramos stays null for non-regulatory carteras, so the later checks read ramos only
            // after testing the cartera type or null.
            List<RAMO> ramos = null;
            XLSXService xlsxService = new XLSXService(_logger, _applicationDbContext);

            ArchivosProceso archivosProceso;

            if (polizas == null || polizas.Length == 0)
            {
                if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA)
                {
                    // Several ramos in a colectiva cartera produce two exports, one for
                    // SISMO and one for HIDRO, instead of one export for the single
                    // ramo found.
                    ramos = cartera.Polizas.GroupBy(i => i.Ramo).Select(i => i.Key).Distinct().ToList();
                    if (ramos.Count() > 1)
                    {
                        // Earthquake files go in the root folder and flood files in a HIDRO
                        // subfolder, because both writers can produce files with the same names.
                        archivosProceso = await xlsxService.WriteCartera(cartera, tempDir, RAMO.SISMO);
                        archivosProcesoRegulatorias = await xlsxService.WriteCartera(cartera, Path.Combine(tempDir, RAMO.HIDRO.ToString()), RAMO.HIDRO);
                    }
                    else
                    {
                        // With exactly one ramo the export uses that ramo. For example, a cartera
                        // whose policies are all HIDRO writes only HIDRO files, and
                        // archivosProcesoRegulatorias stays null.
                        archivosProceso = await xlsxService.WriteCartera(cartera, tempDir, ramos.First());
                    }
                }
                else
                    archivosProceso = await xlsxService.WriteCartera(cartera, tempDir);
            }
            else
            {
                if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA)
                {
                    // Only the selected policy ids count here, so a regulatory cartera that holds
                    // both ramos still gives a single export when the selection covers one ramo.
                    ramos = cartera.Polizas.Where(i => polizas.Contains(i.PolizaId)).GroupBy(i => i.Ramo).Select(i => i.Key).ToList();
                    // With more than one ramo, the selected policies are written once per ramo.
                    if (ramos.Count() > 1)
                    {
                        archivosProceso = await xlsxService.WritePoliza(cartera, polizas, tempDir, RAMO.SISMO);
                        archivosProcesoRegulatorias = await xlsxService.WritePoliza(cartera, polizas, Path.Combine(tempDir, RAMO.HIDRO.ToString()), RAMO.HIDRO);
                    }
                    else
                    {
                        archivosProceso = await xlsxService.WritePoliza(cartera, polizas, tempDir, ramos.First());
                    }
                }
                else
                    archivosProceso = await xlsxService.WritePoliza(cartera, polizas, tempDir, RAMO.NA);
            }

            // The empty-output check covers ACTUALIZADA carteras and single-ramo regulatory
            // exports. A result with neither an independent nor a collective file means nothing
            // was written, so no zip is built.
            if (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA || (ramos != null && ramos.Count == 1))
            {
                if (string.IsNullOrEmpty(archivosProceso.Path_Independiente)
                    && string.IsNullOrEmpty(archivosProceso.Path_Colectiva))
                    return new GenericResponse { Success = false, Mensaje = "No se ha generado ningún archivo." };
            }
            // In a two-ramo export, only the HIDRO result decides failure at this point. Empty
            // SISMO paths are simply skipped when the zip is filled.
            if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA && ramos.Count > 1)
            {
                if (string.IsNullOrEmpty(archivosProcesoRegulatorias.Path_Independiente)
                    && string.IsNullOrEmpty(archivosProcesoRegulatorias.Path_Colectiva))
                    return new GenericResponse { Success = false, Mensaje = "No se ha generado ningún archivo." };
            }

            // GetTempFileName creates the file on disk, and the archive is then opened over it in
            // Update mode so that entries can be added to it.
            string tempZipFile = Path.GetTempFileName();
            using (ZipArchive zip = ZipFile.Open(tempZipFile, ZipArchiveMode.Update))
            {
                // Each entry is named after its file. The flood files of a two-ramo export bear
                // the earthquake files' names, so they are written and zipped in a HIDRO folder.
                if (!string.IsNullOrEmpty(archivosProceso.Path_Independiente))
                    zip.CreateEntryFromFile(archivosProceso.Path_Independiente, Path.GetFileName(archivosProceso.Path_Independiente), CompressionLevel.Optimal);
                if (!string.IsNullOrEmpty(archivosProceso.Path_Colectiva))
                    zip.CreateEntryFromFile(archivosProceso.Path_Colectiva, Path.GetFileName(archivosProceso.Path_Colectiva), CompressionLevel.Optimal);

                // The second result exists only for two-ramo regulatory exports. Prefixing its
                // entries with "HIDRO/" keeps them from colliding with the same-named earthquake
                // entries at the zip root.
                if (archivosProcesoRegulatorias != null)
                {
                    if (!string.IsNullOrEmpty(archivosProcesoRegulatorias.Path_Independiente))
                        zip.CreateEntryFromFile(archivosProcesoRegulatorias.Path_Independiente, RAMO.HIDRO + "/" + Path.GetFileName(archivosProcesoRegulatorias.Path_Independiente), CompressionLevel.Optimal);
                    if (!string.IsNullOrEmpty(archivosProcesoRegulatorias.Path_Colectiva))
                        zip.CreateEntryFromFile(archivosProcesoRegulatorias.Path_Colectiva, RAMO.HIDRO + "/" + Path.GetFileName(archivosProcesoRegulatorias.Path_Colectiva), CompressionLevel.Optimal);
                }
            }

            // The caller receives an open read stream on the zip and must dispose it. Neither the
            // zip file nor the temp folder is deleted here.
            return new GenericResponse
            {
                Success = true,
                RawData = new FileStream(tempZipFile, FileMode.Open, FileAccess.Read)
            };
        }

        protected virtual async Task<GenericResponse> EjecutaEvaluacionActualizada(TB_Evaluacion evaluacion, TB_Cartera cartera, AppUser user, EvaluacionViewModel evaluacionViewModel)
        {
            RutasPATM rutas = ConfiguraRutas(user);
            // The cut-off date is passed to PATM as yyyy-MM-dd text. When the evaluation has no
            // date, today's date is used, and CheckFechaCorte below uses the same fallback.
            rutas.FechaCorte = (evaluacion.FechaCorte == null) ? DateTime.Now.ToString("yyyy-MM-dd") : evaluacion.FechaCorte.Value.ToString("yyyy-MM-dd");

            // These three start as null so that the catch block can tell which helpers were
            // created, and therefore which files exist in the working folder to clean up.
            PeriodoRetorno? periodos = null;
            Temporalidades? temp = null;
            PATM? patm = null;
            try
            {
                // This assigns the shared carteraService field, not a local variable, so the
                // instance keeps this service after the call.
                carteraService = new CarteraService(_logger, _applicationDbContext);

                bool validacionExhaustiva = await new ConfigurationService(_logger, _applicationDbContext).GetConfigValidateExhaustive();
                // The non-short-circuit & means PolizasInvalidas is always awaited. The evaluation
                // is rejected only when invalid policies exist and exhaustive validation is
                // switched on.
                if(await carteraService.PolizasInvalidas(evaluacion.CarteraId, evaluacion.Polizas) > 0 & validacionExhaustiva)
                    return new GenericResponse(false, CultureHelper.GetValue("ERROR_POLIZAS_INVALIDAS")) { RawData = null };
                DataBaseResponse response = await carteraService.CheckFechaCorte(evaluacion.FechaCorte == null ? DateTime.Now : evaluacion.FechaCorte.Value, evaluacion.CarteraId, evaluacion.Polizas);

                if (!response.Success) return new GenericResponse(false, response.Mensaje) { RawData = null };

                // Ramos comes from the whole cartera or only from the chosen policies. It later
                // selects the calculation configuration and is stored on the queue entry.
                if (evaluacion.Polizas == null || evaluacion.Polizas.Length == 0)
                    evaluacion.Ramos = await carteraService.GetRamosCartera(evaluacion.CarteraId);
                else
                    evaluacion.Ramos = await carteraService.GetRamosCartera(evaluacion.CarteraId, evaluacion.Polizas);

                // FechaFinalizacion is set to MinValue to mark the run as not finished. Both dates
                // are saved by UpdateEvaluacion only after the process is queued.
                evaluacion.FechaEvaluacion = DateTime.Now;
                evaluacion.FechaFinalizacion = DateTime.MinValue;
                response = await notificationService.SetNotificacion(new TB_Notificacion { FechaCreacion = DateTime.Now, Mensaje = "Inicializando el cálculo. Espere, por favor.", IdReferencia = evaluacion.EvaluacionId, CarteraId = evaluacion.CarteraId, TipoNotificacion = TIPO_NOTIFICATION.INFO });
                // The calculation goes ahead only if the start notification was stored. Otherwise
                // the method falls through to the generic not-executed error.
                if (response.dataBaseState == DataBaseState.OK)
                {
                    XMLService xmlService = new XMLService(_logger, _applicationDbContext);
                    ArchivosProceso archivosXML;
                    // A CARTERA scope writes the whole cartera. A POLIZA scope writes only the
                    // listed policies with RAMO.NA. Any other scope returns an unsuccessful
                    // response before a folder is reserved.
                    if (evaluacion.Scope == SCOPE_EVALUACION.CARTERA)
                        archivosXML = await xmlService.WriteCartera(cartera, rutas.User);
                    else if (evaluacion.Scope == SCOPE_EVALUACION.POLIZA)
                        archivosXML = await xmlService.WritePoliza(cartera.TipoCartera, evaluacion.Polizas, rutas.User, RAMO.NA);
                    else
                        return new GenericResponse(false, "OK") { RawData = null };
                    patm = new PATM(_logger, archivosXML, rutas);
                    ConfigFactory configFactory = new ConfigFactory();
                    // This flag is set on rutas before GetConfigCalculo, which receives rutas.
                    rutas.ResultadosRegulatorios = evaluacion.Regulatoria == ESTATUS.ACTIVO;

                    patm.configCalculo = configFactory.GetConfigCalculo(CORE_EVALUACION.PATM, evaluacion.Ramos, cartera.TipoCartera, evaluacion.TipoEvaluacion, rutas, archivosXML, TIPO_PROCESO.L, 1);
                    // BlockPATM reserves a working folder. A null result means no folder was
                    // obtained, so the method stops before writing anything, and no cleanup is
                    // needed.
                    rutas.WorkingPATM = patm.BlockPATM();

                    if (rutas.WorkingPATM == null) return new GenericResponse(false, @$"PATM no encontrado para la evaluación.");
                    patm.configCalculo.WorkingDirectory = rutas.WorkingPATM;
                    // Only ACTUALIZADA carteras get the temporalidades file, which is written only
                    // from the first entry if one exists, and the ADV return-period file. Both go
                    // into the reserved folder, which is why every cleanup path deletes them from
                    // it.
                    if (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA)
                    {
                        Temporalidad? temporalidades = evaluacion.Temporalidades.FirstOrDefault();
                        if (temporalidades != null)
                        {
                            temp = new Temporalidades(_logger);
                            temp.EscribeTemporalidad(temporalidades.Temporalidades, rutas.WorkingPATM);
                        }
                        periodos = new PeriodoRetorno(_logger);
                        periodos.MakeArchivoADV(rutas.WorkingPATM, evaluacion.Periodos);
                    }
                    // The results folder is reset before the process starts, so outputs left from
                    // a previous run in this folder are not mixed in.
                    patm.RebootCarpetaResultados();
                    int pid = patm.Calcula();
                    // A pid of 0 means the calculation process did not start. The folder is
                    // released, its input files are removed and nothing is queued.
                    if (pid == 0)
                    {
                        // Cleanup runs in the same order as in the catch block: release the
                        // folder, then delete the temporalidades and ADV files. Each step runs
                        // only if its helper was created.
                        if (patm != null)
                        {
                            if (!string.IsNullOrEmpty(rutas.WorkingPATM)) patm.UnblockPATM(rutas.WorkingPATM);
                        }

                        if (temp != null)
                        {
                            if (!string.IsNullOrEmpty(rutas.WorkingPATM)) temp.EliminaTemporalidad(rutas.WorkingPATM);
                        }

                        if (periodos != null)
                        {
                            if (!string.IsNullOrEmpty(rutas.WorkingPATM)) periodos.DeleteArchivoADV(rutas.WorkingPATM);
                        }
                        return new GenericResponse(false, CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO")) { RawData = null };
                    }

                    // The queue entry is always stored as ACTUALIZADA, whatever the cartera type.
                    if (await queueService.SetQueue(new TB_Queue
                    {
                        AppUserId = user.Id,
                        CarteraId = cartera.CarteraId,
                        FechaInicio = DateTime.Now,
                        PATM = rutas.WorkingPATM,
                        ProcesoPID = pid,
                        ReferenceId = evaluacion.EvaluacionId,
                        Tipo = TIPO_QUEUE.CALCULO,
                        Ramo = evaluacion.Ramos,
                        TipoCartera = TIPO_CARTERA.ACTUALIZADA,
                        Core = CORE_EVALUACION.PATM
                    }))
                    {
                        // The evaluation is marked EVALUANDO and saved only after the queue entry
                        // exists, so a saved EVALUANDO status always has a queued process behind
                        // it.
                        evaluacion.AppUserId = user.Id;
                        evaluacion.Estatus = ESTATUS_EVALUACION.EVALUANDO;
                        await UpdateEvaluacion(evaluacion);
                        await notificationService.SetNotificacion(new TB_Notificacion { FechaCreacion = DateTime.Now, Mensaje = "Cálculo ejecutandose.", IdReferencia = evaluacion.EvaluacionId, CarteraId = evaluacion.CarteraId, TipoNotificacion = TIPO_NOTIFICATION.INFO });
                        return new GenericResponse(true, "Cálculo Ejecutandose.") { RawData = null };
                    }
                }
                return new GenericResponse(false, CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO")) { RawData = null };
            }
            catch (Exception ex)
            {
                // The exception may occur before BlockPATM or before the folder is assigned. The
                // IsNullOrEmpty guards skip cleanup when no folder was reserved.
                if (patm != null)
                {
                    if (!string.IsNullOrEmpty(rutas.WorkingPATM)) patm.UnblockPATM(rutas.WorkingPATM);
                }

                if (temp != null)
                {
                    if (!string.IsNullOrEmpty(rutas.WorkingPATM)) temp.EliminaTemporalidad(rutas.WorkingPATM);
                }

                if (periodos != null)
                {
                    if (!string.IsNullOrEmpty(rutas.WorkingPATM)) periodos.DeleteArchivoADV(rutas.WorkingPATM);
                }

                // XML writer exceptions for a policy or a cartera pass their own message to the
                // user. Every other exception is logged and replaced with a generic message.
                if (ex is XmlServicePolizaException)
                {
                    return new GenericResponse(false, ex.Message) { RawData = null };
                }

                if (ex is XmlServiceCarteraException)
                {
                    return new GenericResponse(false, ex.Message) { RawData = null };
                }

                _logger.LogError(ex, "Error al evaluar.");
                return new GenericResponse(false, "Ha ocurrido un error desconocido. Por favor, contacte a WELTEZO.") { RawData = null };
            }
        }

        public GenericResponse GuardaArchivoEscenario(byte[] streamedFileContent, string extension = "")
        {
            // The name given by GetTempFileName is reused with ".tmp" removed and the extension
            // appended. For example, "tmpA1B2.tmp" with ".zip" becomes "tmpA1B2.zip". The empty
            // .tmp file itself is left in place.
            string tempFile = (Path.GetTempFileName()).Replace(".tmp", "") + (String.IsNullOrEmpty(extension) ? "" : extension);
            try
            {
                // FileMode.Create creates the file, or truncates it if a file with the new name
                // already exists.
                using (var stream = new FileStream(tempFile, FileMode.Create, FileAccess.Write))
                {
                    stream.Write(streamedFileContent, 0, streamedFileContent.Length);
                }

                // RawData carries the written path for the next step, such as the zip date check
                // below.
                return new GenericResponse { Success = true, RawData = tempFile };
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error al escribir archivo del escenario.");
                // The failure response sets only Mensaje and leaves Success at its default.
                return new GenericResponse { Mensaje = @"Error al escribir archivo del escenario." };
            }
        }

        public GenericResponse CheckCreationDateAMEFileEscenario(string pathZip)
        {
            try
            {
                DateTime creationDateAME = DateTime.MinValue;

                using (var zip = ZipFile.OpenRead(pathZip))
                {
                    // Every entry overwrites the value, so the result is the LastWriteTime of the
                    // last entry, not the latest one. An archive with no entries returns
                    // DateTime.MinValue.
                    foreach (var entry in zip.Entries)
                    {
                        // .DateTime drops the offset and keeps the clock time as stored in the
                        // entry.
                        creationDateAME = entry.LastWriteTime.DateTime;
                    }
                }

                return new GenericResponse { Success = true, RawData = creationDateAME };
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error al escribir archivo del escenario.");
                return new GenericResponse { Mensaje = @"Error al leer el contenido del archivo del escenario." };
            }
        }

        public virtual async Task<GenericResponse> EliminarEvaluacionMonitoreoCola(AppUser user, int carteraId)
        {
            // All CARTERA_MONITOREANDO entries for this cartera are fetched and deleted together.
            var queue = await queueService.GetProcesosQueue(new List<TIPO_QUEUE>() { TIPO_QUEUE.CARTERA_MONITOREANDO }, carteraId);
            if (await queueService.DeleteQueue(queue))
            {
                return new GenericResponse(true, "Monitoreo removido.") { RawData = null };
            }

            return new GenericResponse(false, "Cartera en monitoreo.") { RawData = null };
        }

        public virtual async Task<bool> ExisteEvaluacionMonitoreoCola(AppUser user, int carteraId)
        {
            int exist = await queueService.CountProcesosQueue(new List<TIPO_QUEUE>() { TIPO_QUEUE.CARTERA_MONITOREANDO }, carteraId);
            return exist > 0;
        }

        public virtual async Task<GenericResponse> AgregaEvaluacionMonitoreoCola(AppUser user, int carteraId)
        {
            int exist = await queueService.CountProcesosQueue(new List<TIPO_QUEUE>() { TIPO_QUEUE.CARTERA_MONITOREANDO }, carteraId);
            // This check allows at most one monitoring entry per cartera. A second request is
            // refused with the same message that a successful add returns, but with Success false.
            if (exist > 0) return new GenericResponse(false, "Cartera en monitoreo.") { RawData = null }; ;

            // Monitoring entries have no PATM folder or pid, and they use Core NA. ReferenceId
            // repeats the cartera id because there is no evaluation to refer to.
            if (await queueService.SetQueue(new TB_Queue
            {
                AppUserId = user.Id,
                CarteraId = carteraId,
                FechaInicio = DateTime.Now,
                ReferenceId = carteraId,
                Tipo = TIPO_QUEUE.CARTERA_MONITOREANDO,
                Core = CORE_EVALUACION.NA
            }))
            {
                return new GenericResponse(true, "Cartera en monitoreo.") { RawData = null };
            }

            return new GenericResponse(false, "Error al colocar la cartera en cola de monitoreo.") { RawData = null };
        }

        public virtual async Task<GenericResponse> EjecutaEvaluacionEscenario(int evaluacionId, AppUser user, 
            ItemAmenaza amenaza, string pathEscenario, bool fileEventDirect = false)
        {
            RutasPATM rutas = ConfiguraRutas(user);

            PATM? patm = null;
            // Unless the caller already placed the event file, the AME file for the hazard is
            // fetched into the events path first. This call is outside the try block, so its
            // exceptions are not caught here.
            if (!fileEventDirect)
            {
                GenericResponse evento = await _amenazaService.GetAMEFile(amenaza, rutas.PathEventos);
                if (!evento.Success) return evento;
            }
            try
            {
                TB_Evaluacion evaluacion = await _applicationDbContext.TB_Evaluacion.Where(i => i.EvaluacionId == evaluacionId).FirstOrDefaultAsync();
                if (evaluacion == null)
                    return new GenericResponse(false, "No existe evaluación.") { RawData = null };
                evaluacion.FechaEvaluacion = DateTime.Now;
                evaluacion.FechaFinalizacion = DateTime.MinValue;
                DataBaseResponse response = await notificationService.SetNotificacion(new TB_Notificacion { FechaCreacion = DateTime.Now, Mensaje = "Inicializando el cálculo. Espere, por favor.", IdReferencia = evaluacion.EvaluacionId, CarteraId = evaluacion.CarteraId, TipoNotificacion = TIPO_NOTIFICATION.INFO });
                if (response.dataBaseState == DataBaseState.OK)
                {
                    CarteraService carteraService = new CarteraService(_logger, _applicationDbContext);
                    // The cartera is read from the RawData of GetCarteraAsync. Its TipoCartera
                    // selects the configuration, and its id goes on the queue entry.
                    TB_Cartera cartera = ((GenericResponse)await carteraService.GetCarteraAsync(evaluacion.CarteraId)).RawData as TB_Cartera;
                    XMLService xmlService = new XMLService(_logger, _applicationDbContext);
                    // The XML covers the whole cartera, restricted to the hazard's ramo.
                    ArchivosProceso archivosXML = await xmlService.WriteCartera(evaluacion.CarteraId, amenaza.Ramo, rutas.User);
                    patm = new PATM(_logger, archivosXML, rutas);
                    ConfigFactory configFactory = new ConfigFactory();
                    // The scenario path is set on archivosXML before GetConfigCalculo, which
                    // receives it.
                    archivosXML.Path_Escenario = amenaza.RutaAME;
                    rutas.FechaCorte = (evaluacion.FechaCorte == null) ? DateTime.Now.ToString("yyyy-MM-dd") : evaluacion.FechaCorte.Value.ToString("yyyy-MM-dd");
                    patm.configCalculo = configFactory.GetConfigCalculo(CORE_EVALUACION.PATM, amenaza.Ramo, cartera.TipoCartera, evaluacion.TipoEvaluacion, rutas, archivosXML, TIPO_PROCESO.L, 1);

                    // The working directory and the scenario flag are assigned before the null
                    // check. No temporalidades or ADV files are written here, so only the folder
                    // needs releasing on failure.
                    rutas.WorkingPATM = patm.BlockPATM();
                    patm.configCalculo.WorkingDirectory = rutas.WorkingPATM;
                    patm.CalculoEscenario = true;
                    if (rutas.WorkingPATM == null) return new GenericResponse(false, @$"PATM no encontrado para la evaluación.");

                    patm.RebootCarpetaResultados();
                    int pid = patm.Calcula();
                    if (pid == 0)
                    {
                        if (patm != null)
                        {
                            if (!string.IsNullOrEmpty(rutas.WorkingPATM)) patm.UnblockPATM(rutas.WorkingPATM);
                        }
                        return new GenericResponse(false, CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO")) { RawData = null };
                    }

                    // Unlike the updated-cartera run, this entry leaves TipoCartera unset and
                    // records the hazard's ramo.
                    if (await queueService.SetQueue(new TB_Queue
                    {
                        AppUserId = user.Id,
                        CarteraId = cartera.CarteraId,
                        FechaInicio = DateTime.Now,
                        PATM = rutas.WorkingPATM,
                        ProcesoPID = pid,
                        ReferenceId = evaluacion.EvaluacionId,
                        Tipo = TIPO_QUEUE.CALCULO,
                        Core = CORE_EVALUACION.PATM,
                        Ramo = amenaza.Ramo
                    }))
                    {
                        // The evaluation's ramos are replaced by the scenario's single ramo when
                        // it is saved as EVALUANDO.
                        evaluacion.Ramos = amenaza.Ramo;
                        evaluacion.Estatus = ESTATUS_EVALUACION.EVALUANDO;
                        await UpdateEvaluacion(evaluacion);
                        await notificationService.SetNotificacion(new TB_Notificacion { FechaCreacion = DateTime.Now, Mensaje = "Cálculo ejecutandose.", IdReferencia = evaluacion.EvaluacionId, CarteraId = evaluacion.CarteraId, TipoNotificacion = TIPO_NOTIFICATION.INFO });
                        return new GenericResponse(true, "Cálculo Ejecutandose.") { RawData = null };
                    }
                }
                return new GenericResponse(false, CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO")) { RawData = null };
            }
            catch (Exception ex)
            {
                // Only the folder is released here, because this method writes no temporalidades
                // or ADV files. The response has Success false, even though its text reads "OK".
                if (patm != null)
                {
                    if (!string.IsNullOrEmpty(rutas.WorkingPATM)) patm.UnblockPATM(rutas.WorkingPATM);
                }

                _logger.LogError(ex, "Error al evaluar.");
                return new GenericResponse(false, "OK") { RawData = null };
            }
        }

        /// <summary>
        /// Releases a working folder in one call: it unblocks the folder, then deletes the
        /// temporalidades and ADV files. Fresh helpers are built with only the logger and run every
        /// step, whether or not those files were written.
        /// </summary>
        public void LiberaPATM(string pathPATM)
        {
            PeriodoRetorno periodoRetorno = new PeriodoRetorno(_logger);
            Temporalidades temporalidades = new Temporalidades(_logger);
            PATM Patm = new PATM(_logger);

            Patm.UnblockPATM(pathPATM);
            temporalidades.EliminaTemporalidad(pathPATM);
            periodoRetorno.DeleteArchivoADV(pathPATM);
        }
    }
}
