/*
 * Builds evaluation report documents for a portfolio from stored results. Two methods hand the
 * results to a PDF writer chosen by portfolio type. The executive path runs aggregate SQL over
 * TB_Resultado (joined to TB_Inciso where needed), fills a ReporteModel step by step and passes it
 * to GenerateDocument. Results come from EvaluacionService.GetEvaluacionResultados, and a non-OK
 * answer is either returned as is or replaced by an empty response. The executive path stores the
 * evaluation, portfolio, branch and currency suffix in instance fields, which FormatNumber calls
 * and GetResultsUbications read later, so one instance carries the state of its last report. Its
 * fill steps must run in order, and GeneraReporteRamos packs the two branch PDFs into one zip when
 * both are asked for.
 */
using NorroRo.Common.Evaluacion;
using NorroRo.Common.Interfaces;
using NorroRo.Common.ViewsModels;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using Microsoft.EntityFrameworkCore;
using Microsoft.AspNetCore.Identity;
using Microsoft.AspNetCore.Mvc;
using System.Net.Http;
using Microsoft.Extensions.Logging;
using NorroRo.Common.PDF;
using NorroRo.Common;
using NorroRo.Calculo;
using NorroRo.Monitoreo;
using NorroRo.PDF;
using NorroRo.Common.Resultados;
using NorroRo.Config;
using NorroRo.PDF.Reporte;
using NorroRo.PDF.Actualizado;
using NorroRo.PDF.Regulatorio;
using NorroRo.Locale;
using System.Threading;
using System.IO.Compression;

namespace NorroRo.Core.Services
{
    /// <summary>
    /// The _applicationDbContext used by every query here is the one the constructor passes to
    /// BaseService.
    /// </summary>
    public class ReporteService : BaseService, IResultadosUbicacionesHelper
    {
        private readonly Microsoft.Extensions.Logging.ILogger _logger;
        /// <summary>
        /// Built in the constructor over the same logger and context, so result lookups and this
        /// service's own queries share one database context.
        /// </summary>
        private readonly EvaluacionService evaluacionService;
        /// <summary>
        /// Holds the currency suffix text chosen in GeneraReporteEjecutivoEvaluacion, which is
        /// passed to every FormatNumber call. Until that method sets it, the field is null, and
        /// FormatNumber then writes dólares because only the exact text "MXN" selects pesos.
        /// </summary>
        private string moneda;
        /// <summary>
        /// evaluacionId, carteraId and ramo are overwritten at the start of each
        /// GeneraReporteEjecutivoEvaluacion call. GetResultsUbications filters its coordinate query
        /// on evaluacionId and ramo.
        /// </summary>
        private int evaluacionId;
        private int carteraId;
        private RAMO ramo;
        /// <summary>
        /// Maps HIDRO zone numbers to state codes. The part of each key after the underscore is a
        /// two-digit code that matches a CVE in estados. The arrays together cover 1 through 67,
        /// with each number in exactly one entry. GetZonasAgrupacion parses the whole ZAGR text as
        /// the number; for example, 13 sits under Zona_06 and so counts toward state code 06.
        /// </summary>
        private Dictionary<string, int[]> zh_cve = new Dictionary<string, int[]>()
        {
            { "Zona_01", new int[]{ 1} },
            { "Zona_02", new int[]{ 2,3,4} },
            { "Zona_03", new int[]{ 5,6,7} },
            { "Zona_04", new int[]{ 8,9,10} },
            { "Zona_05", new int[]{ 11} },
            { "Zona_06", new int[]{ 12,13,14} },
            { "Zona_07", new int[]{ 15,16,17} },
            { "Zona_08", new int[]{ 18} },
            { "Zona_09", new int[]{ 19} },
            { "Zona_10", new int[]{ 20} },
            { "Zona_11", new int[]{ 21} },
            { "Zona_12", new int[]{ 22,23,24} },
            { "Zona_13", new int[]{ 25} },
            { "Zona_14", new int[]{ 26,27,28} },
            { "Zona_15", new int[]{ 29} },
            { "Zona_16", new int[]{ 30,31,32} },
            { "Zona_17", new int[]{ 33} },
            { "Zona_18", new int[]{ 34,35,36} },
            { "Zona_19", new int[]{ 37,38} },
            { "Zona_20", new int[]{ 39,40,41} },
            { "Zona_21", new int[]{ 42} },
            { "Zona_22", new int[]{ 43} },
            { "Zona_23", new int[]{ 44,45,46} },
            { "Zona_24", new int[]{ 47} },
            { "Zona_25", new int[]{ 48,49,50} },
            { "Zona_26", new int[]{ 51,52,53} },
            { "Zona_27", new int[]{ 54,55,56} },
            { "Zona_28", new int[]{ 57,58,59} },
            { "Zona_29", new int[]{ 60} },
            { "Zona_30", new int[]{ 61,62,63} },
            { "Zona_31", new int[]{ 64,65,66} },
            { "Zona_32", new int[]{ 67} }
        };

        /// <summary>
        /// The SISMO counterpart of zh_cve, covering zone numbers 1 through 51 with each number in
        /// one entry. Here the number is the part of ZAGR after the first underscore; a value of 5
        /// falls under Zona_04 and yields state code 04.
        /// </summary>
        private Dictionary<string, int[]> zs_cve = new Dictionary<string, int[]>()
        {
            { "Zona_01", new int[]{ 1} },
            { "Zona_02", new int[]{ 2,3} },
            { "Zona_03", new int[]{ 4} },
            { "Zona_04", new int[]{ 5,6} },
            { "Zona_05", new int[]{ 7} },
            { "Zona_06", new int[]{ 8} },
            { "Zona_07", new int[]{ 9} },
            { "Zona_08", new int[]{ 10} },
            { "Zona_09", new int[]{ 11,12,13,14,15} },
            { "Zona_10", new int[]{ 16} },
            { "Zona_11", new int[]{ 17} },
            { "Zona_12", new int[]{ 18,19,20,21,22} },
            { "Zona_13", new int[]{ 23} },
            { "Zona_14", new int[]{ 24,25,26} },
            { "Zona_15", new int[]{ 27,28} },
            { "Zona_16", new int[]{ 29,30,31} },
            { "Zona_17", new int[]{ 32} },
            { "Zona_18", new int[]{ 33} },
            { "Zona_19", new int[]{ 34} },
            { "Zona_20", new int[]{ 35,36} },
            { "Zona_21", new int[]{ 37} },
            { "Zona_22", new int[]{ 38} },
            { "Zona_23", new int[]{ 39} },
            { "Zona_24", new int[]{ 40} },
            { "Zona_25", new int[]{ 41} },
            { "Zona_26", new int[]{ 42,43} },
            { "Zona_27", new int[]{ 44} },
            { "Zona_28", new int[]{ 45} },
            { "Zona_29", new int[]{ 46} },
            { "Zona_30", new int[]{ 47,48,49} },
            { "Zona_31", new int[]{ 50} },
            { "Zona_32", new int[]{ 51} }
        };

        /// <summary>
        /// The 32 state codes and names that zone codes resolve to. GetZonasAgrupacion reads names
        /// from here and passes them through Corrige_Estado for display. It also adds a zero-valued
        /// row for every code that no zone produced.
        /// </summary>
        public List<SumasAsegurables> estados = new List<SumasAsegurables>
    {
      new SumasAsegurables() { CVE = "01", Estado = "Aguascalientes" },
      new SumasAsegurables() { CVE = "02", Estado = "Baja California" },
      new SumasAsegurables() { CVE = "03", Estado = "Baja California Sur" },
      new SumasAsegurables() { CVE = "04", Estado = "Campeche" },
      new SumasAsegurables() { CVE = "05", Estado = "Coahuila" },
      new SumasAsegurables() { CVE = "06", Estado = "Colima" },
      new SumasAsegurables() { CVE = "07", Estado = "Chiapas" },
      new SumasAsegurables() { CVE = "08", Estado = "Chihuahua" },
      new SumasAsegurables() { CVE = "09", Estado = "Distrito Federal" },
      new SumasAsegurables() { CVE = "10", Estado = "Durango" },
      new SumasAsegurables() { CVE = "11", Estado = "Guanajuato" },
      new SumasAsegurables() { CVE = "12", Estado = "Guerrero" },
      new SumasAsegurables() { CVE = "13", Estado = "Hidalgo" },
      new SumasAsegurables() { CVE = "14", Estado = "Jalisco" },
      new SumasAsegurables() { CVE = "15", Estado = "MÃ©xico" },
      new SumasAsegurables() { CVE = "16", Estado = "MichoacÃ¡n" },
      new SumasAsegurables() { CVE = "17", Estado = "Morelos" },
      new SumasAsegurables() { CVE = "18", Estado = "Nayarit" },
      new SumasAsegurables() { CVE = "19", Estado = "Nuevo LeÃ³n" },
      new SumasAsegurables() { CVE = "20", Estado = "Oaxaca" },
      new SumasAsegurables() { CVE = "21", Estado = "Puebla" },
      new SumasAsegurables() { CVE = "22", Estado = "QuerÃ©taro" },
      new SumasAsegurables() { CVE = "23", Estado = "Quintana Roo" },
      new SumasAsegurables() { CVE = "24", Estado = "San Luis PotosÃ\u00AD" },
      new SumasAsegurables() { CVE = "25", Estado = "Sinaloa" },
      new SumasAsegurables() { CVE = "26", Estado = "Sonora" },
      new SumasAsegurables() { CVE = "27", Estado = "Tabasco" },
      new SumasAsegurables() { CVE = "28", Estado = "Tamaulipas" },
      new SumasAsegurables() { CVE = "29", Estado = "Tlaxcala" },
      new SumasAsegurables() { CVE = "30", Estado = "Veracruz" },
      new SumasAsegurables() { CVE = "31", Estado = "YucatÃ¡n" },
      new SumasAsegurables() { CVE = "32", Estado = "Zacatecas" },
    };

        /// <summary>
        /// Hands the context to BaseService and builds an EvaluacionService over the same logger
        /// and context.
        /// </summary>
        public ReporteService(ILogger logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            this._logger = logger;
            evaluacionService = new EvaluacionService(logger, applicationDbContext);
        }
        #region Reportes Generales

        /// <summary>
        /// Renders the evaluation PDF for a quotation. The currency is always pesos here. ACTUALIZADA and
        /// CUMULOS portfolios use PDF_Plus, and all other portfolio types use PDF_Regulatorio.
        /// </summary>
        public async Task<DataBaseResponse> GeneraReporteEvaluacionCotizacion(ResultadosGenerales resultados_, int evaluacionId, TIPO_CARTERA tipoCartera)
        {
            // The PDF is produced only on an OK response; otherwise that response is returned
            // unchanged, so the caller sees the failure state.
            var response = await evaluacionService.GetEvaluacionResultados(evaluacionId, tipoCartera);
            if (response.dataBaseState == DataBaseState.OK)
            {
                // An OK response is expected to carry a ResultadosViewModel; the as cast yields
                // null for any other payload.
                var resultadosView = response.RawData as ResultadosViewModel;
                resultadosView.Moneda = TIPO_MONEDA.PESOS;

                // The caller's ResultadosGenerales object is changed in place, so the PDF writer
                // receives the portfolio type together with the results.
                resultados_.Tipo_Cartera = tipoCartera;
                PDF.IRCloud_PDF pdf;
                if (tipoCartera == TIPO_CARTERA.ACTUALIZADA || tipoCartera == TIPO_CARTERA.CUMULOS)
                {
                    pdf = new PDF_Plus(_logger);
                }
                else
                {
                    pdf = new PDF_Regulatorio(_logger);
                }
                // The currency format is set first and the report laid out next; PDF() is called
                // last, and its bytes become RawData.
                pdf.SetCurrencyFormat(new CurrencyFormat(TIPO_MONEDA.PESOS));
                pdf.PDF_ReporteEvaluacion(resultados_, resultadosView);
                byte[] reporte = pdf.PDF();
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.OK,
                    RawData = reporte
                };
            }
            return response;
        }


        /// <summary>
        /// Follows the same flow as GeneraReporteEvaluacionCotizacion, with two differences:
        /// results are looked up by carteraId, and the currency and portfolio type come from the
        /// TB_Cartera row for that id. That row is read only after the results load successfully.
        /// </summary>
        public async Task<DataBaseResponse> GeneraReporteEvaluacion(ResultadosGenerales resultados_, int evaluacionId, int carteraId)
        {
            var response = await evaluacionService.GetEvaluacionResultados(evaluacionId, carteraId);
            if (response.dataBaseState == DataBaseState.OK)
            {
                var resultadosView = response.RawData as ResultadosViewModel;
                var cartera = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId == carteraId);
                resultadosView.Moneda = cartera.Moneda;

                resultados_.Tipo_Cartera = cartera.TipoCartera;

                PDF.IRCloud_PDF pdf;
                // ACTUALIZADA and CUMULOS portfolios get PDF_Plus, and every other type gets
                // PDF_Regulatorio, matching the quotation report.
                if (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA || cartera.TipoCartera == TIPO_CARTERA.CUMULOS)
                {
                    pdf = new PDF_Plus(_logger);
                }
                else
                {
                    pdf = new PDF_Regulatorio(_logger);
                }
                // Both the view model and the PDF formatter take the portfolio's own currency.
                pdf.SetCurrencyFormat(new CurrencyFormat(cartera.Moneda));
                pdf.PDF_ReporteEvaluacion(resultados_, resultadosView);
                byte[] reporte = pdf.PDF();
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.OK,
                    RawData = reporte
                };
            }
            return response;
        }

        /// <summary>
        /// Produces the executive report for one branch or for both. SISMO or HIDRO returns that
        /// single PDF response. AMBOS generates both and returns them in one zip, with Mensaje
        /// holding the MIME type of the bytes.
        /// </summary>
        public async Task<DataBaseResponse> GeneraReporteRamos(int evaluacionId, int carteraId, RAMO ramo)
        {
            DataBaseResponse reporteSismo = null;
            DataBaseResponse reporteHidro = null;
            if (ramo == RAMO.SISMO || ramo == RAMO.AMBOS)
            {
                reporteSismo = await GeneraReporteEjecutivoEvaluacion(evaluacionId, carteraId, RAMO.SISMO);
                // Mensaje is reused to carry the content type of RawData.
                reporteSismo.Mensaje = "application/pdf";
            }
            if (ramo == RAMO.HIDRO || ramo == RAMO.AMBOS)
            {
                reporteHidro = await GeneraReporteEjecutivoEvaluacion(evaluacionId, carteraId, RAMO.HIDRO);
                reporteHidro.Mensaje = "application/pdf";
            }
            // Both branch reports exist at this point, since AMBOS passed both checks above.
            if (ramo == RAMO.AMBOS)
            {
                // GetTempFileName creates an empty file. The archive is opened on it in Update
                // mode and written out when the using block ends.
                var tempZipFile = Path.GetTempFileName();
                using (ZipArchive zip = ZipFile.Open(tempZipFile, ZipArchiveMode.Update))
                {
                    // One scratch file holds each PDF in turn. CreateEntryFromFile copies the
                    // file's content into the entry during the call, so the file can be
                    // overwritten for the second report and deleted inside the block.
                    var tempZipFileReporte = Path.GetTempFileName();
                    File.WriteAllBytes(tempZipFileReporte, (byte[])reporteSismo.RawData);
                    zip.CreateEntryFromFile(tempZipFileReporte, "reporte_sismo.pdf", CompressionLevel.Optimal);
                    File.WriteAllBytes(tempZipFileReporte, (byte[])reporteHidro.RawData);
                    zip.CreateEntryFromFile(tempZipFileReporte, "reporte_hidro.pdf", CompressionLevel.Optimal);
                    File.Delete(tempZipFileReporte);
                }
                // The archive is read only after the using block has disposed it, which is when
                // the zip file on disk is complete.
                var zipBytes = File.ReadAllBytes(tempZipFile);
                File.Delete(tempZipFile);
                return new DataBaseResponse()
                {
                    RawData = zipBytes,
                    dataBaseState = DataBaseState.OK,
                    Mensaje = "application/octet-stream"
                };

            }
            // Single-branch case: at most one of the two responses was filled.
            if (reporteSismo != null)
            {
                return reporteSismo;
            }
            if (reporteHidro != null)
            {
                return reporteHidro;
            }
            // Reached only when ramo is none of SISMO, HIDRO or AMBOS.
            return new DataBaseResponse()
            {
                dataBaseState = DataBaseState.ERROR
            };
        }
        /// <summary>
        /// Builds the executive report for a single branch. Fields are set first because
        /// GetResultsUbications reads them while the document is generated. The model is then
        /// filled by private steps, each of which runs an aggregate query or copies from the
        /// results summary, and GenerateDocument turns the model into bytes. ramo must be SISMO or
        /// HIDRO, because ValoresPrincipales throws NotSupportedException for anything else.
        /// </summary>
        public async Task<DataBaseResponse> GeneraReporteEjecutivoEvaluacion(int evaluacionId, int carteraId, RAMO ramo)
        {
            this.carteraId = carteraId;
            this.ramo = ramo;
            this.evaluacionId = evaluacionId;

            var response = await evaluacionService.GetEvaluacionResultados(evaluacionId, carteraId);
            if (response.dataBaseState == DataBaseState.OK)
            {
                var resultadosView = response.RawData as ResultadosViewModel;
                var cartera = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId == carteraId);

                ReporteModel reporteModel = new ReporteModel();
                reporteModel.Ramo = ramo;
                reporteModel.Moneda = cartera.Moneda;
                // Dollar portfolios take the localized USD suffix; every other currency value
                // takes the MXN one.
                if (cartera.Moneda == TIPO_MONEDA.DOLARES)
                {
                    reporteModel.MonedaSuffix = CultureHelper.GetValue("USD");
                }
                else
                {
                    reporteModel.MonedaSuffix = CultureHelper.GetValue("MXN");
                }

                // Stored before any step runs, because SetMainValues, GetZonasAgrupacion and the
                // Top steps format amounts through FormatNumber with this field.
                moneda = reporteModel.MonedaSuffix;

                // An empty or null client name becomes the localized not-assigned text; otherwise
                // the name is upper-cased.
                reporteModel.Nombre_Empresa = string.IsNullOrEmpty(cartera.Cliente) ? CultureHelper.GetValue("Valor_No_Asignado") : cartera.Cliente.ToUpper();
                reporteModel.Nombre_Cartera = resultadosView.Identificador.ToUpper();
                reporteModel.Fecha_Corte = resultadosView.FechaCorte.ToString("dd/MM/yyyy");
                // Created here because Uso_Cartera and Tipo_Estructural append to it.
                reporteModel.OtrosConceptos = new List<Conceptos>();

                // Order matters. Asegurables creates sumasAsegurables with its Totales and sets
                // Registros_Valuables_Real, and GetZonasAgrupacion, RecuperaPMLs, both Top steps,
                // Uso_Cartera and Tipo_Estructural all divide by these. GetZonasAgrupacion also
                // writes into the object that Asegurables creates.
                ValoresPrincipales(ref reporteModel, resultadosView, ramo);
                Asegurables(ref reporteModel, resultadosView, ramo);
                GetZonasAgrupacion(ref reporteModel, resultadosView, ramo);

                RecuperaPMLs(ref reporteModel, resultadosView, ramo);
                RecuperaPMLsZAGR(ref reporteModel, resultadosView, ramo);

                Recupera_SP(ref reporteModel, resultadosView, ramo);
                Recupera_Top(ref reporteModel, resultadosView, ramo);
                Recupera_TopIncisos(ref reporteModel, resultadosView, ramo);

                Recupera_Errores(ref reporteModel, resultadosView, ramo);

                Uso_Cartera(ref reporteModel, resultadosView, ramo);
                Tipo_Estructural(ref reporteModel, resultadosView, ramo);

                // The document builder receives this service as its IResultadosUbicacionesHelper.
                // GetResultsUbications answers from the evaluacionId and ramo fields set at the
                // top of this method, and GeneraDocumento takes the model by ref.
                GenerateDocument generateDocument = new GenerateDocument(_logger, this);
                byte[] reporte = generateDocument.GeneraDocumento(ref reporteModel);
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.OK,
                    RawData = reporte
                };
            }

            // A failed lookup is not passed on: the caller gets a new DataBaseResponse with
            // default values and no RawData.
            return new DataBaseResponse();
        }

        /// <summary>
        /// Adds the construction-type breakdown to OtrosConceptos. Each aggregated row per
        /// TIPO_CONSTRUCCION for this evaluation and branch is mapped through SetMainValues. The
        /// two types with the largest insurable sums become the headline values, each shown as its
        /// share of valued records.
        /// </summary>
        private void Tipo_Estructural(ref ReporteModel reporteModel, ResultadosViewModel resultadosView, RAMO ramo)
        {
            // The join on NUMREG = TB_Inciso.Id attaches each result row to the construction type
            // of its inciso. Rows are filtered by the branch's integer value and the evaluation
            // id.
            var sql = $@"SELECT 					
                                            TB_Inciso.TIPO_CONSTRUCCION as TIPO_CONST, 
                                            Count(*) as NUMS_REG,
                                            SUM(Asegurable) as ASEGURABLE,
                                            AVG(Asegurable) as AVG_ASEGURABLE,
                                            SUM(Asegurada) ASEGURADA,
                                            AVG(Asegurada) as AVG_ASEGURADA,
                                            SUM(Retenida) RETENIDA,
                                            AVG(Retenida) as AVG_RETENIDA,
                                            SUM(PR_T) as PR_T,
                                            SUM(PR_R) as PR_R
                                            FROM
                                            TB_Resultado
                                            INNER JOIN TB_Inciso
                                            ON TB_Resultado.NUMREG = TB_Inciso.Id
                                            WHERE TB_Resultado.Ramo = {(int)ramo} AND TB_Resultado.EvaluacionId = {resultadosView.EvaluacionId}
                                            GROUP BY TB_Inciso.TIPO_CONSTRUCCION
                                            ORDER BY RETENIDA DESC";


            var _Asegurables = _applicationDbContext.ExecuteQuery<Tipo_Construccion>(sql);



            var otrConceptos = new Conceptos();

            List<SumasAsegurables> sumasAsegurables = new List<SumasAsegurables>();
            foreach (var i in _Asegurables)
            {
                //Main values
                SumasAsegurables asegurables = new SumasAsegurables();
                SetMainValues(i, asegurables);
                asegurables.Value_Filtro = i.TIPO_CONST.ToString();

                sumasAsegurables.Add(asegurables);
            }

            otrConceptos.SumasAsegurables = sumasAsegurables;

            // SQL orders by retained sum, but this re-sorts by insurable sum, so the headline
            // types can differ from the first SQL rows.
            var otros = sumasAsegurables.OrderByDescending(i => i.SumaAsegurable_Real).ToList();

            // At least one group is needed, since otros[0] is read directly. Porcentaje is a share
            // of records, not of money: 1,200 records of a type out of a Registros_Valuables_Real
            // of 4,000 gives 30.
            otrConceptos.Value_Filtro = otros[0].Value_Filtro;
            otrConceptos.Porcentaje = ((double)otros[0].Numero_Registros_Real / (double)reporteModel.Registros_Valuables_Real) * 100;
            otrConceptos.Total_Filtro_1 = otros[0].Numero_Registros_Real;
            // The second headline is filled only when a second type exists; otherwise those fields
            // keep their defaults.
            if (sumasAsegurables.Count > 1)
            {
                otrConceptos.Value_Filtro_2 = otros[1].Value_Filtro;
                otrConceptos.Porcentaje_2 = ((double)otros[1].Numero_Registros_Real / (double)reporteModel.Registros_Valuables_Real) * 100;
                otrConceptos.Total_Filtro_2 = otros[1].Numero_Registros_Real;
            }
            otrConceptos.Name = "TIPO_ESTRUCTURAL";
            otrConceptos.Label = "Tipo Estructural";

            reporteModel.OtrosConceptos.Add(otrConceptos);
        }

 /// <summary>
 /// Uses the same procedure as Tipo_Estructural, grouped by USO_INMUEBLE instead, and adds the
 /// concept under the name USO.
 /// </summary>
 private void Uso_Cartera(ref ReporteModel reporteModel, ResultadosViewModel resultadosView, RAMO ramo)
        {
            var sql = $@"SELECT 					
                                            TB_Inciso.USO_INMUEBLE as USO_INMUEB,
                                            Count(*) as NUMS_REG,
                                            SUM(Asegurable) as ASEGURABLE,
                                            AVG(Asegurable) as AVG_ASEGURABLE,
                                            SUM(Asegurada) ASEGURADA,
                                            AVG(Asegurada) as AVG_ASEGURADA,
                                            SUM(Retenida) RETENIDA,
                                            AVG(Retenida) as AVG_RETENIDA,
                                            SUM(PR_T) as PR_T,
                                            SUM(PR_R) as PR_R
                                            FROM
                                            TB_Resultado
                                            INNER JOIN TB_Inciso
                                            ON TB_Resultado.NUMREG = TB_Inciso.Id
                                            WHERE TB_Resultado.Ramo = {(int)ramo} AND TB_Resultado.EvaluacionId = {resultadosView.EvaluacionId}
                                            GROUP BY TB_Inciso.USO_INMUEBLE
                                            ORDER BY RETENIDA DESC";


            var _Asegurables = _applicationDbContext.ExecuteQuery<Uso>(sql);



            var otrConceptos = new Conceptos();

            List<SumasAsegurables> sumasAsegurables = new List<SumasAsegurables>();
            foreach (var i in _Asegurables)
            {
                //Main values
                SumasAsegurables asegurables = new SumasAsegurables();
                SetMainValues(i, asegurables);
                asegurables.Value_Filtro = i.USO_INMUEB.ToString();

                sumasAsegurables.Add(asegurables);
            }

            otrConceptos.SumasAsegurables = sumasAsegurables;

            // Headline values again come from the largest insurable sums, with Porcentaje as a
            // share of Registros_Valuables_Real records; for example, 500 of 2,000 records gives
            // 25. At least one group is needed.
            var otros = sumasAsegurables.OrderByDescending(i => i.SumaAsegurable_Real).ToList();

            otrConceptos.Value_Filtro = otros[0].Value_Filtro;
            otrConceptos.Porcentaje = ((double)otros[0].Numero_Registros_Real / (double)reporteModel.Registros_Valuables_Real) * 100;
            otrConceptos.Total_Filtro_1 = otros[0].Numero_Registros_Real;
            if (sumasAsegurables.Count > 1)
            {
                otrConceptos.Value_Filtro_2 = otros[1].Value_Filtro;
                otrConceptos.Porcentaje_2 = ((double)otros[1].Numero_Registros_Real / (double)reporteModel.Registros_Valuables_Real) * 100;
                otrConceptos.Total_Filtro_2 = otros[1].Numero_Registros_Real;
            }
            otrConceptos.Name = "USO";
            otrConceptos.Label = "Uso";

            reporteModel.OtrosConceptos.Add(otrConceptos);
        }


       private void Recupera_Errores(ref ReporteModel reporteModel, ResultadosViewModel resultadosView, RAMO ramo)
        {
            List<ErrorRegistros> errorRegistros = new List<ErrorRegistros>();

            
        }

        /// <summary>
        /// Ranks up to 25 groups of policy, zone, construction type, floors and usage by summed
        /// retained PR (PR_R, aliased RETENIDA). The ranked items and their totals are stored in
        /// reporteModel.top.
        /// </summary>
        private void Recupera_Top(ref ReporteModel reporteModel, ResultadosViewModel resultadosView, RAMO ramo)
        {
            string sql = "";
            // The configured server type picks the SQL dialect: SQLite takes LIMIT 25, and any
            // other type takes the TOP 25 form.
            if (ConfigManager.GetConfig().TypeServerDataBase == NorroRo.Common.Config.TypeServerDataBase.SQLITE)
            {
                sql = $@"SELECT TB_Resultado.ZAGR,
                                            TB_Resultado.NUM_POLIZA,
                                            SUM(TB_Resultado.PR_T) as TOTAL,
                                            SUM(TB_Resultado.PR_R) as RETENIDA,
                                            TB_Inciso.TIPO_CONSTRUCCION,
                                            TB_Inciso.NUM_PISOS,
                                            TB_Inciso.USO_INMUEBLE
                                            FROM
                                            TB_Resultado
                                            INNER JOIN TB_Inciso
                                            ON TB_Resultado.NUMREG = TB_Inciso.Id
                                            WHERE TB_Resultado.Ramo = {(int)ramo} AND TB_Resultado.EvaluacionId = {resultadosView.EvaluacionId}
                                            GROUP BY NUM_POLIZA, ZAGR, TB_Inciso.TIPO_CONSTRUCCION, TB_Inciso.NUM_PISOS, TB_Inciso.USO_INMUEBLE
                                            ORDER BY RETENIDA DESC
                                            LIMIT 25";
            }else
            {
            sql = $@"SELECT TOP 25
                                            TB_Resultado.ZAGR,
                                            TB_Resultado.NUM_POLIZA,
                                            SUM(TB_Resultado.PR_T) as TOTAL,
                                            SUM(TB_Resultado.PR_R) as RETENIDA,
                                            TB_Inciso.TIPO_CONSTRUCCION,
                                            TB_Inciso.NUM_PISOS,
                                            TB_Inciso.USO_INMUEBLE
                                            FROM
                                            TB_Resultado
                                            INNER JOIN TB_Inciso
                                            ON TB_Resultado.NUMREG = TB_Inciso.Id
                                            WHERE TB_Resultado.Ramo = {(int)ramo} AND TB_Resultado.EvaluacionId = {resultadosView.EvaluacionId}
                                            GROUP BY NUM_POLIZA, ZAGR, TB_Inciso.TIPO_CONSTRUCCION, TB_Inciso.NUM_PISOS, TB_Inciso.USO_INMUEBLE
                                            ORDER BY RETENIDA DESC";
            }

            var _TOP_Items = _applicationDbContext.ExecuteQuery<TOP_Item>(sql);

            List<ItemTop> itemTops = new List<ItemTop>();

            // i is the 1-based rank. It is written to the ZAGR property, while the zone itself
            // goes to Estado.
            int i = 1;
            foreach (var item in _TOP_Items)
            {
                ItemTop itemTop = new ItemTop();
                itemTop.ZAGR = i.ToString();

                // For SISMO the zone text is kept as stored; other branches pass it through
                // CorrigeZonaHIDRO.
                if (reporteModel.Ramo == RAMO.SISMO)
                {
                    itemTop.Estado = item.ZAGR;
                }
                else
                {
                    itemTop.Estado = CorrigeZonaHIDRO(item.ZAGR);
                }

                itemTop.Num_Poliza = item.NUM_POLIZA;
                itemTop.Total = item.TOTAL;
                itemTop.Retenida = item.RETENIDA;

                itemTop.Tipo_Construc = item.TIPO_CONSTRUCCION;
                itemTop.Num_Pisos = item.NUM_PISOS.ToString();
                itemTop.Uso_Inmueb = item.USO_INMUEBLE.ToString();

                itemTops.Add(itemTop);
                i += 1;
            }

            // The sums cover only the listed items. Porcentaje is their retained PR against the
            // portfolio's total PR_R from Asegurables: 400 out of 1,000 gives 40.
            Top top = new Top()
            {
                items = itemTops,
                Total_Real = itemTops.Sum(i => i.Total),
                Retenida_Real = itemTops.Sum(i => i.Retenida),
                Total = FormatNumber(itemTops.Sum(i => i.Total), moneda),
                Retenida = FormatNumber(itemTops.Sum(i => i.Retenida), moneda),
                Porcentaje = itemTops.Sum(i => i.Retenida) / reporteModel.sumasAsegurables.Totales.PR_R_Real * 100
            };

            reporteModel.top = top;
        }

        /// <summary>
        /// Uses the same ranking as Recupera_Top, but NUMREG is part of the grouping, so each item
        /// is a single inciso. The result is stored in reporteModel.topIncisos.
        /// </summary>
        private void Recupera_TopIncisos(ref ReporteModel reporteModel, ResultadosViewModel resultadosView, RAMO ramo)
        {

            string sql = "";
            if (ConfigManager.GetConfig().TypeServerDataBase == NorroRo.Common.Config.TypeServerDataBase.SQLITE)
            {
                sql = $@"SELECT TB_Resultado.NUMREG,
                                            TB_Resultado.ZAGR,
                                            TB_Resultado.NUM_POLIZA,
                                            SUM(TB_Resultado.PR_T) as TOTAL,
                                            SUM(TB_Resultado.PR_R) as RETENIDA,
                                            TB_Inciso.TIPO_CONSTRUCCION,
                                            TB_Inciso.NUM_PISOS,
                                            TB_Inciso.USO_INMUEBLE
                                            FROM
                                            TB_Resultado
                                            INNER JOIN TB_Inciso
                                            ON TB_Resultado.NUMREG = TB_Inciso.Id
                                            WHERE TB_Resultado.Ramo = {(int)ramo} AND TB_Resultado.EvaluacionId = {resultadosView.EvaluacionId}
                                            GROUP BY NUMREG,NUM_POLIZA, ZAGR, TB_Inciso.TIPO_CONSTRUCCION, TB_Inciso.NUM_PISOS, TB_Inciso.USO_INMUEBLE
                                            ORDER BY RETENIDA DESC
                                            LIMIT 25";
            }else
            {
            sql = $@"SELECT TOP 25
                                            TB_Resultado.NUMREG,
                                            TB_Resultado.ZAGR,
                                            TB_Resultado.NUM_POLIZA,
                                            SUM(TB_Resultado.PR_T) as TOTAL,
                                            SUM(TB_Resultado.PR_R) as RETENIDA,
                                            TB_Inciso.TIPO_CONSTRUCCION,
                                            TB_Inciso.NUM_PISOS,
                                            TB_Inciso.USO_INMUEBLE
                                            FROM
                                            TB_Resultado
                                            INNER JOIN TB_Inciso
                                            ON TB_Resultado.NUMREG = TB_Inciso.Id
                                            WHERE TB_Resultado.Ramo = {(int)ramo} AND TB_Resultado.EvaluacionId = {resultadosView.EvaluacionId}
                                            GROUP BY NUMREG,NUM_POLIZA, ZAGR, TB_Inciso.TIPO_CONSTRUCCION, TB_Inciso.NUM_PISOS, TB_Inciso.USO_INMUEBLE
                                            ORDER BY RETENIDA DESC";
            }

            var _TOP_Items = _applicationDbContext.ExecuteQuery<TOP_Item>(sql);

            List<ItemTop> itemTops = new List<ItemTop>();

            int i = 1;
            foreach (var item in _TOP_Items)
            {
                ItemTop itemTop = new ItemTop();
                itemTop.ZAGR = i.ToString();

                if (reporteModel.Ramo == RAMO.SISMO)
                {
                    itemTop.Estado = item.ZAGR;
                }
                else
                {
                    itemTop.Estado = CorrigeZonaHIDRO(item.ZAGR);
                }

                itemTop.Num_Reg = item.NUM_REG;
                itemTop.Num_Poliza = item.NUM_POLIZA;
                itemTop.Total = item.TOTAL;
                itemTop.Retenida = item.RETENIDA;

                itemTop.Tipo_Construc = item.TIPO_CONSTRUCCION;
                itemTop.Num_Pisos = item.NUM_PISOS.ToString();
                itemTop.Uso_Inmueb = item.USO_INMUEBLE.ToString();

                itemTops.Add(itemTop);
                i += 1;
            }

            Top top = new Top()
            {
                items = itemTops,
                Total_Real = itemTops.Sum(i => i.Total),
                Retenida_Real = itemTops.Sum(i => i.Retenida),
                Total = FormatNumber(itemTops.Sum(i => i.Total), moneda),
                Retenida = FormatNumber(itemTops.Sum(i => i.Retenida), moneda),
                Porcentaje = itemTops.Sum(i => i.Retenida) / reporteModel.sumasAsegurables.Totales.PR_R_Real * 100
            };

            reporteModel.topIncisos = top;
        }

        /// <summary>
        /// Copies the preformatted total and retained SP values from the branch's summary into the
        /// model's deviation entry.
        /// </summary>
        private void Recupera_SP(ref ReporteModel reporteModel, ResultadosViewModel resultadosView, RAMO ramo)
        {
            ResultadoModel resultadoModel = null;
            if (ramo == RAMO.SISMO)
            {
                resultadoModel = resultadosView.ResumenResultados.SISMO;
            }
            else if (ramo == RAMO.HIDRO)
            {
                resultadoModel = resultadosView.ResumenResultados.HIDRO;
            }
            else
            {
                // AMBOS is rejected here; GeneraReporteRamos passes SISMO and HIDRO separately and
                // never AMBOS.
                throw new NotSupportedException(string.Format("El ramo {0} no es soportado.", ramo.ToString()));
            }

            reporteModel.desviacion = new DesviacionEstandard()
            {
                Label = "SP",
                Total = resultadoModel.SPTotalS,
                Retenida = resultadoModel.SPRetenidoS
            };
        }


        private void RecuperaPMLsZAGR(ref ReporteModel reporteModel, ResultadosViewModel resultadosView, RAMO ramo)
        {

        }

        /// <summary>
        /// Builds one PML row per period of the branch. Each period also gets a ruin-probability
        /// row that repeats its year and its total ratio.
        /// </summary>
        private void RecuperaPMLs(ref ReporteModel reporteModel, ResultadosViewModel resultadosView, RAMO ramo)
        {
            List<PML_Globales> pml_Globales = new List<PML_Globales>();
            List<Probabilidad_Ruina> probabilidad_Ruinas = new List<Probabilidad_Ruina>();
            // Any branch other than SISMO reads the HIDRO periods.
            List<Periodo> periodos = ramo == RAMO.SISMO ? resultadosView.PeriodosSismo : resultadosView.PeriodosHidro;
            foreach (Periodo periodo in periodos)
            {

                PML_Globales pmlg = new PML_Globales();
                pmlg.Anio = periodo.Anio;
                pmlg.PML_Total_Real = periodo.Total;
                // The C2 text uses the current culture's currency format, not FormatNumber.
                pmlg.PML_Total = periodo.Total.ToString("C2");
                // These ratios are fractions, not percentages: a period total of 50 against an
                // insured sum of 1,000 gives 0.05. The retained ratio divides by the retained sum
                // instead.
                pmlg.PML_Total_P = periodo.Total / reporteModel.sumasAsegurables.Totales.SumaAsegurada_Real;

                pmlg.PML_Retenida_Real = periodo.Retenido;
                pmlg.PML_Retenida = periodo.Retenido.ToString("C2");
                pmlg.PML_Retenida_P = periodo.Retenido / reporteModel.sumasAsegurables.Totales.SumaRetenida_Real;

                pml_Globales.Add(pmlg);
                probabilidad_Ruinas.Add(new Probabilidad_Ruina() { Anio = pmlg.Anio, PMLTotal = pmlg.PML_Total_P });
            }

            reporteModel.probabilidad_Ruina = probabilidad_Ruinas;
            reporteModel.Pml = pml_Globales;
        }

        /// <summary>
        /// Runs one aggregate over all result rows of the evaluation and branch. The row is stored
        /// as the portfolio totals and as the valued-record count that later steps divide by.
        /// </summary>
        private void Asegurables(ref ReporteModel reporteModel, ResultadosViewModel resultadosView, RAMO ramo)
        {
            var sql = $@"SELECT Count(*) as NUMS_REG,SUM(Asegurable) as ASEGURABLE,AVG(Asegurable) as AVG_ASEGURABLE,SUM(Asegurada) ASEGURADA,AVG(Asegurada) as AVG_ASEGURADA, SUM(Retenida) RETENIDA,AVG(Retenida) as AVG_RETENIDA,SUM(PR_T) as PR_T,SUM(PR_R) as PR_R FROM TB_Resultado WHERE Ramo = {(int)ramo} AND EvaluacionId = {resultadosView.EvaluacionId}";
            var _Asegurables = _applicationDbContext.ExecuteQuery<Asegurables>(sql).FirstOrDefault();

            // Later steps read sumasAsegurables.Totales, so they rely on this row being present.
            if (_Asegurables != null)
            {
                //Main values
                var sumasAsegurables = new SumasAsegurables();
                SetMainValues(_Asegurables, sumasAsegurables);
                // Registros_Valuables_Real is the denominator for the Porcentaje values in
                // Uso_Cartera and Tipo_Estructural.
                reporteModel.Registros_Valuables_Real = _Asegurables.NUMS_REG;

                //Main values containier
                Conceptos conceptos = new Conceptos();
                conceptos.Totales = sumasAsegurables;

                reporteModel.sumasAsegurables = conceptos;
            }
        }

        /// <summary>
        /// Rolls results up from zones to states. Each zone row's sums are added to the entry for
        /// its state, and zones whose code cannot be resolved are dropped. Missing states are then
        /// added as empty rows, and the list is formatted and stored on the concept that
        /// Asegurables created, together with the top state and its share of retained value.
        /// </summary>
        private void GetZonasAgrupacion(ref ReporteModel reporteModel, ResultadosViewModel resultadosView, RAMO ramo)
        {
            // This query returns only sums per zone, with no averages; averages are computed after
            // the zones are merged.
            var sql = $"SELECT Count(*) as NUMS_REG,SUM(Asegurable) as ASEGURABLE,SUM(Asegurada) ASEGURADA, SUM(Retenida) RETENIDA,SUM(PR_T) as PR_T,SUM(PR_R) as PR_R,ZAGR FROM TB_Resultado WHERE Ramo = {(int)ramo} AND EvaluacionId = {resultadosView.EvaluacionId} group by zagr order by RETENIDA desc ";
            var _ZAGR_Items = _applicationDbContext.ExecuteQuery<ZAGR_Item>(sql);

            List<SumasAsegurables> sumasAsegurables = new List<SumasAsegurables>();
            foreach (var i in _ZAGR_Items)
            {
                try
                {
                  
                    string cve = "";
                    if (reporteModel.Ramo == RAMO.SISMO)
                    {
                        // SISMO: the number after the first underscore is looked up in zs_cve, and
                        // the suffix of the matching key is the state code.
                        var v = int.Parse(i.ZAGR.Split('_')[1]);
                        cve = zs_cve.FirstOrDefault(x => x.Value.Contains(v)).Key.Split('_')[1];
                    }
                    else
                    {
                        // Other branches: the whole ZAGR text must parse as an integer, which is
                        // looked up in zh_cve.
                        var v = int.Parse(i.ZAGR);
                        cve = zh_cve.FirstOrDefault(x => x.Value.Contains(v)).Key.Split('_')[1];
                    }

                    var valEstado = estados.FirstOrDefault(i => i.CVE == cve).Estado;
                    // Several zones can share one state, so the first zone creates the entry and
                    // later ones add to it. For example, zones 2 and 3 both sit under Zona_02 in
                    // zs_cve, so 10 and 5 records give 15 for code 02.
                    var suma = sumasAsegurables.FirstOrDefault(i => i.CVE == cve);
                    if (suma == null)
                    {
                        suma = new SumasAsegurables();
                        suma.CVE = cve;
                        suma.Estado = Corrige_Estado(valEstado.Trim());
                        sumasAsegurables.Add(suma);
                    }
                    suma.Numero_Registros_Real += i.NUMS_REG;
                    suma.SumaAsegurable_Real += i.ASEGURABLE;
                    suma.SumaAsegurada_Real += i.ASEGURADA;
                    suma.SumaRetenida_Real += i.RETENIDA;
                    suma.PR_R_Real += i.PR_R;
                    suma.PR_T_Real += i.PR_T;

                }
                catch (Exception ex)
                {
                    // A zone of no state (one that does not parse, as "A1 Pen Yuc" or "", or has
                    // no entry) is left out; the zones after it are still counted.
                    Console.WriteLine(ex.Message);
                }
            }
            // Sorted by insured sum before padding, so the zero rows added below land after every
            // state that has data.
            sumasAsegurables = sumasAsegurables.OrderByDescending(i=> i.SumaAsegurada_Real).ToList();
            // Every resolved code comes from estados, so padding brings the list up to all 32
            // codes.
            if (sumasAsegurables.Count != 32)
            {
                foreach (var asegurables in estados)
                {
                    if (sumasAsegurables.FirstOrDefault(i=> i.CVE == asegurables.CVE) == null)
                    {
                        sumasAsegurables.Add(new SumasAsegurables() { CVE = asegurables.CVE, Estado = Corrige_Estado(asegurables.Estado) });
                    }
                }
            }

            //Normalize Strings
            foreach (var sa in sumasAsegurables)
            {
                sa.Numero_Registros = sa.Numero_Registros_Real.ToString("N0");
                // Empty states keep only the count text; skipping them avoids dividing by a zero
                // count.
                if (sa.Numero_Registros_Real == 0)
                {
                    continue;
                }
               

                sa.SumaAsegurable = FormatNumber(sa.SumaAsegurable_Real,moneda);
                // Averages are recomputed as sum over count because one state row may merge
                // several zones: 3,000 across 4 records gives 750.
                sa.AVGSumaAsegurabe_Real = sa.SumaAsegurable_Real / sa.Numero_Registros_Real;
                sa.AVGSumaAsegurabe = FormatNumber(sa.AVGSumaAsegurabe_Real,moneda);

                sa.SumaAsegurada = FormatNumber(sa.SumaAsegurada_Real,moneda);
                sa.AVGSumaAsegurada_Real = sa.SumaAsegurada_Real / sa.Numero_Registros_Real;
                sa.AVGSumaAsegurada = FormatNumber(sa.AVGSumaAsegurada_Real,moneda);

                sa.SumaRetenida = FormatNumber(sa.SumaRetenida_Real,moneda);
                sa.AVGSumaRetenida_Real = sa.SumaRetenida_Real / sa.Numero_Registros_Real;
                sa.AVGSumaRetenida = FormatNumber(sa.AVGSumaRetenida_Real,moneda);

                sa.PR_T = FormatNumber(sa.PR_T_Real,moneda);
                sa.PR_R = FormatNumber(sa.PR_R_Real,moneda);

            }
            
            
            reporteModel.sumasAsegurables.SumasAsegurables = sumasAsegurables;
            // The first entry is the state with the largest insured sum, but Porcentaje uses its
            // retained sum against the portfolio's retained total: 300 of 1,200 gives 25. Totales
            // must already have been set by Asegurables.
            reporteModel.sumasAsegurables.Value_Filtro = sumasAsegurables[0].Estado;
            reporteModel.sumasAsegurables.Porcentaje = sumasAsegurables[0].SumaRetenida_Real / reporteModel.sumasAsegurables.Totales.SumaRetenida_Real
                * 100;
        }

        /// <summary>
        /// Copies headline values from the branch's result summary; only SISMO and HIDRO are
        /// accepted.
        /// </summary>
        private void ValoresPrincipales(ref ReporteModel reporteModel, ResultadosViewModel resultadosView, RAMO ramo)
        {
            ResultadoModel resultadoModel = null;
            if (ramo == RAMO.SISMO) { 
                resultadoModel = resultadosView.ResumenResultados.SISMO;
            }
            else if (ramo == RAMO.HIDRO) {
                resultadoModel = resultadosView.ResumenResultados.HIDRO;
            }
            else
            {
                throw new NotSupportedException(string.Format("El ramo {0} no es soportado.", ramo.ToString()));
            }

            reporteModel.Suma_Asegurada_Total = resultadoModel.ValorAsegurableS;
            reporteModel.Suma_Asegurada = resultadoModel.ValorAseguradoS;
            reporteModel.Suma_Retencion = resultadoModel.ValorRetenidoS;

            reporteModel.Total_Prima = resultadoModel.PrimaTotalS;
            reporteModel.Retenida_Prima = resultadoModel.PrimaRetenidaS;

            // The per-mille rates are converted with the default ToString, so their text follows
            // the current culture.
            reporteModel.Millar_Total_Prima = resultadoModel.CTT_Real.ToString();
            reporteModel.Millar_Retenida_Prima = resultadoModel.CTR_Real.ToString();

            // Retention is retained value over insured value, in percent and rounded to two
            // places: 750 of 1,000 gives "75".
            reporteModel.Retencion = Math.Round((resultadoModel.ValorRetenido / resultadoModel.ValorAsegurado) * 100, 2).ToString();
        }

        /// <summary>
        /// Copies one aggregate row into both the raw fields and the FormatNumber text fields. A
        /// zero count sets only the count fields and returns, leaving every amount at its default.
        /// </summary>
        private void SetMainValues(Asegurables asegurables, SumasAsegurables sumasAsegurables)
        {
            sumasAsegurables.Numero_Registros_Real = asegurables.NUMS_REG;
            sumasAsegurables.Numero_Registros = asegurables.NUMS_REG.ToString("N0");
            if (sumasAsegurables.Numero_Registros_Real == 0)
            {
                return;
            }
         

            sumasAsegurables.SumaAsegurable = FormatNumber(asegurables.ASEGURABLE,moneda);
            sumasAsegurables.SumaAsegurable_Real = asegurables.ASEGURABLE;
            sumasAsegurables.AVGSumaAsegurabe = FormatNumber(asegurables.AVG_ASEGURABLE,moneda);
            sumasAsegurables.AVGSumaAsegurabe_Real = asegurables.AVG_ASEGURABLE;

            sumasAsegurables.SumaAsegurada = FormatNumber(asegurables.ASEGURADA,moneda);
            sumasAsegurables.SumaAsegurada_Real = asegurables.ASEGURADA;
            sumasAsegurables.AVGSumaAsegurada = FormatNumber(asegurables.AVG_ASEGURADA,moneda);
            sumasAsegurables.AVGSumaAsegurada_Real = asegurables.AVG_ASEGURADA;

            sumasAsegurables.SumaRetenida = FormatNumber(asegurables.RETENIDA,moneda);
            sumasAsegurables.SumaRetenida_Real = asegurables.RETENIDA;
            sumasAsegurables.AVGSumaRetenida = FormatNumber(asegurables.AVG_RETENIDA,moneda);
            sumasAsegurables.AVGSumaRetenida_Real = asegurables.AVG_RETENIDA;

            sumasAsegurables.PR_T = FormatNumber(asegurables.PR_T,moneda);
            sumasAsegurables.PR_T_Real = asegurables.PR_T;
            sumasAsegurables.PR_R = FormatNumber(asegurables.PR_R,moneda);
            sumasAsegurables.PR_R_Real = asegurables.PR_R;
        }
        #endregion
        #region Reportes por Ramos

        /// <summary>
        /// Expands four abbreviated HIDRO zone names for display; any other zone text is returned
        /// unchanged.
        /// </summary>
        private string CorrigeZonaHIDRO(string zona)
        {
            if (zona == "A1 Pen Yuc") return "Alfa 1 Península de Yucatán";
            if (zona == "A1 Pac Sur") return "Alfa 1 Pacífico Sur";
            if (zona == "A1 Int Rep") return "Alfa 1 Interior de la República";
            if (zona == "A1 Golfo MX") return "Alfa 1 Golfo de México";
            return zona;
        }
        /// <summary>
        /// Normalizes state names for display. Any name containing Distrito Federal becomes CDMX.
        /// Each later check accepts several spellings of one state, matched by Contains, and
        /// returns a single form. Names that match nothing come back unchanged.
        /// </summary>
        public static string Corrige_Estado(string Estado)
        {
            if (Estado.Contains("Distrito Federal")) { return "CDMX"; }
            if (Estado.Contains("M?xico") || Estado.Contains("MÃ©xico") || Estado.Contains("MÃƒÂ©xico")) { return "México"; }
            if (Estado.Contains("Michoac?n") || Estado.Contains("MichoacÃ¡n") || Estado.Contains("MichoacÃƒÂ¡n")) { return "Michoacán"; }
            if (Estado.Contains("Quer?taro") || Estado.Contains("QuerÃ©taro") || Estado.Contains("QuerÃƒÂ©taro")) { return "Querétaro"; }
            if (Estado.Contains("Potos?") || Estado.Contains("PotosÃ\u00AD") || Estado.Contains("PotosÃ\u00AD-") || Estado.Contains("PotosÃƒÂ\u00AD")) { return "San Luis Potosí"; }
            if (Estado.Contains("Le?n") || Estado.Contains("LeÃ³n") || Estado.Contains("LeÃƒÂ³n")) { return "Nuevo León"; }
            if (Estado.Contains("Yucat?n") || Estado.Contains("YucatÃ¡n") || Estado.Contains("YucatÃƒÂ¡n")) { return "Yucatán"; }
            return Estado;
        }
        /// <summary>
        /// Writes an amount as words for millions and thousands, followed by a padded remainder
        /// with two decimals, and ends with pesos or dólares. For example, 2,345,678.9 gives "2
        /// millones 345 mil 678.90 pesos" where the current culture uses a point for decimals.
        /// </summary>
        public static string FormatNumber(double number, string moneda = "MXN")
        {
            string pesos = "";
            long nop = 0;
            if (number >= 1000000)
            {
                // Computes whole millions. Exactly one million is written in the singular, and
                // 1,000 or more millions get group separators.
                nop = (long)number / 1000000;
                if (nop == 1)
                    pesos = nop.ToString() + " millón ";
                else
                {
                    if (nop < 1000)
                        pesos = nop.ToString() + " millones ";
                    else
                        pesos = nop.ToString("N0") + " millones ";
                }
            }
            long mp = 0;
            // The thousands below the millions are found only when there are millions.
            if (nop > 0)
            {
                mp = (long)number - (nop * 1000000);
            }
            if (mp > 0)
            {
                mp = mp / 1000;
                // After a million part, the thousands are padded to three digits: 1,005,000 gives
                // "1 millón 005 mil 000.00 pesos".
                string s_mp = nop > 0 ? mp.ToString().PadLeft(3, '0') : mp.ToString();
                pesos += s_mp + " mil ";
            }
            // Amounts without millions take their thousands here instead: 45,300.5 gives "45 mil
            // 300.50 pesos".
            if (number < 999999 && number >= 1000)
            {
                mp = (long)number / 1000;
                string s_mp = (nop > 0 || mp > 10000 ? mp.ToString().PadLeft(3, '0') : mp.ToString());
                pesos += s_mp + " mil ";
            }
            // From 1,000 up, the remainder is padded to six characters, so 5 becomes 005.00.
            // Smaller amounts are written plainly, so 12.5 becomes "12.50 pesos".
            if (number >= 1000)
                pesos += Math.Round(number % 1000, 2).ToString("N2").PadLeft(6, '0');
            else
                pesos += Math.Round(number % 1000, 2).ToString("N2");
            // Only the exact text "MXN", which is the default, selects pesos; any other value
            // selects dólares.
            if (moneda == "MXN")
            {
                pesos += " pesos";
            }
            else
            {
                pesos += " dólares";
            }
            return pesos;
        }

        /// <summary>
        /// Returns the latitude and longitude of each result row for the evaluation and branch last
        /// stored in the fields. Before any executive report has run, both fields are 0.
        /// </summary>
        public IEnumerable<CoordinateResult> GetResultsUbications()
        {

            string sql = $"SELECT TB_Resultado.LATITUD as Latitud,TB_Resultado.LONGITUD as Longitud FROM TB_Resultado WHERE Ramo = {(int)ramo} AND EvaluacionId = {evaluacionId} ";
            var coordinates = _applicationDbContext.ExecuteQuery<CoordinateResult>(sql);
            return coordinates;
        }
        #endregion


        #region Anexos


        #endregion


    }
}
