/*
 * Creates, edits, evaluates and reports on cotizaciones, where each cotización is a TB_Cartera
 * flagged IsAQuote and its id is always that CarteraId. AltaCotizacion parses the incoming XML
 * through ProcesaCotizacion and stores a cartera, one TB_Poliza, its incisos and, for
 * non-independent policies, its capas. It then creates or reuses a TB_Evaluacion through
 * NuevaEvaluacion and starts it with LaunchEvaluationTariff. CalculaCotizacion runs the same last
 * two steps for a stored cotización after validating it. The mutable _evaluacionService field is
 * shared state: most public methods replace it, and NuevaEvaluacion and LaunchEvaluationTariff use
 * whichever instance was assigned last, so it must be set before either runs.
 */
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml;
using Microsoft.Extensions.Logging;
using Microsoft.EntityFrameworkCore;
using NorroRo.Common;
using NorroRo.Common.Resultados;
using NorroRo.Common.Tarificacion;
using NorroRo.Common.ViewsModels;
using Microsoft.Extensions.Configuration;
using WELTEZO.WebAuth.Models.Entities;

namespace NorroRo.Core.Services
{
    /// <summary>
    /// Service behind the tariff API that works on quote carteras; it composes the other services
    /// over a single ApplicationDbContext.
    /// </summary>
    public class ApiTariffServie : BaseService
    {
        /// <summary>
        /// Logger handed on to every helper service built here.
        /// </summary>
        private readonly ILogger _logger;
        /// <summary>
        /// Used only by AltaCotizacion to insert the new cartera.
        /// </summary>
        private readonly CarteraService _carteraService;
        /// <summary>
        /// Loads the poliza tied to a cotización and inserts or updates policies.
        /// </summary>
        private readonly PolizaService _polizaService;
        /// <summary>
        /// Supplies the evaluation core type and the default Recargo and Periodos for new
        /// evaluations.
        /// </summary>
        private readonly ConfigurationService _configurationService;
        /// <summary>
        /// Passed to PML_Services and to the EvaluacionService constructor overload that takes
        /// configuration.
        /// </summary>
        private readonly IConfiguration configuration;
        /// <summary>
        /// Not readonly and not set by the constructor; each public method that evaluates assigns a
        /// fresh instance, and LaunchEvaluationTariff may swap in an EvaluacionRCoreService.
        /// </summary>
        private EvaluacionService _evaluacionService;
        /// <summary>
        /// All helpers receive the same _applicationDbContext instance, so the SaveChangesAsync
        /// calls made directly in this class act on that one shared context.
        /// </summary>
        public ApiTariffServie(IConfiguration configuration, ILogger logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            _logger = logger;
            _carteraService = new CarteraService(_logger, _applicationDbContext);
            _polizaService = new PolizaService(_logger, _applicationDbContext);
            _configurationService = new ConfigurationService(_logger, applicationDbContext);
            this.configuration = configuration;
        }

        /// <summary>
        /// Public entry for editing one inciso sent as XML; the work is done in ProcesaInciso.
        /// </summary>
        public async Task<EdicionResponse> EditaInciso(XmlIncisoModel incisoModel)
        {
            return await ProcesaInciso(incisoModel);
        }
        /// <summary>
        /// Public entry for editing one capa sent as XML; the work is done in ProcesaCapa.
        /// </summary>
        public async Task<EdicionResponse> EditaCapa(XmlCapaModel capaModel)
        {
            return await ProcesaCapa(capaModel);
        }

        /// <summary>
        /// Builds the evaluation report for a cotización. Every missing link (no poliza, no
        /// evaluation, report failure) yields an empty byte array rather than an error, so callers
        /// must treat zero length as no report.
        /// </summary>
        public async Task<byte[]> Reporte(int cotizacionId)
        {
            TIPO_CARTERA tipoCartera = default;

            DataBaseResponse response = await _polizaService.GetPolizaFromQuote(cotizacionId);
            // Ends early with an empty array when the cotización has no poliza.
            if (response.dataBaseState == DataBaseState.NOT_EXIST) return new byte[0];

            TB_Poliza poliza = response.RawData as TB_Poliza;

            _evaluacionService = new EvaluacionService(_logger, _applicationDbContext);
            // ExisteEvaluacionCotizacion returns the evaluation id in RawData, which is why
            // RawData is cast to int on the next call.
            response = await _evaluacionService.ExisteEvaluacionCotizacion(poliza.PolizaId);
            if (response.dataBaseState == DataBaseState.NOT_EXIST)
            {
                return new byte[0];
            }
            response = await _evaluacionService.GetEvaluacion((int)response.RawData);

            TB_Evaluacion evaluacion = response.RawData as TB_Evaluacion;

            // The cartera type stored in the poliza's ValidationResumen decides which kind of
            // report the ReporteService produces.
            tipoCartera = TariffConfig.Deserialize(poliza.ValidationResumen).Tipo_Resultados;

            var responseService = await _evaluacionService.GetEvaluacion(evaluacion.EvaluacionId);
            if (responseService.dataBaseState == DataBaseState.OK)
            {
                // Only EvaluacionId is set on the ResultadosGenerales passed to the report
                // generator.
                var resultados_ = new ResultadosGenerales { EvaluacionId = evaluacion.EvaluacionId };
                var reporteService = new ReporteService(_logger, _applicationDbContext);
                responseService = await reporteService.GeneraReporteEvaluacionCotizacion(resultados_, resultados_.EvaluacionId, tipoCartera);
                if (responseService.dataBaseState == DataBaseState.OK)
                {
                    // On success RawData holds the report bytes.
                    return (byte[])responseService.RawData;
                }
            }
            return new byte[0];
        }

        /// <summary>
        /// Computes the PML for one period of an evaluated cotización. Failures before the
        /// calculation come back with only Mensaje set, so Estatus stays at its default.
        /// </summary>
        public async Task<PMLResult> ObtenPML(ObtenPMLModel pmlModel)
        {
            // Both core types are read on every call and given to PML_Services.
            CORE_EVALUACION coreConfig = await this._configurationService.GetCoreType();
            CORE_EVALUACION coreRHConfig = await this._configurationService.GetRHCoreType();

            PML_Services pML_Services = new PML_Services(_logger, configuration, coreConfig, coreRHConfig);

            // CotizacionId is matched against CarteraId, and carteras that are not quotes are
            // ignored.
            var cartera = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId == pmlModel.CotizacionId && i.IsAQuote);
            if (cartera == null) return new PMLResult { Mensaje = "La cotización no existe." };

            var response = await _polizaService.GetPolizaFromQuote(cartera.CarteraId);
            if (response.dataBaseState == DataBaseState.NOT_EXIST) return new PMLResult { Mensaje = "La cotización no información a evaluar." };

            TB_Poliza poliza = response.RawData as TB_Poliza;

            _evaluacionService = new EvaluacionService(_logger, _applicationDbContext);
            response = await _evaluacionService.ExisteEvaluacionCotizacion(poliza.PolizaId);
            if (response.dataBaseState == DataBaseState.NOT_EXIST)
            {
                return new PMLResult { Mensaje = "La cotización no ha sido evaluada." };
            }
            response = await _evaluacionService.GetEvaluacion((int)response.RawData);

            TB_Evaluacion evaluacion = response.RawData as TB_Evaluacion;

            // Ramo comparison ignores case, and any value other than SISMO maps to HIDRO; for
            // example "sismo" gives RAMO.SISMO while "Hidro" or "AMBOS" both give RAMO.HIDRO. A
            // null Ramo throws on ToUpper.
            ResultPML result = pML_Services.CalculaPML(new PMLRequest { Periodo = pmlModel.Periodo, EvaluacionId = evaluacion.EvaluacionId, Ramo = pmlModel.Ramo.ToUpper() == "SISMO" ? RAMO.SISMO : RAMO.HIDRO });

            // Estatus is 1 on success and 0 otherwise; on failure the three PML figures are zeroed
            // but Mensaje and Periodo are still returned.
            return new PMLResult { Estatus = result.ExitoResult ? 1 : 0, Mensaje = result.Mensaje, Resultado = new PMLItem { Periodo = pmlModel.Periodo, PML_G = result.ExitoResult ? result.Grow : 0, PML_T = result.ExitoResult ? result.Total : 0, PML_R = result.ExitoResult ? result.Retenida : 0 } };
        }

        /// <summary>
        /// Validates a stored cotización, makes sure it has an evaluation and starts it. A user
        /// whose evaluation is already running is refused, and unsupported cartera types throw
        /// instead of returning a message.
        /// </summary>
        public async Task<DetalleCotizacion> CalculaCotizacion(AppUser appUser, int cotizacionId)
        {
            // The configuration overload is used here, and this instance is the one
            // NuevaEvaluacion will call if a new evaluation must be created.
            _evaluacionService = new EvaluacionService(configuration, _logger, _applicationDbContext);
            var reponse = await _evaluacionService.CheckStatusEvaluationTariff(appUser.Id);
            // Only the USUARIO state blocks; any other status lets the evaluation go ahead.
            if (reponse == ESTATUS_CHECK_EVALUACION.USUARIO)
            {
                return (new DetalleCotizacion { Estatus = 0, IDCotizacion = 0, Mensaje = "Ya se encuenta una evaluación ejecutandose." });
            }
            var cartera = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId == cotizacionId && i.IsAQuote);
            if (cartera == null) return new DetalleCotizacion { Mensaje = "La cotización no existe." };

            var response = await _polizaService.GetPolizaFromQuote(cartera.CarteraId);
            if (response.dataBaseState == DataBaseState.NOT_EXIST) return new DetalleCotizacion { Mensaje = "La cotización no información a evaluar." };

            TB_Poliza poliza = response.RawData as TB_Poliza;
            ValidacionService _validationService = new ValidacionService(_logger, _applicationDbContext);
            // An empty ValidationResumen means there is nothing to deserialize, so it is rejected
            // before TariffConfig.Deserialize runs.
            if (string.IsNullOrEmpty(poliza.ValidationResumen))
            {
                return new DetalleCotizacion { Mensaje = $"La cotización no incisos a evaluar." };
            }
            // Only ACTUALIZADA and REGULATORIA are validated and evaluated; the second argument
            // true is passed to both validators.
            TIPO_CARTERA Tipo_Resultados = TariffConfig.Deserialize(poliza.ValidationResumen).Tipo_Resultados;
            if (Tipo_Resultados == TIPO_CARTERA.ACTUALIZADA)
                response = await _validationService.ValidaPolizaActualizada(poliza, true);
            else if (Tipo_Resultados == TIPO_CARTERA.REGULATORIA)
                response = await _validationService.ValidaPolizaRegulatoria(poliza, true);
            else
            {
                // Every other type, CUMULOS and RNV included, ends in the same ArgumentException,
                // which propagates to the caller.
                if (Tipo_Resultados == TIPO_CARTERA.CUMULOS)
                    throw new ArgumentException("El tipo de póliza no es válida.");
                if (Tipo_Resultados == TIPO_CARTERA.RNV)
                    throw new ArgumentException("El tipo de póliza no es válida.");

                throw new ArgumentException("El tipo de póliza no es válida.");
            }

            // When validation fails RawData may carry a List<FieldValidator>; entries of type
            // ERROR become Errores and WARNING become Advertencias, and both lists stay null when
            // RawData is null.
            if (response.dataBaseState != DataBaseState.OK) return new DetalleCotizacion { Mensaje = $"La cotización no es válida. {response.Mensaje}", Errores = response.RawData == null ? null : (response.RawData as List<FieldValidator>).Where(i => i.Tipo == RVALIDACION.ERROR).Select(i => i.Mensaje).ToList(), Advertencias = response.RawData == null ? null : (response.RawData as List<FieldValidator>).Where(i => i.Tipo == RVALIDACION.WARNING).Select(i => i.Mensaje).ToList() };

            // Reuses an existing evaluation of this poliza when there is one, so repeated calls do
            // not create duplicates.
            response = await _evaluacionService.ExisteEvaluacionCotizacion(poliza.PolizaId);
            if (response.dataBaseState == DataBaseState.NOT_EXIST)
            {
                // NuevaEvaluacion puts the new TB_Evaluacion into RawData on success, matching the
                // shape returned by GetEvaluacion in the other branch.
                response = await NuevaEvaluacion(poliza, appUser.Id);
                if (response.dataBaseState == DataBaseState.ERROR) return new DetalleCotizacion { Estatus = 0, Mensaje = "Error al crear la evaluación." };
            }
            else
            {
                response = await _evaluacionService.GetEvaluacion((int)response.RawData);
            }

            // Both branches leave a TB_Evaluacion in RawData for the launch step.
            TB_Evaluacion evaluacion = response.RawData as TB_Evaluacion;

            // Launching may replace _evaluacionService with the RCore implementation, depending on
            // the configured core.
            var generic = await LaunchEvaluationTariff(evaluacion, appUser);
            if (!generic.Success)
            {
                // The returned message includes the text reported by the launch step.
                if (response.dataBaseState == DataBaseState.ERROR || !response.Success) return new DetalleCotizacion { Estatus = 0, Mensaje = $"Error al ejecutar la evaluación. {generic.Mensaje}" };
            }

            // Estatus 1 means the evaluation was launched; the result is read later through
            // GetDetalleCotizacion.
            return new DetalleCotizacion { Ramo = poliza.Ramo.ToString(), Estatus = 1, Mensaje = "La cotización se esta evaluando.", IDCotizacion = cartera.CarteraId };
        }

        /// <summary>
        /// Reports whether the user may start an evaluation: AVAILABLE gives Estatus 1, and any
        /// other status gives Estatus 0.
        /// </summary>
        public async Task<DetalleCotizacion> CheckStatusEvaluationTariff(Guid userId)
        {
            _evaluacionService = new EvaluacionService(_logger, _applicationDbContext);
            var reponse = await _evaluacionService.CheckStatusEvaluationTariff(userId);

            if (reponse == ESTATUS_CHECK_EVALUACION.AVAILABLE)
            {
                return (new DetalleCotizacion { Estatus = 1, Mensaje = "Sin ejecución de una cotización." });
            }

            return (new DetalleCotizacion { Estatus = 0, IDCotizacion = 0, Mensaje = "Evaluación ejecutandose." });
        }

        /// <summary>
        /// Creates a cotización from XML and starts its evaluation at once. Steps run in order:
        /// parse, insert cartera, insert poliza, add incisos and capas, save, mark the poliza
        /// valid, then create or reuse the evaluation and launch it.
        /// </summary>
        public async Task<DetalleCotizacion> AltaCotizacion(AltaCotizacionModel cotizacion, AppUser appUser)
        {
            // Parsing happens before anything is written, so malformed XML leaves no rows behind.
            var info_ = ProcesaCotizacion(cotizacion, appUser.Id);
            if (info_.Estatus == 0)
            {
                return new DetalleCotizacion
                {
                    Estatus = 0,
                    Mensaje = info_.Mensaje
                };
            }

            // New quotes are always ACTUALIZADA; Cartera gets a fresh GUID string and
            // FechaCreacion uses local time.
            TB_Cartera cartera = new TB_Cartera { Estatus = ESTATUS.ACTIVO, IsAQuote = true, TipoCartera = TIPO_CARTERA.ACTUALIZADA, Cartera = Guid.NewGuid().ToString(), AppUserId = appUser.Id, FechaCreacion = DateTime.Now };
            var aux = await _carteraService.AddCartera(cartera);
            if (aux.dataBaseState != DataBaseState.OK)
            {
                return new DetalleCotizacion
                {
                    Estatus = 0,
                    Mensaje = "Ocurrio un error al crear la cotización."
                };
            }

            TB_Poliza poliza = new TB_Poliza();
            // Storing ACTUALIZADA in ValidationResumen is what lets CalculaCotizacion, Reporte and
            // NuevaEvaluacion read the type back later.
            poliza.ValidationResumen = TariffConfig.Serialize(new TariffConfig { Tipo_Resultados = TIPO_CARTERA.ACTUALIZADA });
            // CarteraId is read after AddCartera returned OK, which links the poliza to the new
            // cartera.
            poliza.CarteraId = cartera.CarteraId;
            poliza.AppUserId = appUser.Id;
            poliza.NumPoliza = info_.Cotizacion;
            poliza.FechaInicio = info_.FechaInicio;
            poliza.FechaFin = info_.FechaFin;
            // info_.Ramo was upper-cased in ProcesaCotizacion, so "hidrologico" arrives as
            // "HIDROLOGICO" and maps to HIDRO; unmatched values leave Ramo at its default.
            switch (info_.Ramo)
            {
                case "SISMO":
                    poliza.Ramo = RAMO.SISMO;
                    break;
                case "HIDRO":
                case "HIDROLOGICO":
                    poliza.Ramo = RAMO.HIDRO;
                    break;
                case "AMBOS":
                    poliza.Ramo = RAMO.AMBOS;
                    break;
            }
            // TipoCartera codes from the XML: "3" is INDEPENDIENTE (also the branch
            // ProcesaCotizacion uses for parsing), "1" SEMIAGRUPADA and "2" AGRUPADA; any other
            // code leaves TipoPoliza at its default.
            switch (info_.TipoCartera)
            {
                case "3":
                    poliza.TipoPoliza = TIPO_POLIZA.INDEPENDIENTE;
                    break;
                case "1":
                    poliza.TipoPoliza = TIPO_POLIZA.SEMIAGRUPADA;
                    break;
                case "2":
                    poliza.TipoPoliza = TIPO_POLIZA.AGRUPADA;
                    break;
            }

            // SetPoliza must run before the incisos are built because GetA_XML and GetCapa receive
            // this poliza.
            var response = await _polizaService.SetPoliza(poliza);
            if (response.dataBaseState == DataBaseState.DUPLICATED) return new DetalleCotizacion { Estatus = 0, Mensaje = "La cotización ya existe." };
            if (response.dataBaseState == DataBaseState.ERROR) return new DetalleCotizacion { Estatus = 0, Mensaje = "Error al crear la cotización." };

            var incisoService = new IncisoService(_logger, _applicationDbContext);
            // An independent policy keeps only the first parsed inciso and no capas; every other
            // type stores all incisos and all capas.
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                TB_Inciso inciso = await incisoService.GetA_XML(poliza, info_.Incisos.FirstOrDefault());
                _applicationDbContext.TB_Inciso.Add(inciso);
            }
            else
            {
                foreach (var item in info_.Incisos)
                {
                    TB_Inciso inciso = await incisoService.GetA_XML(poliza, item);
                    await _applicationDbContext.TB_Inciso.AddAsync(inciso);
                }

                var capaService = new CapaService(_logger, _applicationDbContext);
                TB_Capa capa = null;
                foreach (var item in info_.Capas)
                {
                    capa = capaService.GetCapa(poliza, item);
                    await _applicationDbContext.TB_Capa.AddAsync(capa);
                }
            }

            // Incisos and capas are written here in one save; if no rows are written the method
            // reports a save error, even though the cartera and poliza were already stored by
            // their own services.
            if (await _applicationDbContext.SaveChangesAsync() > 0)
            {
                // IsValid is set only after the children are saved, which is what the estatus
                // filters of CountCotizacionesAsync and GetAllCotizaciones use.
                poliza.IsValid = true;
                await _polizaService.UpdatePoliza(poliza);
                // This instance is used only for the running-evaluation check and is replaced two
                // lines later.
                _evaluacionService ??= new EvaluacionService(_logger, _applicationDbContext);
                var reponse = await _evaluacionService.CheckStatusEvaluationTariff(appUser.Id);

                if (reponse == ESTATUS_CHECK_EVALUACION.USUARIO)
                {
                    return (new DetalleCotizacion { Estatus = 0, IDCotizacion = 0, Mensaje = "Ya se encuenta una evaluación ejecutandose." });
                }

                // The configuration overload is assigned before NuevaEvaluacion, which calls this
                // field.
                _evaluacionService = new EvaluacionService(configuration, _logger, _applicationDbContext);
                response = await _evaluacionService.ExisteEvaluacionCotizacion(poliza.PolizaId);
                if (response.dataBaseState == DataBaseState.NOT_EXIST)
                {
                    response = await NuevaEvaluacion(poliza, appUser.Id);
                    if (response.dataBaseState == DataBaseState.ERROR) return new DetalleCotizacion { Estatus = 0, Mensaje = "Error al crear la evaluación." };
                }
                else
                {
                    // Same create-or-reuse branch as CalculaCotizacion, leaving a TB_Evaluacion in
                    // RawData.
                    response = await _evaluacionService.GetEvaluacion((int)response.RawData);
                }

                TB_Evaluacion evaluacion = response.RawData as TB_Evaluacion;

                var generic = await LaunchEvaluationTariff(evaluacion, appUser);
                if (!generic.Success)
                {
                    if (response.dataBaseState == DataBaseState.ERROR || !response.Success) return new DetalleCotizacion { Estatus = 0, Mensaje = $"Error al ejecutar la evaluación. {generic.Mensaje}" };
                }

                return new DetalleCotizacion { Ramo = poliza.Ramo.ToString(), Estatus = 1, Mensaje = "La cotización se esta evaluando.", IDCotizacion = cartera.CarteraId };
            }

            return new DetalleCotizacion { Estatus = 0, Mensaje = "Error al guardar la cotización." };
        }

        /// <summary>
        /// Starts the tariff evaluation for an existing TB_Evaluacion. When the configured core is
        /// RCORE the shared field is replaced by EvaluacionRCoreService, which is assignable to it
        /// as an EvaluacionService; otherwise the instance the caller last assigned is used.
        /// </summary>
        private async Task<GenericResponse> LaunchEvaluationTariff(TB_Evaluacion evaluacion, AppUser appUser)
        {
            CORE_EVALUACION coreConfig = await this._configurationService.GetCoreType();
            if (coreConfig == CORE_EVALUACION.RCORE)
                _evaluacionService = new EvaluacionRCoreService(configuration, _logger, _applicationDbContext);

            // Periodos, Recargo and FechaCorte come from the stored evaluation and Temporalidades
            // is always empty; Recargo.Value throws InvalidOperationException when Recargo is
            // null.
            var aux = await _evaluacionService.EjecutaEvaluacionTariff(evaluacion.EvaluacionId, appUser, new EvaluacionViewModel
            {
                Periodos = evaluacion.Periodos,
                Temporalidades = new List<NorroRo.Common.Evaluacion.Temporalidad>(),
                Recargo = evaluacion.Recargo.Value,
                FechaCorte = evaluacion.FechaCorte
            });

            return aux;
        }
        /// <summary>
        /// Builds a TB_Evaluacion for one poliza from the basic configuration and hands it to
        /// ProcesaEvaluacionTariff on the current _evaluacionService. On OK the response RawData is
        /// replaced by the evaluation object so callers can cast it to TB_Evaluacion; any other
        /// state is returned unchanged.
        /// </summary>
        private async Task<DataBaseResponse> NuevaEvaluacion(TB_Poliza poliza, Guid userId)
        {
            // The cartera type kept in ValidationResumen is passed to ProcesaEvaluacionTariff
            // together with the poliza's Ramo.
            TIPO_CARTERA tipoCartera = TariffConfig.Deserialize(poliza.ValidationResumen).Tipo_Resultados;

            TB_Evaluacion evaluacion_ = new TB_Evaluacion();
            BasicConfigurationViewModel basicConfiguration = await this._configurationService.GetBasicConfiguration();

            // Each evaluation built here covers exactly one poliza, and NumPoliza serves as its
            // Identificador.
            evaluacion_.Polizas = new int[] { poliza.PolizaId };
            evaluacion_.Identificador = poliza.NumPoliza;
            evaluacion_.Recargo = basicConfiguration.Recargo;
            evaluacion_.Periodos = basicConfiguration.Periodos;
            evaluacion_.CarteraId = poliza.CarteraId;

            var response = await _evaluacionService.ProcesaEvaluacionTariff(evaluacion_, userId, tipoCartera, poliza.Ramo);
            if (response.dataBaseState == DataBaseState.OK)
            {
                response.RawData = evaluacion_;
                return response;
            }
            return response;
        }
        /// <summary>
        /// Applies an XML inciso to the stored row with the same id. It succeeds only when the XML
        /// deserializes, the row exists and the save writes at least one row.
        /// </summary>
        private async Task<EdicionResponse> ProcesaInciso(XmlIncisoModel incisoModel)
        {
            var service = new XMLTariffService(_logger);
            var incisoService = new IncisoService(_logger, _applicationDbContext);
            var inciso = service.DeserializaInciso(incisoModel.xml_inciso);

            if (inciso == null) return new EdicionResponse { Mensaje = "Formato incorrecto del inciso." };

            // SetInciso only marks the tracked entity as modified; the write happens in the
            // SaveChangesAsync below.
            if (!SetInciso(inciso))
            {
                return new EdicionResponse { Mensaje = "No se ha actualizado el inciso." };
            }

            if (await _applicationDbContext.SaveChangesAsync() > 0) return new EdicionResponse { Mensaje = "Se ha actualizado correctamente el inciso.", Estatus = 1 };

            return new EdicionResponse { Mensaje = "No se ha actualizado el inciso." };
        }

        /// <summary>
        /// Updates an existing capa from XML. Only Coaseguro, LimiteMaximo, NumeroCapa and
        /// Retencion are copied; the capa's other columns keep their stored values.
        /// </summary>
        private async Task<EdicionResponse> ProcesaCapa(XmlCapaModel capaModel)
        {
            var service = new XMLTariffService(_logger);
            var capaService = new CapaService(_logger, _applicationDbContext);
            var capa = service.DeserializaCapa(capaModel.xml_capa);

            if (capa == null) return new EdicionResponse { Mensaje = "Formato incorrecto de la capa." };
            // IDCapa in the XML selects the row to change; an unknown id is reported rather than
            // inserted.
            TB_Capa capa_ = await capaService.GetCapa(capa.IDCapa);
            if (capa_ == null) return new EdicionResponse { Mensaje = "La capa que intenta modificar no existe." };

            capa_.Coaseguro = capa.Coaseguro;
            capa_.LimiteMaximo = capa.LimiteMaximo;
            capa_.NumeroCapa = capa.NumeroCapa;
            capa_.Retencion = capa.Retencion;

            var response = await capaService.UpdateCapa(capa_);
            if (response.dataBaseState == DataBaseState.OK) return new EdicionResponse { Mensaje = "Se ha actualizado correctamente la capa.", Estatus = 1 };

            return new EdicionResponse { Mensaje = "No se ha actualizado la capa." };
        }

        /// <summary>
        /// Parses the quote XML into an InfoCotizacion. Estatus 0 with a message signals a format
        /// error, and Estatus 1 marks success.
        /// </summary>
        private InfoCotizacion ProcesaCotizacion(AltaCotizacionModel cotizacion, Guid userId)
        {
            var service = new XMLTariffService(_logger);
            // The XPath "//TB_Cotizaciones" finds that element at any depth; without it the
            // document is rejected.
            XmlNode node = service.GetNode(cotizacion.xml_cotizacion, "//TB_Cotizaciones");

            if (node == null)
            {
                return new InfoCotizacion
                {
                    Estatus = 0,
                    Mensaje = "Ocurrio un error con el formato del XML"
                };
            }

            var info_ = service.ProcesoXMLCotizacion(node);
            // The incisos and capas are parsed from the document root, not from the
            // TB_Cotizaciones node.
            node = service.GetNode(cotizacion.xml_cotizacion, "/");
            InfoCotizacion procesada;
            // TipoCartera "3" goes to the independent parser and every other code to the
            // collective parser.
            if (info_.TipoCartera == "3")
            {
                procesada = service.ProcesoXMLIndependiente(node, info_);
            }
            else
            {
                procesada = service.ProcesoXMLColectiva(node, info_);
            }
            // Only a null result is checked here; the value returned is info_, not procesada.
            if (procesada == null) return new InfoCotizacion { Estatus = 0, Mensaje = "Ocurrio un error con el formato del XML" };
            
            info_.Estatus = 1;
            // Ramo comes from the request model, not the XML, and is upper-cased for the switch in
            // AltaCotizacion.
            info_.Ramo = cotizacion.Ramo.ToUpper();
            return info_;
        }

        /// <summary>
        /// Counts quote policies with the same filters as GetAllCotizaciones, for paging. estatus 1
        /// keeps valid policies, 2 keeps invalid ones and any other value applies no status filter.
        /// </summary>
        public async Task<DataBaseResponse> CountCotizacionesAsync(string numPoliza = null, int estatus = 0)
        {
            int total = 0;
            // Policies with CarteraId 0 or whose cartera is a quote are counted; AsNoTracking
            // because nothing is modified.
            var polizas = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == 0 || i.Cartera.IsAQuote).AsNoTracking();

            if (estatus == 1) polizas = polizas.Where(i => i.IsValid);
            else if (estatus == 2) polizas = polizas.Where(i => !i.IsValid);

            // numPoliza is a substring match, so "12" matches both "A-123" and "9912".
            if (!string.IsNullOrEmpty(numPoliza)) polizas = polizas.Where(i => i.NumPoliza.Contains(numPoliza));

            total = await polizas.CountAsync();

            return new ProcedureResponse { dataBaseState = DataBaseState.OK, RawData = total };
        }
        /// <summary>
        /// Returns one page of quote policies as ListaCotizacion rows, with the same estatus and
        /// numPoliza filters as CountCotizacionesAsync.
        /// </summary>
        public async Task<DataBaseResponse> GetAllCotizaciones(int pageNo = 1, int pageSize = 5, string numPoliza = null, int estatus = 0)
        {
            // Cartera, AppUser and Incisos are included because the projection below reads all
            // three after the query runs.
            IQueryable<TB_Poliza> polizas = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == 0 || i.Cartera.IsAQuote).Include(i => i.Cartera).Include(i => i.AppUser).Include(i => i.Incisos);
            if (estatus == 1) polizas = polizas.Where(i => i.IsValid);
            else if (estatus == 2) polizas = polizas.Where(i => !i.IsValid);

            if (!string.IsNullOrEmpty(numPoliza)) polizas = polizas.Where(i => i.NumPoliza.Contains(numPoliza));

            // Newest policies come first by PolizaId, and at most pageSize rows are returned.
            polizas = polizas.OrderByDescending(i => i.PolizaId).Skip(pageNo).Take(pageSize);

            var carteras = new List<ListaCotizacion>();
            foreach (var item in await polizas.ToListAsync())
            {
                // Cliente is always empty, and ID carries CarteraId because that is the cotización
                // id the other endpoints expect.
                carteras.Add(
                    new ListaCotizacion
                    {
                        Autor = item.AppUser.Nombre,
                        Cliente = "",
                        Cotizacion = item.NumPoliza,
                        TipoCartera = item.TipoPoliza.ToString(),
                        FechaCreacion = item.Cartera.FechaCreacion.ToString(),
                        TotalIncisos = item.Incisos.Count().ToString(),
                        ID = item.CarteraId.ToString()
                    }
                );
            }

            return new ProcedureResponse { RawData = carteras, dataBaseState = DataBaseState.OK };
        }

        /// <summary>
        /// Returns a cotización with its capas, incisos and, when one exists, its evaluation
        /// results. A missing cartera or one with no polizas gives Estatus 0.
        /// </summary>
        public async Task<DetalleCotizacion> GetDetalleCotizacion(int cotizacionId)
        {
            // Incisos and capas are eagerly loaded through two Include/ThenInclude paths on
            // Polizas.
            TB_Cartera cartera = await _applicationDbContext.TB_Cartera.Include(i => i.Polizas).ThenInclude(i => i.Incisos).Include(i => i.Polizas).ThenInclude(i => i.Capas).FirstOrDefaultAsync(i => i.IsAQuote && i.CarteraId == cotizacionId);
            if (cartera == null || cartera.Polizas.Count == 0) return new DetalleCotizacion { Estatus = 0, Mensaje = "No existe la cotización que se intenta recuperar" };

            List<Capa_Tariff> capas = new List<Capa_Tariff>();
            List<Inciso_Tariff> inciso_ = new List<Inciso_Tariff>();
            // Only the first poliza of the cartera is shown.
            var poliza = cartera.Polizas.FirstOrDefault();

            // Capas are listed only for non-independent policies; independent ones return an empty
            // list.
            if (poliza.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE) capas = poliza.Capas.Select(i => new Capa_Tariff { Coaseguro = i.Coaseguro, IDCapa = i.CapaId, LimiteMaximo = i.LimiteMaximo, NumeroCapa = i.NumeroCapa, Retencion = i.Retencion }).ToList();
            foreach (var inciso in poliza.Incisos)
            {
                // Each inciso is copied with GetInciso, which also sets NUM_REGISTRO to the row Id
                // that ProcesaInciso later uses to find it.
                inciso_.Add(GetInciso(inciso, poliza));
            }

            // TipoCalculo and IDCliente are constants, and Estatus is the cartera's status as an
            // int.
            var detalle = new
                DetalleCotizacion
            {
                Cotizacion = poliza.NumPoliza,
                TipoCartera = TipoPoliza(poliza.TipoPoliza),
                FechaAlta = cartera.FechaCreacion.ToString(),
                Moneda = cartera.Moneda.ToString(),
                Ramo = poliza.Ramo.ToString(),
                TipoCalculo = "Con Tarifa Técnica",
                IDCliente = 0,
                IDCotizacion = cartera.CarteraId,
                Estatus = (int)cartera.Estatus,
                Capas = capas,
                Incisos = inciso_
            };

            // Fills the result fields of detalle in place; the returned int is not used.
            await ConstruyeResultados(cartera, detalle);
            return detalle;
        }

        /// <summary>
        /// Copies the stored evaluation results into the detail. Returns 0 with nothing filled when
        /// no matching evaluation exists, else 1.
        /// </summary>
        private async Task<int> ConstruyeResultados(TB_Cartera cartera, DetalleCotizacion detalleCotizacion)
        {
            var evaluacion = await GetLastEvaluacion(cartera.CarteraId);
            if (evaluacion == null) return 0;

            // Results are kept serialized in the evaluation row; SISMO and HIDRO are each
            // optional, so a single-Ramo quote fills only one of them.
            Resultado resultados = ResultadoTools.DeserializeResultados(evaluacion.Resultados);

            if (resultados.SISMO != null) detalleCotizacion.Resultado_Sismo = AsingaResultados(resultados.SISMO);
            if (resultados.HIDRO != null) detalleCotizacion.Resultado_Hidro = AsingaResultados(resultados.HIDRO);
            // Every result message becomes a notification string.
            detalleCotizacion.Notificaciones = resultados.Mensajes.Select(i => i.Mensaje).ToList();

            return 1;
        }
        /// <summary>
        /// Selects an evaluation of this cartera in EVALUADO status with type AMIS or ACTUALIZADA,
        /// taking the first row after ordering by FechaEvaluacion ascending, or null when none
        /// matches.
        /// </summary>
        private async Task<TB_Evaluacion> GetLastEvaluacion(int carteraId)
        {
            var evaluacion = await _applicationDbContext.TB_Evaluacion.Where(i => i.CarteraId == carteraId && i.Estatus == ESTATUS_EVALUACION.EVALUADO && (i.TipoEvaluacion == TIPO_CALCULO.AMIS || i.TipoEvaluacion == TIPO_CALCULO.ACTUALIZADA)).OrderBy(i => i.FechaEvaluacion).FirstOrDefaultAsync();
            return evaluacion;
        }
        /// <summary>
        /// Display text for the policy type; values outside the three cases give "-".
        /// </summary>
        private string TipoPoliza(TIPO_POLIZA tipoPoliza)
        {
            switch (tipoPoliza)
            {
                case TIPO_POLIZA.SEMIAGRUPADA:
                    return "Semi-Agrupada";
                case TIPO_POLIZA.AGRUPADA:
                    return "Agrupada";
                case TIPO_POLIZA.INDEPENDIENTE:
                    return "Individual";
            }
            return "-";
        }
        /// <summary>
        /// Maps a stored inciso to the API model field by field. FECHA_INICIO, FECHA_FIN and
        /// NUM_POLIZA come from the poliza, NUM_REGISTRO is the row Id, and RAMO is sent as text.
        /// </summary>
        private Inciso_Tariff GetInciso(TB_Inciso inciso, TB_Poliza poliza)
        {
            return new Inciso_Tariff
            {
                ANIO_CONSTRUCCION = inciso.ANIO_CONSTRUCCION,
                ANIO_REFUERZO = inciso.ANIO_REFUERZO,
                AZOTEA = inciso.AZOTEA,
                CLAVE_PAIS = inciso.CLAVE_PAIS,
                CODIGO_LOCALIZACION = inciso.CODIGO_LOCALIZACION,
                COLUMNAS_CORTAS = inciso.COLUMNAS_CORTAS,
                COMB_COASEGURO = inciso.COMB_COASEGURO,
                COMB_DEDUCIBLE = inciso.COMB_DEDUCIBLE,
                COMB_LIMITE_MAXIMO = inciso.COMB_LIMITE_MAXIMO,
                CONSEC_COASEGURO = inciso.CONSEC_COASEGURO,
                CONSEC_DEDUCIBLE = inciso.CONSEC_DEDUCIBLE,
                CONSEC_LIMITE_MAXIMO = inciso.CONSEC_LIMITE_MAXIMO,
                CONSEC_VALOR_ASEGURABLE = inciso.CONSEC_VALOR_ASEGURABLE,
                CONT_COASEGURO = inciso.CONT_COASEGURO,
                CONT_DEDUCIBLE = inciso.CONT_DEDUCIBLE,
                CONT_LIMITE_MAXIMO = inciso.CONT_LIMITE_MAXIMO,
                CONT_VALOR_ASEGURABLE = inciso.CONT_VALOR_ASEGURABLE,
                CONVENIO_COASEGURO = inciso.CONVENIO_COASEGURO,
                CONVENIO_DEDUCIBLE = inciso.CONVENIO_DEDUCIBLE,
                CONVENIO_LIMITE_MAXIMO = inciso.CONVENIO_LIMITE_MAXIMO,
                CONVENIO_VALOR_ASEGURABLE = inciso.CONVENIO_VALOR_ASEGURABLE,
                DANIOS_PREVIOS = inciso.DANIOS_PREVIOS,
                ESQUINA = inciso.ESQUINA,
                FACHADA = inciso.FACHADA,
                FECHA_FIN = poliza.FechaFin,
                FECHA_INICIO = poliza.FechaInicio,
                FORMA_CUBIERTA = inciso.FORMA_CUBIERTA,
                FUE_REFORZADO = inciso.FUE_REFORZADO,
                FUE_REPARADO = inciso.FUE_REPARADO,
                GOLPETEO = inciso.GOLPETEO,
                HUNDIMIENTOS = inciso.HUNDIMIENTOS,
                INM_COASEGURO = inciso.INM_COASEGURO,
                INM_DEDUCIBLE = inciso.INM_DEDUCIBLE,
                INM_LIMITE_MAXIMO = inciso.INM_LIMITE_MAXIMO,
                INM_VALOR_ASEGURABLE = inciso.INM_VALOR_ASEGURABLE,
                IRRE_ELEVACION = inciso.IRRE_ELEVACION,
                IRRE_PLANTA = inciso.IRRE_PLANTA,
                LATITUD = inciso.LATITUD,
                LONGITUD = inciso.LONGITUD,
                MUROS_CONTENCION = inciso.MUROS_CONTENCION,
                NUM_PISOS = inciso.NUM_PISOS,
                NUM_POLIZA = poliza.NumPoliza,
                NUM_REGISTRO = inciso.Id,
                OBJETOS_CERCA = inciso.OBJETOS_CERCA,
                PISO = inciso.PISO,
                PORCENTAJE_CRISTAL_FACHADAS = inciso.PORCENTAJE_CRISTAL_FACHADAS,
                PORCENTAJE_DOMOS = inciso.PORCENTAJE_DOMOS,
                PORCENTAJE_RETENCION = inciso.PORCENTAJE_RETENCION,
                PRIMERA_LINEA_LAGO = inciso.PRIMERA_LINEA_LAGO,
                PRIMERA_LINEA_MAR = inciso.PRIMERA_LINEA_MAR,
                RAMO = inciso.RAMO.ToString(),
                SOBREELEVACION_DESPLANTE = inciso.SOBREELEVACION_DESPLANTE,
                SOBREPESO = inciso.SOBREPESO,
                SOPORTE_VENTANA = inciso.SOPORTE_VENTANA,
                TAMANIO_CRISTAL = inciso.TAMANIO_CRISTAL,
                TIPO_CONSTRUCCION = inciso.TIPO_CONSTRUCCION,
                TIPO_CUBIERTA = inciso.TIPO_CUBIERTA,
                TIPO_DOMOS = inciso.TIPO_DOMOS,
                TIPO_PRIMER_RIESGO = inciso.TIPO_PRIMER_RIESGO,
                TIPO_VENTANAS = inciso.TIPO_VENTANAS,
                USO_INMUEBLE = inciso.USO_INMUEBLE
            };
        }
        /// <summary>
        /// Finds the inciso by NUM_REGISTRO (the row Id) and overwrites its editable fields with
        /// the incoming values. Returns false when no row matches; saving is left to the caller.
        /// </summary>
        private bool SetInciso(Inciso_Tariff inciso)
        {
            // Synchronous lookup on the tracked set, so the returned entity is tracked and the
            // changes below are saved with it.
            var x = _applicationDbContext.TB_Inciso.FirstOrDefault(i => i.Id == inciso.NUM_REGISTRO);
            if (x == null) return false;
            else
            {
                x.ANIO_CONSTRUCCION = inciso.ANIO_CONSTRUCCION;
                x.ANIO_REFUERZO = inciso.ANIO_REFUERZO;
                x.AZOTEA = inciso.AZOTEA;
                x.CLAVE_PAIS = inciso.CLAVE_PAIS;
                x.CODIGO_LOCALIZACION = inciso.CODIGO_LOCALIZACION;
                x.COLUMNAS_CORTAS = inciso.COLUMNAS_CORTAS;
                x.COMB_COASEGURO = inciso.COMB_COASEGURO;
                x.COMB_DEDUCIBLE = inciso.COMB_DEDUCIBLE;
                x.COMB_LIMITE_MAXIMO = inciso.COMB_LIMITE_MAXIMO;
                x.CONSEC_COASEGURO = inciso.CONSEC_COASEGURO;
                x.CONSEC_DEDUCIBLE = inciso.CONSEC_DEDUCIBLE;
                x.CONSEC_LIMITE_MAXIMO = inciso.CONSEC_LIMITE_MAXIMO;
                x.CONSEC_VALOR_ASEGURABLE = inciso.CONSEC_VALOR_ASEGURABLE;
                x.CONT_COASEGURO = inciso.CONT_COASEGURO;
                x.CONT_DEDUCIBLE = inciso.CONT_DEDUCIBLE;
                x.CONT_LIMITE_MAXIMO = inciso.CONT_LIMITE_MAXIMO;
                x.CONT_VALOR_ASEGURABLE = inciso.CONT_VALOR_ASEGURABLE;
                x.CONVENIO_COASEGURO = inciso.CONVENIO_COASEGURO;
                x.CONVENIO_DEDUCIBLE = inciso.CONVENIO_DEDUCIBLE;
                x.CONVENIO_LIMITE_MAXIMO = inciso.CONVENIO_LIMITE_MAXIMO;
                x.CONVENIO_VALOR_ASEGURABLE = inciso.CONVENIO_VALOR_ASEGURABLE;
                x.DANIOS_PREVIOS = inciso.DANIOS_PREVIOS;
                x.ESQUINA = inciso.ESQUINA;
                x.FACHADA = inciso.FACHADA;
                x.FORMA_CUBIERTA = inciso.FORMA_CUBIERTA;
                x.FUE_REFORZADO = inciso.FUE_REFORZADO;
                x.FUE_REPARADO = inciso.FUE_REPARADO;
                x.GOLPETEO = inciso.GOLPETEO;
                x.HUNDIMIENTOS = inciso.HUNDIMIENTOS;
                x.INM_COASEGURO = inciso.INM_COASEGURO;
                x.INM_DEDUCIBLE = inciso.INM_DEDUCIBLE;
                x.INM_LIMITE_MAXIMO = inciso.INM_LIMITE_MAXIMO;
                x.INM_VALOR_ASEGURABLE = inciso.INM_VALOR_ASEGURABLE;
                x.IRRE_ELEVACION = inciso.IRRE_ELEVACION;
                x.IRRE_PLANTA = inciso.IRRE_PLANTA;
                x.LATITUD = inciso.LATITUD;
                x.LONGITUD = inciso.LONGITUD;
                x.MUROS_CONTENCION = inciso.MUROS_CONTENCION;
                x.NUM_PISOS = inciso.NUM_PISOS;
                x.NUM_REGISTRO = inciso.NUM_REGISTRO;
                x.OBJETOS_CERCA = inciso.OBJETOS_CERCA;
                x.PISO = inciso.PISO;
                x.PORCENTAJE_CRISTAL_FACHADAS = inciso.PORCENTAJE_CRISTAL_FACHADAS;
                x.PORCENTAJE_DOMOS = inciso.PORCENTAJE_DOMOS;
                x.PORCENTAJE_RETENCION = inciso.PORCENTAJE_RETENCION;
                x.PRIMERA_LINEA_LAGO = inciso.PRIMERA_LINEA_LAGO;
                x.PRIMERA_LINEA_MAR = inciso.PRIMERA_LINEA_MAR;
                x.SOBREELEVACION_DESPLANTE = inciso.SOBREELEVACION_DESPLANTE;
                x.SOBREPESO = inciso.SOBREPESO;
                x.SOPORTE_VENTANA = inciso.SOPORTE_VENTANA;
                x.TAMANIO_CRISTAL = inciso.TAMANIO_CRISTAL;
                x.TIPO_CONSTRUCCION = inciso.TIPO_CONSTRUCCION;
                x.TIPO_CUBIERTA = inciso.TIPO_CUBIERTA;
                x.TIPO_DOMOS = inciso.TIPO_DOMOS;
                x.TIPO_PRIMER_RIESGO = inciso.TIPO_PRIMER_RIESGO;
                x.TIPO_VENTANAS = inciso.TIPO_VENTANAS;
                x.USO_INMUEBLE = inciso.USO_INMUEBLE;

                // Marking the whole entity Modified makes the save write every column, so
                // SaveChangesAsync reports a row even when no value changed.
                _applicationDbContext.Entry(x).State = EntityState.Modified;
                return true;
            }
        }
        /// <summary>
        /// Copies one Ramo's evaluation figures into the API result shape, renaming each value
        /// field by field.
        /// </summary>
        private ResultadoTecnico AsingaResultados(ResultadoEvaluacion resultado, bool rnv = false)
        {
            ResultadoTecnico resultados = new ResultadoTecnico();
            resultados.VA = resultado.ValorAsegurable;
            resultados.ASEGURADA = resultado.ValorAsegurado;
            resultados.RETENIDA = resultado.ValorRetenido;
            resultados.PTT = resultado.Prima_Total;
            resultados.PTR = resultado.Prima_Retenida;
            resultados.PTG = resultado.Prima_GroundUp;
            resultados.CTT = resultado.CuotaTecnicaTotal;
            resultados.CTR = resultado.CuotaTecRetenida;
            resultados.DesTotal = resultado.SP_Total;
            resultados.DesRetenida = resultado.SP_Retenido;
            resultados.DesGrounUp = resultado.SP_GroundUp;
            resultados.PML_T = resultado.PML_Total;
            resultados.PML_R = resultado.PML_Retenido;
            resultados.PML_G = resultado.PML_GroundUp;
            // Per-period PML list built from Periodos; when Periodos is null the list is null
            // rather than empty.
            resultados.PML = resultado.Periodos?.Select(i => new PMLItem { Periodo = i.Anio, PML_T = i.Total, PML_R = i.Retenido, PML_G = i.GroundUp })?.ToList();

            return resultados;
        }
    }
}
