/*
 * Runs one stage of a loss-evaluation job over insurance portfolios, chosen by the command-line
 * arguments. The stages are loading portfolio files into binary files, evaluating events for one
 * chunk, accumulating all chunks into result files, or evaluating one packed scenario. Main sets
 * the culture and reads the licence into seg. Ejecuta then reads the JSON configuration into
 * _analysis, clears the options the licence does not enable, and dispatches on the process type.
 * The loaders fill the shared static miCartera and Evaluacion from SQLite or Access files. The
 * later stages reload the binaries the load stage wrote, so the stages must run in the order load,
 * compute, accumulate. Accumulation writes the general results, loss tables, shapefiles, metadata
 * and a zipped project, passing totals between the writers through static fields.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Text;
using System.Text.Json;
using Microsoft.Data.Sqlite;
using Serilog;
using R.Seguridad;
using R.ResEvaluacion;
using R.Evaluacion;
using R.Cartera;
using R.ClasesGenerales;
using R.ClasesVarias;
using Sistema_R_Core.Common;
using WELTEZO.FileTypes;
using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Zip.Compression;
using WELTEZO.Seguro;

namespace Sistema_R_Core
{
    partial class SistemaR_Core
    {
        /// <summary>
        /// Licence settings deserialized by Security. validateConfig and several loaders read its
        /// flags to turn features off. Its OEDResults, GroundUp and VersionCompleta values are
        /// passed on to accumulation, project saving and the general results writer.
        /// </summary>
        private static Security seg;
        /// <summary>
        /// Job configuration deserialized from the JSON file named by the first argument. Every
        /// stage reads paths, dates and options from it. Ejecuta overwrites ProcessType, pIni, pTot
        /// and the time of day of CutOffDate from the arguments and the clock.
        /// </summary>
        private static Assessment _analysis;

        /// <summary>
        /// Hazard and country tables handed to every portfolio loader and CEvaluacion constructor,
        /// so they must be filled before loading. countriesAvailable is set by initCountries or
        /// initCountriesEsc.
        /// </summary>
        private static Hashtable perilsAvailable = null, countriesAvailable = null;
        /// <summary>
        /// localPath is the folder that holds the running assembly. Main sets it first because
        /// Security reads the licence file from it and the vulnerability class loading scans it.
        /// </summary>
        private static string localPath = string.Empty, NombreTablaIndp;

        /// <summary>
        /// Set by Security when the licence is expired or has just expired. Ejecuta logs it and
        /// exits as soon as logging is initialized, so a non-empty value stops every process type
        /// before any work.
        /// </summary>
        private static string msjEx = string.Empty;
        private static CAdoNet OAdoNet;

        /// <summary>
        /// Portfolio of the current stage. Each loader and stage branch replaces it with a new
        /// CCartera, and the result writers read it as a static rather than as a parameter, so it
        /// must hold the right portfolio when they run.
        /// </summary>
        private static R.Cartera.CCartera miCartera = null;
        private static R.Evaluacion.CEvaluacion Evaluacion = null;

        /// <summary>
        /// Per-type error, record and warning counts. They are filled by the
        /// GeneraConteoErroresXCartera event while loading, or read back by cargarBinario_miniR,
        /// and written with the binaries. The index is the event's type argument, so it must stay
        /// within 0..4.
        /// </summary>
        private static int[] errorsPortolio = new int[5];
        private static int[] recordsPortolio = new int[5];
        private static int[] warningsPortolio = new int[5];

        private static List<string> ErroresAut = new List<string>();
        private static List<string> notificaciones = new List<string>();
        /// <summary>
        /// Source file per slot as the loaders assign them: 0 individual, 1 collective, 2 cluster,
        /// 3 rnv, 4 micro.
        /// </summary>
        private static string[] RutaCartera = new string[5];
        /// <summary>
        /// Paths handed to generaArchivoCNSF_Reg when the general results are written. The
        /// accumulation branches set them either from the configuration or from the table names
        /// stored in the loaded portfolio binary.
        /// </summary>
        private static string RutaIndependientes = string.Empty;
        private static string RutaColectiva = string.Empty;
        private static string RutaCumulos = string.Empty;
        private static string RutaRNV = string.Empty;
        private static string RutaMicro = string.Empty;
        private static string RutaNegocioAct = string.Empty;

        /// <summary>
        /// Result holder recreated at the start of each portfolio pass; AcumulaResultadosBin fills
        /// it during accumulation.
        /// </summary>
        private static CResEvaluacion misResultados = null;

        /// <summary>
        /// Totals from the model most recently handled by EscribeResultadosGeneralesOrg.
        /// GeneraArchivoResultadosYFuenteOrg copies them into the portfolio hashtable, so it must
        /// run after that method.
        /// </summary>
        private static double SumaRetenidaPolizasIndividualesGlobal, SumaRetenidaPolizasColectivasGlobal, SumaRetenidaGlobal;
        private static double SumaAseguradaGlobal, SumaAsegurableGlobal;
        private static double SumaAseguradaGlobalSismo, SumaAseguradaGlobalRetenidaSismo, SumaAsegurableGlobalSismo;
        private static double SumaAseguradaGloballHidro, SumaAseguradaGlobalRetenidaHidro, SumaAsegurableGlobalHidro;
        private static double SumaAseguradaGloballVolcan, SumaAseguradaGlobalRetenidaVolcan, SumaAsegurableGlobalVolcan;
        /// <summary>
        /// Non-valuable risk insured and retained totals. Both result writers recompute them from
        /// DatosRiesgosNoValuables, so their value is that of the last writer run.
        /// </summary>
        private static double ValorAsegurableRiesNoVal, ValorRetenidoRiesNoVal;
        private static double SumaValorAsegurableTotal;
        private static double SumaIndemnizableTotal;

        private static double[] ValoresInformacionComplementaria = new double[14];

        /// <summary>
        /// Entry point. It resolves the program folder, picks the culture, checks the licence and
        /// then runs the job. Any exception escaping these steps prints its message and ends the
        /// process with exit code -1.
        /// </summary>
        static void Main(string[] args)
        {
            try
            {
                localPath = Directory.GetParent(Assembly.GetExecutingAssembly().Location).FullName;
                // The culture is set before anything else, so resource lookups and the number
                // formats in the log lines follow it.
                setCulture();
                // The licence must be loaded before Ejecuta, because validateConfig and the
                // loaders read seg and an expiry is reported through msjEx.
                Security();
                Ejecuta(args);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                Environment.Exit(-1);
            }
        }

        /// <summary>
        /// Runs the job the arguments name, once the licence has been read into seg.
        /// </summary>
        internal static void Ejecuta(string[] args)
        {
            try
            {
                // Exactly four arguments are expected: configuration path, process type, first
                // chunk and total chunks. Any other count prints a message and exits with -1.
                if (args.Length == 4)
                {
                    // If the configuration cannot be read, checkConfig prints the error and
                    // returns false. Ejecuta then returns without running anything, and the
                    // process ends normally with exit code 0.
                    if (checkConfig(args[0]))
                    {
                        // Reserve mode is switched on here for every run, whatever the
                        // configuration says. The L, LC and LS branches below therefore take
                        // their reserve path whenever the licence enables reserves.
                        _analysis.reserve = true;
                        // Must come after both seg and _analysis are loaded and after reserve is
                        // switched on above, since it only ever clears options.
                        validateConfig();
                        try
                        {
                            _analysis.ProcessType = args[1];
                            // Convert.ToInt32 throws on non-numeric chunk arguments. The catch
                            // below logs and rethrows, and the outer catch exits with -1.
                            _analysis.pIni = Convert.ToInt32(args[2]);
                            _analysis.pTot = Convert.ToInt32(args[3]);
                            // Keeps the configured cut-off date but replaces its time of day with
                            // the current time. For example, a cut-off of 31 December at 00:00 run
                            // at 14:05:09 becomes 31 December 14:05:09.
                            _analysis.CutOffDate = new DateTime(_analysis.CutOffDate.Year, _analysis.CutOffDate.Month, _analysis.CutOffDate.Day, DateTime.Now.Hour, DateTime.Now.Minute, DateTime.Now.Second);

                            // The log is opened only here, once the configuration is known.
                            // Nothing before this point can use WriteLog, which is why Security
                            // only stores its message in msjEx.
                            Utilities.InitializeLog(_analysis);

                            // An expired licence is reported only now, once logging works, and
                            // ends the process with exit code 0 before any stage runs.
                            if (!string.IsNullOrEmpty(msjEx))
                            {
                                WriteLog(msjEx);
                                Environment.Exit(0);
                            }

                            WriteLog("Initializing proccess..");
                            WriteLog($"Culture: { CultureInfo.CurrentCulture.TwoLetterISOLanguageName }");
                            // Process types are L (load portfolios into binaries), LC (compute one
                            // chunk), LS (accumulate and write results) and esc (evaluate a
                            // scenario). An unknown type matches no case, and the run ends after
                            // the log lines above.
                            switch (_analysis.ProcessType)
                            {
                                // Load stage: reads the configured portfolio files and saves
                                // portfolioData.bin and buildings.bin in the results folder for
                                // the later stages.
                                case "L":
                                    {
                                        #region Cargar
                                        // The hazard and country tables must exist before loading,
                                        // because every loader receives them.
                                        initHazard();
                                        initCountries();

                                        WriteLog("Loading portfolio...");

                                        //OJO1: Esto se modifica porque tambien seria necesario un CResEvaluacion para cada portafolio en Reserva
                                        misResultados = new CResEvaluacion(false, _analysis.SystemPath);
                                        // Without reserves the portfolio is loaded once. With
                                        // reserves it is loaded twice, first as the reserve set
                                        // and then as the normal set.
                                        if (!_analysis.reserve)
                                        {
                                            // For .xml, .csv or an unrecognized extension no
                                            // loader runs, so miCartera keeps its earlier value
                                            // and the log line below reads from it.
                                            loadPortolios();
                                            WriteLog($"Portfolio Loaded: Policies: {miCartera.NumPolizas:N0} | Buildings: {miCartera.NumEdificios + miCartera.DatosRiesgosNoValuables.Count:N0} | Errors: {errorsPortolio.Sum():N0} | Warnings: {warningsPortolio.Sum():N0}");
                                            // The error, record and warning counts are saved with
                                            // the portfolio so that LC and LS can read them back
                                            // with cargarBinario_miniR.
                                            miCartera.guardarBinario_miniR(Path.Combine(_analysis.ResultsPath, "portfolioData.bin"), errorsPortolio, recordsPortolio, warningsPortolio);
                                            miCartera.guardaEdificios(Path.Combine(_analysis.ResultsPath, "buildings.bin"));
                                        }
                                        else
                                        {
                                            // ix is passed to the loaders as eval: 1 produces the
                                            // files with the _reserve suffix and 2 the normal
                                            // ones. The no-argument loaders also pass 2, so the
                                            // second pass writes the same files as a non-reserve
                                            // run.
                                            for (int ix = 1; ix < 3; ix++)
                                            {
                                                // Recreated per pass, so each pass starts with fresh
                                                // results.
                                                misResultados = new CResEvaluacion(false, _analysis.SystemPath);

                                                // -1 is passed as ixPctRet. The SQLite individual
                                                // loader forwards it, while the Access variant does
                                                // not pass it on.
                                                loadPortolios(-1, ix);
                                                switch (ix)
                                                {
                                                    case 1:
                                                        WriteLog($"Portfolio Loaded: Policies: {miCartera.NumPolizas:N0} | Buildings: {miCartera.NumEdificios + miCartera.DatosRiesgosNoValuables.Count:N0} | Errors: {errorsPortolio.Sum():N0} | Warnings: {warningsPortolio.Sum():N0}");
                                                        miCartera.guardarBinario_miniR(Path.Combine(_analysis.ResultsPath, $"portfolioData_reserve.bin"), errorsPortolio, recordsPortolio, warningsPortolio);
                                                        miCartera.guardaEdificios(Path.Combine(_analysis.ResultsPath, $"buildings_reserve.bin"));
                                                        break;
                                                    case 2:
                                                        WriteLog($"Portfolio Loaded: Policies: {miCartera.NumPolizas:N0} | Buildings: {miCartera.NumEdificios + miCartera.DatosRiesgosNoValuables.Count:N0} | Errors: {errorsPortolio.Sum():N0} | Warnings: {warningsPortolio.Sum():N0}");
                                                        miCartera.guardarBinario_miniR(Path.Combine(_analysis.ResultsPath, $"portfolioData.bin"), errorsPortolio, recordsPortolio, warningsPortolio);
                                                        miCartera.guardaEdificios(Path.Combine(_analysis.ResultsPath, $"buildings.bin"));
                                                        break;
                                                }
                                            }
                                        }

                                        WriteLog("Portfolio saved successfully");
                                        #endregion
                                        break;
                                    }
                                // Compute stage: evaluates chunk pIni of pTot against the binaries
                                // written by the load stage.
                                case "LC":
                                    {
                                        #region Calcular
                                        initHazard();
                                        initCountries();

                                        // The evaluator is built once and reused for both reserve
                                        // passes, while the portfolio and results are recreated
                                        // per pass.
                                        Evaluacion = new R.Evaluacion.CEvaluacion(perilsAvailable, _analysis.CutOffDate, _analysis.SystemPath);
                                        Evaluacion.reportProgress = _analysis.reportProgress;

                                        // Applies only when the licence left evalDetCont enabled
                                        // in validateConfig.
                                        if (_analysis.evalDetCont)
                                        {
                                            Evaluacion.ContenidosDetallado = 1.0; //Para que los contenidos se calculen de manera individual para riesgo-cobertura
                                        }

                                        if (!_analysis.reserve)
                                        {
                                            // Without reserves, only the normal binaries are read
                                            // and evaluated.
                                            misResultados = new CResEvaluacion(false, _analysis.SystemPath);
                                            miCartera = new CCartera();

                                            WriteLog("Loading portfolio...");
                                            // The counts arrays are passed by reference and
                                            // overwritten with the values saved by the load stage.
                                            miCartera.cargarBinario_miniR(Path.Combine(_analysis.ResultsPath, "portfolioData.bin"), ref errorsPortolio, ref recordsPortolio, ref warningsPortolio);
                                            miCartera.openEdis(Path.Combine(_analysis.ResultsPath, "buildings.bin"));
                                            // Besides the two .bin files, a buildings.idx file
                                            // must already exist beside them in the results
                                            // folder.
                                            miCartera.cargaIDXEdificiosUnix(Path.Combine(_analysis.ResultsPath, "buildings.idx"));
                                            WriteLog($"Portfolio Loaded: Policies: {miCartera.NumPolizas:N0} | Buildings {miCartera.NumEdificios + miCartera.HashRiesgosNoValuables.Count:N0} | Errors: {errorsPortolio.Sum():N0} | Warnings: {warningsPortolio.Sum():N0}");
                                            // The last argument marks the reserve pass; the
                                            // non-reserve run always passes false.
                                            Evaluacion.ProcesaEventosOld(_analysis.pIni, _analysis.pTot, miCartera, _analysis.ResultsPath, false, _analysis.lossEscDetail, _analysis.pmlZAGR, false, _analysis.lossEscPol, false);
                                        }
                                        else
                                        {
                                            // Pass 1 evaluates the reserve binaries with isReserve
                                            // true and pass 2 the normal ones. Each pass opens and
                                            // then closes its own building file.
                                            for (int i = 1; i < 3; i++)
                                            {
                                                misResultados = new CResEvaluacion(false, _analysis.SystemPath);
                                                miCartera = new CCartera();
                                                var cSufix = string.Empty;
                                                var isReserve = false;
                                                if (i == 1)
                                                {
                                                    cSufix = "_reserve";
                                                    isReserve = true;
                                                }
                                                else
                                                {
                                                    cSufix = string.Empty;
                                                    isReserve = false;
                                                }

                                                WriteLog($"Loading portfolio...");
                                                // The suffix selects the file set. For example, pass
                                                // 1 reads portfolioData_reserve.bin,
                                                // buildings_reserve.bin and buildings_reserve.idx.
                                                miCartera.cargarBinario_miniR(Path.Combine(_analysis.ResultsPath, $"portfolioData{cSufix}.bin"), ref errorsPortolio, ref recordsPortolio, ref warningsPortolio);
                                                miCartera.openEdis(Path.Combine(_analysis.ResultsPath, $"buildings{cSufix}.bin"));
                                                miCartera.cargaIDXEdificiosUnix(Path.Combine(_analysis.ResultsPath, $"buildings{cSufix}.idx"));
                                                WriteLog($"Portfolio Loaded: Policies: {miCartera.NumPolizas:N0} | Buildings {miCartera.NumEdificios + miCartera.DatosRiesgosNoValuables.Count:N0} | Errors: {errorsPortolio.Sum():N0} | Warnings: {warningsPortolio.Sum():N0}");

                                                WriteLog($"Computing chunk {_analysis.pIni} of {_analysis.pTot} ");
                                                // Event processing is skipped only when the
                                                // configuration holds exactly one portfolio and it
                                                // is of type rnv. With zero or several portfolios
                                                // the first test is already true, so FirstOrDefault
                                                // is never reached on an empty list.
                                                if (_analysis.Portfolios.Count != 1 || _analysis.Portfolios.FirstOrDefault().Type != portfolioType.rnv)
                                                {
                                                    Evaluacion.ProcesaEventosOld(_analysis.pIni, _analysis.pTot, miCartera, _analysis.ResultsPath, false, _analysis.lossEscDetail, _analysis.pmlZAGR, false, _analysis.lossEscPol, isReserve);
                                                }
                                                // Closes the building file opened by openEdis before
                                                // the next pass replaces miCartera.
                                                miCartera.closeEdis();
                                            }
                                        }

                                        WriteLog("The chunk computing ran successfully");
                                        #endregion
                                        break;
                                    }
                                // Accumulation stage: combines the chunk results into the final
                                // results and writes the result files and the zipped project.
                                case "LS":
                                    {
                                        #region Acumular
                                        initHazard();
                                        initCountries();

                                        if (!_analysis.reserve)
                                        {
                                            misResultados = new CResEvaluacion(false, _analysis.SystemPath);
                                            Evaluacion = new R.Evaluacion.CEvaluacion(perilsAvailable, _analysis.CutOffDate, _analysis.SystemPath);
                                            miCartera = new CCartera();

                                            WriteLog("Loading portfolio...");
                                            miCartera.cargarBinario_miniR(Path.Combine(_analysis.ResultsPath, "portfolioData.bin"), ref errorsPortolio, ref recordsPortolio, ref warningsPortolio);
                                            miCartera.openEdis(Path.Combine(_analysis.ResultsPath, "buildings.bin"));
                                            miCartera.cargaIDXEdificiosUnix(Path.Combine(_analysis.ResultsPath, "buildings.idx"));
                                            WriteLog($"Portfolio Loaded: Policies: {miCartera.NumPolizas:N0} | Buildings {miCartera.NumEdificios + miCartera.DatosRiesgosNoValuables.Count:N0} | Errors: {errorsPortolio.Sum():N0} | Warnings: {warningsPortolio.Sum():N0}");

                                            // A portfolio with neither buildings nor non-valuable
                                            // risks ends the process with exit code 0 after an
                                            // error line, so no result files are written.
                                            if (miCartera.NumEdificios + miCartera.DatosRiesgosNoValuables.Count == 0)
                                            {
                                                ErrorLog($"There are no buildings to compute, please check the Portfolio Errors.");
                                                Environment.Exit(0);
                                            }

                                            // When the only portfolio is of type rnv, nothing is
                                            // accumulated or written and the success line is not
                                            // logged.
                                            if (_analysis.Portfolios.Count != 1 || _analysis.Portfolios.FirstOrDefault().Type != portfolioType.rnv)
                                            {
                                                // Individual and collective paths come from the
                                                // table names stored in the loaded binary, while
                                                // cluster and rnv paths come from the configuration.
                                                // These paths are written into the general results
                                                // file.
                                                foreach (var _portfolio in _analysis.Portfolios)
                                                {
                                                    switch (_portfolio.Type)
                                                    {
                                                        case portfolioType.ind:
                                                            {
                                                                RutaIndependientes = miCartera.TablaOriginalIndependientes;
                                                                break;
                                                            }
                                                        case portfolioType.col:
                                                            {
                                                                RutaColectiva = miCartera.TablaOriginalColectivas;
                                                                break;
                                                            }
                                                        case portfolioType.cluster:
                                                            {
                                                                RutaCumulos = _portfolio.FileName;
                                                                break;
                                                            }
                                                        case portfolioType.rnv:
                                                            {
                                                                RutaRNV = _portfolio.FileName;
                                                                break;
                                                            }
                                                    }
                                                }

                                                WriteLog("Initializing accumulation process...");

                                                // Results for all pTot chunks are gathered into
                                                // Evaluacion and misResultados. The writers below
                                                // read Evaluacion.ConjuntoResultados, so they must
                                                // follow this call.
                                                Evaluacion.AcumulaResultadosBin(seg.OEDResults, _analysis.pTot, miCartera, misResultados, null, _analysis.ResultsPath, _analysis.pmlZAGR);
                                                // Must come before saving, because it fills the
                                                // static totals and writes the per-model files from
                                                // the accumulated results.
                                                EscribeArchivosResultadosYCargaErroresOrg();
                                                // Writes Resultados.resSisR in the results folder,
                                                // replacing any earlier file of that name.
                                                saveProjectRReg(Path.Combine(_analysis.ResultsPath, "Resultados.resSisR"), ref Evaluacion, ref miCartera, seg.GroundUp);
                                                WriteLog("Compute finished successfully");
                                            }
                                        }
                                        else
                                        {
                                            // The reserve set gets its own evaluator, results and
                                            // portfolio, kept apart from the statics so that the
                                            // normal set can use those afterwards.
                                            CResEvaluacion resultadosReser = new CResEvaluacion(false, _analysis.SystemPath);
                                            R.Evaluacion.CEvaluacion evaluacionReserva = new R.Evaluacion.CEvaluacion(perilsAvailable, _analysis.CutOffDate, _analysis.SystemPath);
                                            CCartera mCarteraReserva = new CCartera();

                                            WriteLog("Loading portfolio (Reserve)...");
                                            // These reads overwrite the counts arrays. The normal
                                            // load further down overwrites them again, so the
                                            // result writers see the normal set's counts.
                                            mCarteraReserva.cargarBinario_miniR(Path.Combine(_analysis.ResultsPath, "portfolioData_reserve.bin"), ref errorsPortolio, ref recordsPortolio, ref warningsPortolio);
                                            mCarteraReserva.openEdis(Path.Combine(_analysis.ResultsPath, "buildings_reserve.bin"));
                                            mCarteraReserva.cargaIDXEdificiosUnix(Path.Combine(_analysis.ResultsPath, "buildings_reserve.idx"));
                                            WriteLog($"Portfolio Loaded (Reserve): Policies: {mCarteraReserva.NumPolizas:N0} | Buildings {mCarteraReserva.NumEdificios + mCarteraReserva.DatosRiesgosNoValuables.Count:N0} | Errors: {errorsPortolio.Sum():N0} | Warnings: {warningsPortolio.Sum():N0}");

                                            foreach (var _portfolio in _analysis.Portfolios)
                                            {
                                                switch (_portfolio.Type)
                                                {
                                                    case portfolioType.ind:
                                                        {
                                                            RutaIndependientes = mCarteraReserva.TablaOriginalIndependientes;
                                                            break;
                                                        }
                                                    case portfolioType.col:
                                                        {
                                                            RutaColectiva = mCarteraReserva.TablaOriginalColectivas;
                                                            break;
                                                        }
                                                    case portfolioType.cluster:
                                                        {
                                                            RutaCumulos = _portfolio.FileName;
                                                            break;
                                                        }
                                                    case portfolioType.rnv:
                                                        {
                                                            RutaRNV = _portfolio.FileName;
                                                            break;
                                                        }
                                                }
                                            }

                                            WriteLog("Initializing accumulation process (Reserve)...");
                                            // Unlike AcumulaResultadosBin, the reserve
                                            // accumulation takes no OEDResults value. Its results
                                            // stay in evaluacionReserva for the premium files
                                            // below.
                                            evaluacionReserva.AcumulaResultadosBinReserva(_analysis.pTot, mCarteraReserva, resultadosReser, null, _analysis.ResultsPath, _analysis.pmlZAGR);

                                            // The statics are recreated so that the normal set's
                                            // accumulation and writers start empty.
                                            misResultados = new CResEvaluacion(false, _analysis.SystemPath);
                                            Evaluacion = new R.Evaluacion.CEvaluacion(perilsAvailable, _analysis.CutOffDate, _analysis.SystemPath);
                                            miCartera = new CCartera();

                                            WriteLog("Loading portfolio...");
                                            miCartera.cargarBinario_miniR(Path.Combine(_analysis.ResultsPath, "portfolioData.bin"), ref errorsPortolio, ref recordsPortolio, ref warningsPortolio);
                                            miCartera.openEdis(Path.Combine(_analysis.ResultsPath, "buildings.bin"));
                                            miCartera.cargaIDXEdificiosUnix(Path.Combine(_analysis.ResultsPath, "buildings.idx"));
                                            WriteLog($"Portfolio Loaded: Policies: {miCartera.NumPolizas:N0} | Buildings {miCartera.NumEdificios + miCartera.DatosRiesgosNoValuables.Count:N0} | Errors: {errorsPortolio.Sum():N0} | Warnings: {warningsPortolio.Sum():N0}");

                                            // Here the configured file names are also written back
                                            // into the portfolio, so the writers see the
                                            // configuration's paths rather than those stored in
                                            // the binary.
                                            foreach (var _portfolio in _analysis.Portfolios)
                                            {
                                                switch (_portfolio.Type)
                                                {
                                                    case portfolioType.ind:
                                                        {
                                                            miCartera.TablaOriginalIndependientes = _portfolio.FileName;
                                                            RutaIndependientes = miCartera.TablaOriginalIndependientes;
                                                            break;
                                                        }
                                                    case portfolioType.col:
                                                        {
                                                            miCartera.TablaOriginalColectivas = _portfolio.FileName;
                                                            RutaColectiva = miCartera.TablaOriginalColectivas;
                                                            break;
                                                        }
                                                    case portfolioType.cluster:
                                                        {
                                                            miCartera.TablaOriginalCumulos = _portfolio.FileName;
                                                            RutaCumulos = _portfolio.FileName;
                                                            break;
                                                        }
                                                    case portfolioType.rnv:
                                                        {
                                                            RutaRNV = _portfolio.FileName;
                                                            break;
                                                        }
                                                }
                                            }

                                            WriteLog("Initializing accumulation process...");
                                            Evaluacion.AcumulaResultadosBin(seg.OEDResults, _analysis.pTot, miCartera, misResultados, null, _analysis.ResultsPath, _analysis.pmlZAGR);
                                            // Writes the normal set's results first. The reserve
                                            // premium files below are additional outputs.
                                            EscribeArchivosResultadosYCargaErroresOrg();
                                            //Escribe los archivos Premiums para gráficos en R2Plus. Incluye PMPs Reserva
                                            foreach (string key in evaluacionReserva.mvarResultados.Keys)
                                            {
                                                // For each model in the reserve results, the premium
                                                // table written out is the row-by-row sum of the
                                                // normal and reserve tables. resultadosOriginales is
                                                // used without a null check, so every reserve model
                                                // key must also exist in the normal evaluation.
                                                resultadosReser = evaluacionReserva[key];
                                                var resultadosOriginales = Evaluacion[key];
                                                if (resultadosReser is not null)
                                                {
                                                    // Both tables come from the same generator, so they
                                                    // share the Tot and Ret columns read below.
                                                    var dtTmpReservas = resultadosReser.generaTablaDePrimas_numeric();
                                                    var dtTmpNormales = resultadosOriginales.generaTablaDePrimas_numeric();
                                                    if (dtTmpReservas is not null)
                                                    {
                                                        // An empty reserve table writes no file for that
                                                        // model.
                                                        if (dtTmpReservas.Rows.Count > 0)
                                                        {
                                                            // Rows are matched by position, so the normal table
                                                            // must list at least as many rows, in the same
                                                            // order, as the reserve one.
                                                            for (int i = 0; i <= dtTmpReservas.Rows.Count - 1; i++)
                                                            {
                                                                dtTmpReservas.Rows[i]["Tot"] = Convert.ToDouble(dtTmpNormales.Rows[i]["Tot"]) + Convert.ToDouble(dtTmpReservas.Rows[i]["Tot"]);
                                                                dtTmpReservas.Rows[i]["Ret"] = Convert.ToDouble(dtTmpNormales.Rows[i]["Ret"]) + Convert.ToDouble(dtTmpReservas.Rows[i]["Ret"]);
                                                            }
                                                            // WriteXml uses the table name as the element name
                                                            // of each row, so every file carries Premiums rows.
                                                            dtTmpReservas.TableName = "Premiums";
                                                            // The name uses only the first character of the
                                                            // model key, so two keys sharing a first letter
                                                            // write to the same file.
                                                            dtTmpReservas.WriteXml(Path.Combine(_analysis.ResultsPath, $@"Premiums_Reserve_{key[0]}.xml"));
                                                        }
                                                    }
                                                }
                                            }

                                            //El nuevo juego de reservas por definición solo contiene incendio 2e. Para riesgos sin valor, consideramos el mismo importe de prima del no 2e.
                                            if (mCarteraReserva.NumEdificios == 0)
                                            {
                                                // With no reserve buildings, the files are written
                                                // again from the normal results alone, replacing the
                                                // files of the same name from the loop above.
                                                foreach (string key in Evaluacion.mvarResultados.Keys)
                                                {
                                                    resultadosReser = Evaluacion[key];
                                                    if (resultadosReser is not null)
                                                    {
                                                        var dtTmpReservas = resultadosReser.generaTablaDePrimas_numeric();
                                                        if (dtTmpReservas is not null)
                                                        {
                                                            if (dtTmpReservas.Rows.Count > 0)
                                                            {

                                                                // Remove throws if there is no Hum column, so this
                                                                // relies on the premium table carrying one whenever
                                                                // Perils is SR.
                                                                if (_analysis.Perils == "SR")
                                                                {
                                                                    dtTmpReservas.Columns.Remove("Hum"); //Cambio aplicado para que no salga crashing.
                                                                }
                                                                dtTmpReservas.TableName = "Premiums";
                                                                dtTmpReservas.WriteXml(Path.Combine(_analysis.ResultsPath, $@"Premiums_Reserve_{key[0]}.xml"));
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                            //Aqui acaba la escritura del primium file

                                            saveProjectRReg(Path.Combine(_analysis.ResultsPath, "Resultados.resSisR"), ref Evaluacion, ref miCartera, seg.GroundUp);
                                            // Logged only after the project file has been written.
                                            WriteLog("Compute finished successfully");
                                        }
                                        #endregion
                                        break;
                                    }
                                // Scenario stage: runs only when ScenarioInfo is null; otherwise
                                // this case does nothing.
                                case "esc":
                                    {
                                        if (_analysis.ScenarioInfo == null)
                                        {
                                            #region Calcula EP (Escenario Aislado)
                                            // GetTempFileName creates an empty file in the temp
                                            // folder. Only its name is reused, prefixed with
                                            // SistR_, to make a separate folder for the unpacked
                                            // scenario.
                                            string pathTmpScenarioFiles = Path.GetFileNameWithoutExtension(Path.GetTempFileName()),
                                                    pthDirectory = Path.Combine(Path.GetTempPath(), $@"SistR_{pathTmpScenarioFiles}");


                                            if (!Directory.Exists(pthDirectory))
                                            {
                                                Directory.CreateDirectory(pthDirectory);
                                            }

                                            // The return value is ignored. If the scenario archive
                                            // is missing, the folder stays empty and the evaluator
                                            // receives an empty list of scenarios.
                                            Descomprimir(pthDirectory, _analysis.Scenario, true);

                                            var listaEscenarios = new ArrayList();
                                            // Only .ame files at the folder's top level are passed
                                            // on; Descomprimir flattens any folders inside the
                                            // archive into this one level.
                                            foreach (string escenario in Directory.GetFiles(pthDirectory, "*.ame"))
                                            {
                                                listaEscenarios.Add(escenario);
                                            }

                                            // The scenario hazard setup uses the extracted folder,
                                            // so it must come after extraction.
                                            initHazardScenario(_analysis.Perils, pthDirectory);
                                            // Unlike initCountries, this variant lets
                                            // vulnerability loading errors end the run.
                                            initCountriesEsc();

                                            misResultados = new CResEvaluacion(false, _analysis.SystemPath);
                                            miCartera = new CCartera();

                                            WriteLog("Loading portfolio...");
                                            // The scenario run reuses the normal binaries from a
                                            // previous load stage; the reserve set is never read
                                            // here.
                                            miCartera.cargarBinario_miniR(Path.Combine(_analysis.ResultsPath, "portfolioData.bin"), ref errorsPortolio, ref recordsPortolio, ref warningsPortolio);
                                            miCartera.openEdis(Path.Combine(_analysis.ResultsPath, "buildings.bin"));
                                            miCartera.cargaIDXEdificiosUnix(Path.Combine(_analysis.ResultsPath, "buildings.idx"));
                                            WriteLog($"Portfolio Loaded: Policies: {miCartera.NumPolizas:N0} | Buildings {miCartera.NumEdificios + miCartera.DatosRiesgosNoValuables.Count:N0} | Errors: {errorsPortolio.Sum():N0} | Warnings: {warningsPortolio.Sum():N0}");
                                            WriteLog($"Computing event");

                                            string peril = string.Empty;
                                            // fileName is computed from the scenario path but is
                                            // not part of the output names below.
                                            string fileName = Path.GetFileNameWithoutExtension(_analysis.Scenario);


                                            // Only individual and collective paths are set for the
                                            // scenario run; other portfolio types are passed over.
                                            foreach (Portfolio _portfolio in _analysis.Portfolios)
                                            {
                                                switch (_portfolio.Type)
                                                {
                                                    case portfolioType.ind:
                                                        {
                                                            miCartera.TablaOriginalIndependientes = _portfolio.FileName;
                                                            RutaIndependientes = miCartera.TablaOriginalIndependientes;
                                                            break;
                                                        }
                                                    case portfolioType.col:
                                                        {
                                                            miCartera.TablaOriginalColectivas = _portfolio.FileName;
                                                            RutaColectiva = miCartera.TablaOriginalColectivas;
                                                            break;
                                                        }
                                                }
                                            }

                                            // The peril is fixed to SISMO. It is both the
                                            // evaluator's model and part of the output CSV name.
                                            peril = "SISMO";
                                            Evaluacion = new CEvaluacion(listaEscenarios, peril, _analysis.CutOffDate, _analysis.SystemPath);
                                            // Set before CalculaPerdidaTotal so that the
                                            // evaluation runs in AME-scenario mode.
                                            Evaluacion.EvaluaEscAME = true;
                                            // Fills ConjuntoResultados, which the loop below
                                            // walks.
                                            Evaluacion.CalculaPerdidaTotal(miCartera, true);

                                            // ConjuntoResultados is a non-generic dictionary, so
                                            // each value is cast to CResEvaluacion.
                                            foreach (DictionaryEntry _resultadosKvp in Evaluacion.ConjuntoResultados)
                                            {
                                                CResEvaluacion resultado = (CResEvaluacion)_resultadosKvp.Value;

                                                // Shapefiles are written before the CSV for each
                                                // result.
                                                EscribeShapefilesEscenario(resultado);

                                                // Index 0 is the total loss and index 1 the retained
                                                // loss; both appear in the CSV row below.
                                                double[] lossByPort = ComputeLossByPortfolio(miCartera, resultado);

                                                var nomEscTot = "";
                                                var nomEscRet = "";
                                                // After this loop, both names hold the last entry of
                                                // NombresEscenarios. With no names they stay empty.
                                                for (int i = 0; i <= Evaluacion.NombresEscenarios.Count() - 1; i++)
                                                {
                                                    nomEscTot = Evaluacion.NombresEscenarios[i];
                                                    nomEscRet = Evaluacion.NombresEscenarios[i];
                                                }

                                                // The file name depends only on the peril, so each
                                                // result in the loop writes to the same CSV.
                                                string archivoResultados = Path.Combine(_analysis.ResultsPath, $"ResScenario_{peril}.csv");

                                                StreamWriter writer = new StreamWriter(archivoResultados);
                                                writer.WriteLine($"Modelo,NombreEscTotal,NombreEscRet,PerdEspTot,PerdEspRet");
                                                // The scenario names are quoted so commas inside
                                                // them do not split the field.
                                                writer.WriteLine($"{peril},\"{nomEscTot}\",\"{nomEscRet}\",{lossByPort[0]},{lossByPort[1]}");

                                                // Close flushes the two lines to disk.
                                                writer.Close();
                                            }

                                            WriteLog("The calculation was successfully completed");
                                            #endregion
                                        }
                                        break;
                                    }
                            }
                        }
                        catch (Exception ex)
                        {

                            // Errors from any stage are logged to the job log and rethrown. The
                            // outer catch then prints the message and exits with -1.
                            ErrorLog(ex.Message);
                            throw;
                        }
                    }
                }
                else
                {
                    // Printed to the console because the log has not been initialized at this
                    // point.
                    Console.WriteLine("The number of parameters is wrong.");
                    Environment.Exit(-1);
                }
            }
            catch (Exception ex)
            {
                // Prints the message of any escaped exception and ends with -1, including
                // exceptions rethrown after logging above.
                Console.WriteLine(ex.Message);
                Environment.Exit(-1);
            }
        }

        /// <summary>
        /// Sums the critical expected loss of every building reached through the policies, each
        /// policy covering the inclusive range EdificioInicial..EdificioFinal. For two buildings
        /// with totals 10 and 5 and retained 4 and 2, it returns {15, 6}. Buildings outside any
        /// policy range are not counted, and with no policies it returns {0, 0}.
        /// </summary>
        private static double[] ComputeLossByPortfolio(CCartera miCartera, CResEvaluacion resultados)
        {
            double[] perdidas = new double[2];
            MiniEdificio mini = null;

            // Policies are numbered from 1 to NumPolizas.
            for (int ip = 1; ip <= miCartera.NumPolizas; ip++)
            {
                for (int ib = miCartera.Polizas[ip].EdificioInicial; ib <= miCartera.Polizas[ip].EdificioFinal; ib++)
                {
                    // A MiniEdificio pairs the building at index ib with its results, and its
                    // EPCritica values are the per-building losses summed here.
                    mini = new MiniEdificio(miCartera.get_Edificio(ib), resultados, ib);
                    perdidas[0] += mini.EPCriticaTotal;
                    perdidas[1] += mini.EPCriticaRetenida;
                }
            }

            return perdidas;
        }

        /// <summary>
        /// Chooses es-MX when the system language is Spanish and en-US for any other language, then
        /// applies it to the process culture and both resource classes. Only CurrentCulture is
        /// changed, not the UI culture. The later resource lookups pass the current thread culture
        /// explicitly, so they follow this choice.
        /// </summary>
        private static void setCulture()
        {
            CultureInfo culture;
            var twoLetters = CultureInfo.CurrentCulture.TwoLetterISOLanguageName;
            culture = new CultureInfo("es-MX");

            if (twoLetters != "es")
                culture = new CultureInfo("en-US");

            // Resources and Multilenguaje are resource classes whose Culture decides which
            // localized strings the later lookups return, such as the column display names and the
            // result file names.
            Resources.Culture = culture;
            CultureInfo.CurrentCulture = culture;
            Multilenguaje.Culture = culture;
        }

        /// <summary>
        /// Reads the encrypted licence beside the executable into seg and decides whether it has
        /// expired. On expiry it sets msjEx, which Ejecuta reports before stopping. State changes,
        /// the expired flag and the first-run date, are written back to the same file. Any failure,
        /// including a missing file, is rethrown as a plain Exception carrying only the message,
        /// which Main prints before exiting with -1.
        /// </summary>
        private static void Security()
        {
            //Seguridad
            try
            {
                var pathFile = Path.Combine(localPath, "ERNARCCOMP.weltezo");
                var encriptor = new CULEncrypt();
                // DecryptAct returns the licence as JSON text, which is deserialized into the
                // Security type.
                var jsonDesc = encriptor.DecryptAct(pathFile);
                seg = JsonSerializer.Deserialize<Security>(jsonDesc);
                var today = System.DateTime.Now;

                // A licence already flagged as expired skips all date checks and only sets the
                // message.
                if (!seg.Caduco)
                {
                    // Past the validity date, the licence is flagged, the first-run date is
                    // overwritten with today, and the file is saved before returning, so the later
                    // checks are not reached.
                    if (today > seg.Vigencia)
                    {
                        msjEx = "The R-CORE has expired, please contact to Contoso.";
                        seg.Caduco = true;
                        seg.PrimeraEjecucion = today;
                        var newJson = JsonSerializer.Serialize(seg);
                        // The updated licence is encrypted back into the same file, so the expired
                        // flag persists into later runs.
                        encriptor.EncryptActFile(newJson, pathFile);
                        return;
                    }

                    System.DateTime datetrial;
                    // Year 1 is DateTime's default value, meaning no first run has been recorded
                    // yet. In that case today is stored as the first run.
                    if (seg.PrimeraEjecucion.Year == 1)
                    {
                        seg.PrimeraEjecucion = today;
                        var newJson = JsonSerializer.Serialize(seg);
                        encriptor.EncryptActFile(newJson, pathFile);
                    }
                    else
                        datetrial = seg.PrimeraEjecucion;

                    // A recorded first run later than the current time also flags the licence as
                    // expired and saves it.
                    if (seg.PrimeraEjecucion > today)
                    {
                        msjEx = "The R-CORE has expired, please contact to Contoso.";
                        seg.Caduco = true;
                        var newJson = JsonSerializer.Serialize(seg);
                        encriptor.EncryptActFile(newJson, pathFile);
                    }
                }
                else
                {
                    msjEx = "The R-CORE has expired, please contact to Contoso.";
                }
            }
            catch (Exception er)
            {
                throw new Exception(er.Message);
            }
        }

        /// <summary>
        /// Verifica el archivo de configuración
        /// </summary>
        /// <param name="cfgFile"></param>
        /// <returns></returns>
        private static bool checkConfig(string cfgFile)
        {
            // Deserializes the whole file into a new Assessment. Any read or JSON error is printed
            // and reported as false, and _analysis keeps its previous value, null on the first
            // call.
            try
            {
                // The file is read as UTF-8 text.
                var json = File.ReadAllText(cfgFile, Encoding.UTF8);
                _analysis = JsonSerializer.Deserialize<Assessment>(json);
                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Clears each configuration option whose licence flag is off, so the stages can rely on
        /// the configuration alone. Options the licence allows are left as configured. For example,
        /// with seg.ZAGR false a configuration asking for pmlZAGR runs with false, and with
        /// seg.DisasterCash false the amount becomes 0.
        /// </summary>
        private static void validateConfig()
        {
            if (!seg.ZAGR)
                _analysis.pmlZAGR = false;

            if (!seg.NegocioActual)
                _analysis.newContract = string.Empty;

            if (!seg.PorcentajesRetencion)
                _analysis.pctRet = false;

            if (!seg.DisasterCash)
                _analysis.DisasterCash = 0;

            if (!seg.AEP)
                _analysis.AEP = false;

            if (!seg.EvalDetCont)
                _analysis.evalDetCont = false;

            if (!seg.Reserve)
                _analysis.reserve = false;

            if (!seg.PerdidaEscPol)
                _analysis.lossEscPol = false;

        }

        /// <summary>
        /// Inicializa los modelos de países disponibles
        /// </summary>
        private static void initCountries()
        {
            // Loads the vulnerability classes from the program folder and the system path, then
            // the country models. Errors are logged and printed but not rethrown, so
            // countriesAvailable may stay null and the failure only shows later in the loaders.
            try
            {
                VulFactory.AgregaClases(localPath);
                VulFactory.loadCS(_analysis.SystemPath);

                // The constructor is called only for its effect; the instance is discarded and
                // paisesDisponibles is read next.
                new FabricaDePaises(_analysis.SystemPath);
                // The hashtable returned here is what every loader and evaluator receives as
                // countriesAvailable.
                countriesAvailable = FabricaDePaises.paisesDisponibles();
                WriteLog($"Vulnerabilty Functions Allowed: [{VulFactory.ClasesAdmitidas.Count}] ");
                WriteLog($"Countries Loaded: {countriesAvailable.Count}");
            }
            catch (Exception ex)
            {
                Utilities.ErrorLog(ex.Message);
                Console.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Same loading as initCountries, for the scenario run. The vulnerability loading sits
        /// outside the try, so its exceptions reach Ejecuta and end the run with -1, while country
        /// loading errors are logged and swallowed.
        /// </summary>
        private static void initCountriesEsc()
        {
            WriteLog("Loading Countries...");
            VulFactory.AgregaClases(localPath);
            VulFactory.loadCS(_analysis.SystemPath);

            try
            {
                new FabricaDePaises(_analysis.SystemPath);
                countriesAvailable = FabricaDePaises.paisesDisponibles();
                WriteLog($"Vulnerabilty Functions Allowed: [{VulFactory.ClasesAdmitidas.Count}] ");
                WriteLog($"Countries Loaded: {countriesAvailable.Count}");
            }
            catch (Exception ex)
            {
                ErrorLog(ex.Message);
                Console.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Verifica la extensión de los archivos de cartera
        /// </summary>
        /// <returns></returns>
        private static int checkPortfolios()
        {
            // Returns one code for all portfolio files: 0 .xml, 1 .sqlite, .sqlite3 or .db, 2
            // .accdb or .mdb, 3 .csv, and -1 for anything else. With no portfolios, FirstOrDefault
            // yields null and the ToLower call below throws.
            var exts = new List<string>();
            // File names are lower-cased before the extension is taken, so DATA.DB counts as .db.
            _analysis.Portfolios.ForEach(f => exts.Add(Path.GetExtension(f.FileName.ToLower())));
            // Mixed extensions throw with the list of those found. For example, a.db with b.mdb
            // gives the message ending (.db|.mdb).
            if (exts.Distinct().Count() > 1)
            {
                throw new Exception($"The portfolios must be of the same type, they must contain the same extension ({string.Join("|", exts.Distinct())})");
            }

            var extType = -1;

            switch (exts.FirstOrDefault().ToLower())
            {
                case ".xml": extType = 0; break;
                case ".sqlite": extType = 1; break;
                case ".sqlite3": extType = 1; break;
                case ".db": extType = 1; break;
                case ".accdb": extType = 2; break;
                case ".mdb": extType = 2; break;
                case ".csv": extType = 3; break;
            }

            return extType;
        }

        /// <summary>
        /// Maps one file name to the same codes as checkPortfolios: 0 xml, 1 SQLite, 2 Access, 3
        /// csv, and -1 for an unknown extension or a name without one.
        /// </summary>
        private static int checkExtPortfolio(string filename)
        {
            var extType = -1;
            var ext = Path.GetExtension(filename.ToLower());

            switch (ext)
            {
                case ".xml": extType = 0; break;
                case ".sqlite": extType = 1; break;
                case ".sqlite3": extType = 1; break;
                case ".db": extType = 1; break;
                case ".accdb": extType = 2; break;
                case ".mdb": extType = 2; break;
                case ".csv": extType = 3; break;
            }

            return extType;
        }

        /// <summary>
        /// Dispatches on the shared extension code. SQLite and Access files have loaders, while
        /// xml, csv and unknown extensions load nothing; case 4 is not among the codes
        /// checkPortfolios returns.
        /// </summary>
        private static void loadPortolios()
        {
            var ext = checkPortfolios();

            switch (ext)
            {
                case 0: break;
                case 1: loadPortfoliosSQLite(); break;
                case 2: accessPortfoliosV2();
                    break;
                case 3: break;
                case 4: break;
            }
        }

        /// <summary>
        /// Reserve-aware variant. It passes ixPctRet and eval to the chosen loader, then appends
        /// the portfolio's error messages to PortfolioErrors.txt. Because it appends, each pass of
        /// a reserve load and each rerun into the same results folder adds its errors after the
        /// earlier ones. It reads miCartera.Errores, so it relies on a loader having set miCartera.
        /// </summary>
        private static void loadPortolios(int ixPctRet, int eval)
        {
            var ext = checkPortfolios();

            switch (ext)
            {
                case 0: break;
                case 1: loadPortfoliosSQLite(ixPctRet, eval); break;
                case 2: accessPortfoliosV2(ixPctRet, eval); break;
                case 3: break;
                case 4: break;
            }

            // OfType keeps only the string entries of the error list. AppendAllLines creates the
            // file when it does not exist yet.
            File.AppendAllLines(Path.Combine(_analysis.ResultsPath, "PortfolioErrors.txt"), miCartera.Errores.OfType<string>().ToArray());
        }

        /// <summary>
        /// Loads Access portfolio files into a new miCartera, one loader call per portfolio type,
        /// passing the fixed value 2 as the evaluation code. Cluster and micro entries are neither
        /// recorded nor loaded by this variant. Evaluacion is rebuilt here because its
        /// ListaDeAmenazasActivas is handed to every loader.
        /// </summary>
        private static void accessPortfoliosV2()
        {
            // Some loaders need the results folder to end with a separator, so one is appended
            // when it is missing.
            var resultadosPath = _analysis.ResultsPath.EndsWith(Path.DirectorySeparatorChar.ToString()) ? _analysis.ResultsPath : _analysis.ResultsPath + Path.DirectorySeparatorChar;

            miCartera = new CCartera();
            // The handlers are attached to the new instance before any loader runs, so the counts
            // arrays fill as each file loads. Since each call makes a new CCartera, handlers do
            // not accumulate across loads.
            miCartera.GeneraConteoErroresXCartera += MiCartera_GeneraConteoErroresXCartera;
            miCartera.Avance += MiCartera_Avance;
            string RutaCarpetaTemporalEscenario;

            RutaCarpetaTemporalEscenario = null;
            // Replaces the static evaluator; after the load stage it holds this loader's
            // evaluator.
            Evaluacion = new R.Evaluacion.CEvaluacion(perilsAvailable, _analysis.CutOffDate, _analysis.SystemPath);

            foreach (Portfolio _portfolio in _analysis.Portfolios)
            {
                switch (_portfolio.Type)
                {
                    case portfolioType.ind:
                        {
                            RutaCartera[0] = _portfolio.FileName;
                            RutaIndependientes = _portfolio.FileName;

                            // The individual loader receives ResultsPath as configured, while the
                            // collective and rnv loaders receive resultadosPath with the trailing
                            // separator.
                            miCartera.CargaIndependientes_miniR(
                                RutaIndependientes,
                                _analysis.CutOffDate,
                                Evaluacion.ListaDeAmenazasActivas,
                                countriesAvailable,
                                perilsAvailable,
                                _analysis.ResultsPath,
                                RutaCarpetaTemporalEscenario,
                                true,
                                2,
                                false,
                                false,
                                null
                                );
                            break;
                        }
                    case portfolioType.col:
                        {
                            RutaCartera[1] = _portfolio.FileName;
                            RutaColectiva = _portfolio.FileName;
                            miCartera.CargaColectivas_miniR(
                                RutaColectiva,
                                _analysis.CutOffDate,
                                Evaluacion.ListaDeAmenazasActivas,
                                countriesAvailable,
                                perilsAvailable,
                                resultadosPath,
                                true, 2, false, false
                                );
                            break;
                        }
                    case portfolioType.cluster:
                        {
                            break;

                        }
                    case portfolioType.rnv:
                        {
                            // Recorded in slot 3 and in RutaRNV, which the general results writer
                            // later receives.
                            RutaCartera[3] = _portfolio.FileName;
                            RutaRNV = _portfolio.FileName;

                            miCartera.CargaRiesgosNoValuables_rcoreAccess(
                                RutaRNV,
                                _analysis.CutOffDate,
                                Evaluacion.ListaDeAmenazasActivas,
                                countriesAvailable,
                                perilsAvailable,
                                resultadosPath,
                                true, 2, false, false
                                );
                            break;
                        }
                    case portfolioType.micro:
                        {
                            break;
                        }
                }

            }


        }

        /// <summary>
        /// Same as accessPortfoliosV2, but it passes eval to each loader, narrowed to a byte for
        /// collectives, and records the cluster and micro paths without loading those files.
        /// </summary>
        private static void accessPortfoliosV2(int ixPctRet, int eval)
        {
            var resultadosPath = _analysis.ResultsPath.EndsWith(Path.DirectorySeparatorChar.ToString()) ? _analysis.ResultsPath : _analysis.ResultsPath + Path.DirectorySeparatorChar;

            miCartera = new CCartera();
            miCartera.GeneraConteoErroresXCartera += MiCartera_GeneraConteoErroresXCartera;
            miCartera.Avance += MiCartera_Avance;
            string RutaCarpetaTemporalEscenario;

            RutaCarpetaTemporalEscenario = null;
            Evaluacion = new R.Evaluacion.CEvaluacion(perilsAvailable, _analysis.CutOffDate, _analysis.SystemPath);

            foreach (Portfolio _portfolio in _analysis.Portfolios)
            {
                switch (_portfolio.Type)
                {
                    case portfolioType.ind:
                        {
                            RutaCartera[0] = _portfolio.FileName;
                            RutaIndependientes = _portfolio.FileName;

                            miCartera.CargaIndependientes_miniR(
                                RutaIndependientes,
                                _analysis.CutOffDate,
                                Evaluacion.ListaDeAmenazasActivas,
                                countriesAvailable,
                                perilsAvailable,
                                _analysis.ResultsPath,
                                RutaCarpetaTemporalEscenario,
                                true,
                                eval,
                                false,
                                false,
                                null
                                );
                            break;
                        }
                    case portfolioType.col:
                        {
                            RutaCartera[1] = _portfolio.FileName;
                            RutaColectiva = _portfolio.FileName;
                            miCartera.CargaColectivas_miniR(
                                RutaColectiva,
                                _analysis.CutOffDate,
                                Evaluacion.ListaDeAmenazasActivas,
                                countriesAvailable,
                                perilsAvailable,
                                resultadosPath,
                                true, Convert.ToByte(eval), false, false
                                );
                            break;
                        }
                    case portfolioType.cluster:
                        {
                            // Only the path is recorded; no cluster data is loaded from an Access
                            // file.
                            RutaCartera[2] = _portfolio.FileName;
                            RutaCumulos = _portfolio.FileName;
                            break;

                        }
                    case portfolioType.rnv:
                        {
                            RutaCartera[3] = _portfolio.FileName;
                            RutaRNV = _portfolio.FileName;

                            miCartera.CargaRiesgosNoValuables_rcoreAccess(
                                RutaRNV,
                                _analysis.CutOffDate,
                                Evaluacion.ListaDeAmenazasActivas,
                                countriesAvailable,
                                perilsAvailable,
                                resultadosPath,
                                true, eval, false, false
                                );
                            break;
                        }
                    case portfolioType.micro:
                        {
                            RutaCartera[4] = _portfolio.FileName;
                            RutaMicro = _portfolio.FileName;
                            break;
                        }
                }

            }


        }
        /// <summary>
        /// Loads SQLite portfolios with the fixed value 2 as the evaluation code. Individual files
        /// go straight to the V2 loader by path. Collective, cluster and rnv files are first copied
        /// into an in-memory DataSet by the matching getSchema and fill pair. An rnv portfolio is
        /// refused when the licence disables it, with an error added to the portfolio.
        /// </summary>
        private static void loadPortfoliosSQLite()
        {
            var resultadosPath = _analysis.ResultsPath.EndsWith(Path.DirectorySeparatorChar.ToString()) ? _analysis.ResultsPath : _analysis.ResultsPath + Path.DirectorySeparatorChar;

            miCartera = new CCartera();
            miCartera.GeneraConteoErroresXCartera += MiCartera_GeneraConteoErroresXCartera;
            miCartera.Avance += MiCartera_Avance;
            string RutaCarpetaTemporalEscenario;

            RutaCarpetaTemporalEscenario = null;
            Evaluacion = new R.Evaluacion.CEvaluacion(perilsAvailable, _analysis.CutOffDate, _analysis.SystemPath);

            foreach (Portfolio _portfolio in _analysis.Portfolios)
            {
                switch (_portfolio.Type)
                {
                    case portfolioType.ind:
                        {
                            RutaCartera[0] = _portfolio.FileName;
                            RutaIndependientes = _portfolio.FileName;
                            WriteLog($"Loading individual portfolio...");
                            // The V2 loader is given the file path itself, so no DataSet is
                            // prepared for individual files here.
                            miCartera.CargaIndependientes_miniR_SQLite_V2(
                               RutaIndependientes,
                               _analysis.CutOffDate,
                               Evaluacion.ListaDeAmenazasActivas,
                               countriesAvailable,
                               perilsAvailable,
                               _analysis.ResultsPath,
                               RutaCarpetaTemporalEscenario,
                               2,
                               false, false,
                               null
                               );
                            break;
                        }
                    case portfolioType.col:
                        {
                            RutaCartera[1] = _portfolio.FileName;
                            RutaColectiva = _portfolio.FileName;
                            // Schema and data are read from the same file, and filling is by
                            // column position, so both must come from this path.
                            var ds = getSchemaCol(RutaColectiva);
                            fillCol(RutaColectiva, ds);
                            WriteLog("Loading collective portfolio...");

                            miCartera.CargaColectivas_miniR_SQLite(
                                ds,
                                RutaColectiva,
                                _analysis.CutOffDate,
                                Evaluacion.ListaDeAmenazasActivas,
                                countriesAvailable,
                                perilsAvailable,
                                resultadosPath,
                                true, 2, false, false
                                );
                            break;
                        }
                    case portfolioType.cluster:
                        {
                            RutaCartera[2] = _portfolio.FileName;
                            RutaCumulos = _portfolio.FileName;
                            WriteLog($"Get SQLite Schema from database \"{RutaCumulos}\"");
                            var ds = getSchemaClusters(RutaCumulos);
                            WriteLog("Reading SQLite database");
                            fillClusters(RutaCumulos, ds);
                            WriteLog("Loading clusters portfolio...");
                            // Cluster data is passed to the portfolio as the DataSet just filled,
                            // together with its source path.
                            miCartera.CargaCumulos_SQLite(
                            ds,
                            RutaCumulos,
                            _analysis.CutOffDate,
                            Evaluacion.ListaDeAmenazasActivas,
                            countriesAvailable,
                            perilsAvailable,
                            false,
                            resultadosPath, true, 2, false, false
                            );

                            break;
                        }
                    case portfolioType.rnv:
                        {
                            // The break leaves only the switch, so later portfolios in the list
                            // still load. The message goes into miCartera.Errores.
                            if (!seg.RNV)
                            {
                                miCartera.Errores.Add("The computation of Non Valuable Risks portfolio is not enabled.");
                                WriteLog("The computation of Non Valuable Risks portfolio is not enabled.");
                                break;
                            }

                            RutaCartera[3] = _portfolio.FileName;
                            RutaRNV = _portfolio.FileName;

                            WriteLog($"Get SQLite Schema from database \"{RutaRNV}\"");
                            var ds = getSchemaRNV(RutaRNV);
                            WriteLog("Reading SQLite database");
                            fillRNV(RutaRNV, ds);
                            WriteLog("Loading NVR portfolio...");
                            miCartera.CargaRiesgosNoValuables_SQLite(
                                ds,
                                RutaRNV,
                                _analysis.CutOffDate,
                                Evaluacion.ListaDeAmenazasActivas,
                                countriesAvailable,
                                perilsAvailable,
                                resultadosPath,
                                true, 2, false, false
                                );
                            break;
                        }
                    case portfolioType.micro:
                        {
                            break;
                        }
                }

            }


        }

        /// <summary>
        /// Reserve-aware SQLite loading, with the same steps as the parameterless version except
        /// for these differences. Individual files also go through getSchemaIndep and fillIndep,
        /// ixPctRet and eval are passed on, and micro paths are recorded. The rnv licence check is
        /// not made here, and no progress handler is attached.
        /// </summary>
        private static void loadPortfoliosSQLite(int ixPctRet, int eval)
        {
            var resultadosPath = _analysis.ResultsPath.EndsWith(Path.DirectorySeparatorChar.ToString()) ? _analysis.ResultsPath : _analysis.ResultsPath + Path.DirectorySeparatorChar;

            miCartera = new CCartera();
            miCartera.GeneraConteoErroresXCartera += MiCartera_GeneraConteoErroresXCartera;
            string RutaCarpetaTemporalEscenario;

            RutaCarpetaTemporalEscenario = null;
            // Built per call, so each reserve pass gets its own hazard list for the loaders.
            Evaluacion = new R.Evaluacion.CEvaluacion(perilsAvailable, _analysis.CutOffDate, _analysis.SystemPath);

            foreach (Portfolio _portfolio in _analysis.Portfolios)
            {
                switch (_portfolio.Type)
                {
                    case portfolioType.ind:
                        {
                            RutaCartera[0] = _portfolio.FileName;
                            RutaIndependientes = _portfolio.FileName;
                            WriteLog($"Loading individual portfolio...");
                            WriteLog($"Get SQLite Schema from database \"{RutaIndependientes}\"");
                            // The schema must be built before fillIndep, which writes into the
                            // TB_INCISOS table it creates.
                            var ds = getSchemaIndep(RutaIndependientes);
                            WriteLog("Reading SQLite database");
                            fillIndep(RutaIndependientes, ds);
                            WriteLog("Converting to WELTEZO format...");

                            // eval is narrowed to a byte. Convert.ToByte throws for values above
                            // 255; the callers pass 1 or 2.
                            miCartera.CargaIndependientes_miniR_SQLite(
                               ds,
                               _analysis.CutOffDate,
                               Evaluacion.ListaDeAmenazasActivas,
                               countriesAvailable,
                               perilsAvailable,
                               _analysis.ResultsPath,
                               RutaCarpetaTemporalEscenario,
                               ixPctRet, Convert.ToByte(eval), false, false,
                               null
                               );
                            break;
                        }
                    case portfolioType.col:
                        {
                            RutaCartera[1] = _portfolio.FileName;
                            RutaColectiva = _portfolio.FileName;
                            var ds = getSchemaCol(RutaColectiva);
                            fillCol(RutaColectiva, ds);

                            miCartera.CargaColectivas_miniR_SQLite(
                                ds,
                                RutaColectiva,
                                _analysis.CutOffDate,
                                Evaluacion.ListaDeAmenazasActivas,
                                countriesAvailable,
                                perilsAvailable,
                                resultadosPath,
                                true, eval, false, false
                                );
                            break;
                        }
                    case portfolioType.cluster:
                        {
                            RutaCartera[2] = _portfolio.FileName;
                            RutaCumulos = _portfolio.FileName;
                            WriteLog($"Get SQLite Schema from database \"{RutaCumulos}\"");
                            var ds = getSchemaClusters(RutaCumulos);
                            WriteLog("Reading SQLite database");
                            fillClusters(RutaCumulos, ds);
                            WriteLog("Converting to WELTEZO format...");

                            miCartera.CargaCumulos_SQLite(
                               ds,
                               RutaCumulos,
                               _analysis.CutOffDate,
                               Evaluacion.ListaDeAmenazasActivas,
                               countriesAvailable,
                               perilsAvailable,
                               false,
                               resultadosPath, true, Convert.ToByte(eval), false, false
                               );
                            break;
                        }
                    case portfolioType.rnv:
                        {
                            RutaCartera[3] = _portfolio.FileName;
                            RutaRNV = _portfolio.FileName;
                            WriteLog($"Get SQLite Schema from database \"{RutaRNV}\"");
                            var ds = getSchemaRNV(RutaRNV);
                            WriteLog("Reading SQLite database");
                            fillRNV(RutaRNV, ds);
                            WriteLog("Converting to WELTEZO format...");

                            miCartera.CargaRiesgosNoValuables_SQLite(
                                ds,
                                RutaRNV,
                                _analysis.CutOffDate,
                                Evaluacion.ListaDeAmenazasActivas,
                                countriesAvailable,
                                perilsAvailable,
                                resultadosPath,
                                true, Convert.ToByte(eval), false, false
                                );
                            break;
                        }
                    case portfolioType.micro:
                        {
                            RutaCartera[4] = _portfolio.FileName;
                            RutaMicro = _portfolio.FileName;
                            break;
                        }
                }

            }


        }

        /// <summary>
        /// Builds an empty DataSet whose TB_INCISOS table mirrors the columns of the SQLite table
        /// of that name, using the schema of a one-row query. Each column is named by the resource
        /// string for its database name in the current culture, or by the database name when no
        /// resource exists. Its type is the one reported, except for the listed columns, whose
        /// types are forced. fillIndep fills it by position, so the column order here matches
        /// SELECT *.
        /// </summary>
        private static DataSet getSchemaIndep(string archivoSQLite)
        {
            DataSet ds = new DataSet("Cartera");
            var dt = new DataTable("TB_INCISOS");

            try
            {
                // The using block closes the connection even when the schema read throws.
                using (SqliteConnection connection = new SqliteConnection($"DataSource={archivoSQLite}"))
                {
                    // Every SQLite method here makes this call before opening, so any of them may
                    // be the first to open a connection.
                    SQLitePCL.Batteries.Init();
                    connection.Open();
                    SqliteCommand command = connection.CreateCommand();
                    // Only the reader's schema is used, never the row itself, so LIMIT 1 keeps the
                    // query small.
                    command.CommandText = " SELECT * FROM TB_INCISOS LIMIT 1";

                    using (SqliteDataReader reader = command.ExecuteReader())
                    {
                        DataTable schemaTable = reader.GetSchemaTable();
                        foreach (DataRow row in schemaTable.Rows)
                        {
                            // BaseColumnName is the column's name in the database, which is the
                            // key for the resource lookup below.
                            var columnName = row["BaseColumnName"].ToString();
                            var columnNameDisplay = Resources.ResourceManager.GetString(columnName,
                                    Thread.CurrentThread.CurrentCulture);
                            if (string.IsNullOrEmpty(columnNameDisplay))
                                columnNameDisplay = columnName;
                            // DataType holds the full .NET type name the provider reports, such as
                            // System.Int64 or System.String.
                            string typeAsString = row["DataType"].ToString();

                            // These six columns are forced to Byte, and the pairs below to Int32
                            // or Double, whatever type SQLite reports, so the filled values take
                            // those types.
                            if ((columnName == "FUE_REFORZADO")
                                 || (columnName == "ESQUINA")
                                 || (columnName == "COLUMNAS_CORTAS")
                                 || (columnName == "SOBREPESO")
                                 || (columnName == "HUNDIMIENTOS")
                                 || (columnName == "FUE_REPARADO")
                                 )
                            {
                                typeAsString = "System.Byte";
                            }
                            else if ((columnName == "GOLPETEO") || (columnName == "IRRE_ELEVACION"))
                            {
                                typeAsString = "System.Int32";
                            }
                            else if ((columnName == "A_O_CONSTRUCCION"))
                            {
                                columnName = "AÑO_CONSTRUCCION";
                                typeAsString = "System.Int32";
                            }
                            else if ((columnName == "DA_OS_PREVIOS"))
                            {
                                columnName = "DAÑOS_PREVIOS";
                                typeAsString = "System.Byte";
                            }
                            else if ((columnName == "A_O_REFUERZO"))
                            {
                                columnName = "AÑO_REFUERZO";
                                typeAsString = "System.Int32";
                            }
                            else if ((columnName == "SOBREELEVACION_DESPLANTE"))
                            {
                                typeAsString = "System.Double";
                            }

                            // Type.GetType resolves the full type name string into the column's
                            // type.
                            dt.Columns.Add(new DataColumn()
                            {
                                ColumnName = columnNameDisplay,
                                DataType = Type.GetType(typeAsString)
                            });
                        }
                        ds.Tables.Add(dt);
                    }
                }

                return ds;
            }
            catch (Exception ex)
            {
                // Errors are logged with the method name and rethrown as a plain Exception
                // carrying the same message.
                ErrorLog($"getSchemaIndep - {ex.Message}");
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Same as getSchemaIndep, for TB_RIESGOSNOVALUABLES, with FECHA_INICIO and FECHA_FIN also
        /// forced to DateTime. The DataTable is named TB_RiesgosNoValuables. fillRNV looks it up in
        /// upper case, which the DataSet resolves case-insensitively as long as no second table
        /// differs from it only in case.
        /// </summary>
        private static DataSet getSchemaRNV(string archivoSQLite)
        {

            DataSet ds = new DataSet("Cartera");
            var dt = new DataTable("TB_RiesgosNoValuables");

            try
            {
                using (SqliteConnection connection = new SqliteConnection($"DataSource={archivoSQLite}"))
                {

                    SQLitePCL.Batteries.Init();
                    connection.Open();
                    SqliteCommand command = connection.CreateCommand();
                    // SQLite matches table names without regard to case, so this upper-case name
                    // reaches the same table.
                    command.CommandText = " SELECT * FROM TB_RIESGOSNOVALUABLES LIMIT 1";

                    using (SqliteDataReader reader = command.ExecuteReader())
                    {
                        DataTable schemaTable = reader.GetSchemaTable();
                        foreach (DataRow row in schemaTable.Rows)
                        {
                            string columnName = row["BaseColumnName"].ToString();
                            var columnNameDisplay = Resources.ResourceManager.GetString(columnName,
                                    Thread.CurrentThread.CurrentCulture);
                            if (string.IsNullOrEmpty(columnNameDisplay))
                                columnNameDisplay = columnName;
                            string typeAsString = row["DataType"].ToString();

                            if ((columnName == "FUE_REFORZADO")
                                 || (columnName == "ESQUINA")
                                 || (columnName == "COLUMNAS_CORTAS")
                                 || (columnName == "SOBREPESO")
                                 || (columnName == "HUNDIMIENTOS")
                                 || (columnName == "FUE_REPARADO"))
                            {
                                typeAsString = "System.Byte";
                            }
                            else if ((columnName == "GOLPETEO") || (columnName == "IRRE_ELEVACION"))
                            {
                                typeAsString = "System.Int32";
                            }
                            else if ((columnName == "A_O_CONSTRUCCION"))
                            {
                                columnName = "AÑO_CONSTRUCCION";
                                typeAsString = "System.Int32";
                            }
                            else if ((columnName == "DA_OS_PREVIOS"))
                            {
                                columnName = "DAÑOS_PREVIOS";
                                typeAsString = "System.Byte";
                            }
                            else if ((columnName == "A_O_REFUERZO"))
                            {
                                columnName = "AÑO_REFUERZO";
                                typeAsString = "System.Int32";
                            }
                            else if ((columnName == "FECHA_INICIO") || (columnName == "FECHA_FIN"))
                            {
                                typeAsString = "System.DateTime";
                            }


                            dt.Columns.Add(new DataColumn()
                            {
                                ColumnName = columnNameDisplay,
                                DataType = Type.GetType(typeAsString)
                            });
                        }
                        ds.Tables.Add(dt);
                    }


                }

                return ds;
            }
            catch (Exception ex)
            {
                ErrorLog($"getSchemaRNV - {ex.Message}");
                throw new Exception(ex.Message);
            }
        }
        /// <summary>
        /// Builds the collective DataSet with three tables, TB_Incisos, TB_Capas and
        /// TB_DatosGenerales, each mirroring its SQLite table; the type overrides apply only to
        /// TB_Incisos. All three queries share one connection and command. Unlike getSchemaIndep
        /// and getSchemaRNV, it has no catch, so errors reach the caller without being logged.
        /// </summary>
        private static DataSet getSchemaCol(string archivoSQLite)
        {
            DataSet ds = new DataSet("Cartera");
            var dt = new DataTable("TB_Incisos");
            var dtCapas = new DataTable("TB_Capas");
            var dtDatosGenerales = new DataTable("TB_DatosGenerales");

            using (SqliteConnection connection = new SqliteConnection($"DataSource={archivoSQLite}"))
            {
                SQLitePCL.Batteries.Init();
                connection.Open();
                SqliteCommand command = connection.CreateCommand();
                command.CommandText = " SELECT * FROM TB_Incisos LIMIT 1";
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    DataTable schemaTable = reader.GetSchemaTable();
                    foreach (DataRow row in schemaTable.Rows)
                    {
                        var columnName = row["BaseColumnName"].ToString();
                        var columnNameDisplay = Resources.ResourceManager.GetString(columnName,
                                Thread.CurrentThread.CurrentCulture);
                        if (string.IsNullOrEmpty(columnNameDisplay))
                            columnNameDisplay = columnName;
                        string typeAsString = row["DataType"].ToString();

                        if ((columnName == "FUE_REFORZADO")
                             || (columnName == "ESQUINA")
                             || (columnName == "COLUMNAS_CORTAS")
                             || (columnName == "SOBREPESO")
                             || (columnName == "HUNDIMIENTOS")
                             || (columnName == "FUE_REPARADO")
                             )
                        {
                            typeAsString = "System.Byte";
                        }
                        else if ((columnName == "GOLPETEO") || (columnName == "IRRE_ELEVACION"))
                        {
                            typeAsString = "System.Int32";
                        }
                        else if ((columnName == "A_O_CONSTRUCCION"))
                        {
                            columnName = "AÑO_CONSTRUCCION";
                            typeAsString = "System.Int32";
                        }
                        else if ((columnName == "DA_OS_PREVIOS"))
                        {
                            columnName = "DAÑOS_PREVIOS";
                            typeAsString = "System.Byte";
                        }
                        else if ((columnName == "A_O_REFUERZO"))
                        {
                            columnName = "AÑO_REFUERZO";
                            typeAsString = "System.Int32";
                        }
                        dt.Columns.Add(new DataColumn()
                        {
                            ColumnName = columnNameDisplay,
                            DataType = Type.GetType(typeAsString)
                        });
                    }
                }
                // The same command is reused with new text, after the previous reader has been
                // disposed.
                command.CommandText = " SELECT * FROM TB_Capas LIMIT 1";
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    DataTable schemaTable = reader.GetSchemaTable();
                    foreach (DataRow row in schemaTable.Rows)
                    {
                        var columnName = row["BaseColumnName"].ToString();
                        var columnNameDisplay = Resources.ResourceManager.GetString(columnName,
                                Thread.CurrentThread.CurrentCulture);
                        if (string.IsNullOrEmpty(columnNameDisplay))
                            columnNameDisplay = columnName;
                        string typeAsString = row["DataType"].ToString();

                        dtCapas.Columns.Add(new DataColumn()
                        {
                            ColumnName = columnNameDisplay,
                            DataType = Type.GetType(typeAsString)
                        });
                    }
                }
                command.CommandText = " SELECT * FROM TB_DatosGenerales LIMIT 1";
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    DataTable schemaTable = reader.GetSchemaTable();
                    foreach (DataRow row in schemaTable.Rows)
                    {
                        var columnName = row["BaseColumnName"].ToString();
                        var columnNameDisplay = Resources.ResourceManager.GetString(columnName,
                                Thread.CurrentThread.CurrentCulture);
                        if (string.IsNullOrEmpty(columnNameDisplay))
                            columnNameDisplay = columnName;
                        string typeAsString = row["DataType"].ToString();

                        dtDatosGenerales.Columns.Add(new DataColumn()
                        {
                            ColumnName = columnNameDisplay,
                            DataType = Type.GetType(typeAsString)
                        });
                    }
                }
                // The tables are added only after all three schemas are read, so a failed query
                // returns no partial DataSet.
                ds.Tables.Add(dt);
                ds.Tables.Add(dtCapas);
                ds.Tables.Add(dtDatosGenerales);
            }

            return ds;
        }

        /// <summary>
        /// General form of the schema reader. It always builds TB_Incisos and adds TB_Capas and
        /// TB_DatosGenerales only when colectiva is true. Its overrides also accept the column
        /// names already written with Ñ.
        /// </summary>
        private static DataSet getSchemaSQLite(string archivoSQLite, bool colectiva)
        {
            DataSet ds = new DataSet("Cartera");
            var dt = new DataTable("TB_Incisos");
            var dtCapas = new DataTable("TB_Capas");
            var dtDatosGenerales = new DataTable("TB_DatosGenerales");

            using (SqliteConnection connection = new SqliteConnection($"DataSource={archivoSQLite}"))
            {
                SQLitePCL.Batteries.Init();
                connection.Open();
                SqliteCommand command = connection.CreateCommand();
                command.CommandText = " SELECT * FROM TB_Incisos LIMIT 1";
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    DataTable schemaTable = reader.GetSchemaTable();
                    foreach (DataRow row in schemaTable.Rows)
                    {
                        var columnName = row["BaseColumnName"].ToString();
                        var columnNameDisplay = Resources.ResourceManager.GetString(columnName,
                                Thread.CurrentThread.CurrentCulture);
                        if (string.IsNullOrEmpty(columnNameDisplay))
                            columnNameDisplay = columnName;
                        string typeAsString = row["DataType"].ToString();
                        if ((columnName == "FUE_REFORZADO") || (columnName == "ESQUINA")
                            || (columnName == "COLUMNAS_CORTAS") || (columnName == "SOBREPESO")
                            || (columnName == "HUNDIMIENTOS") || (columnName == "FUE_REPARADO"))
                        {
                            typeAsString = "System.Byte";
                        }
                        else if ((columnName == "GOLPETEO") || (columnName == "IRRE_ELEVACION"))
                        {
                            typeAsString = "System.Int32";
                        }
                        else if ((columnName == "A_O_CONSTRUCCION") || (columnName == "AÑO_CONSTRUCCION"))
                        {
                            columnName = "AÑO_CONSTRUCCION";
                            typeAsString = "System.Int32";
                        }
                        else if ((columnName == "DA_OS_PREVIOS") || (columnName == "DAÑOS_PREVIOS"))
                        {
                            columnName = "DAÑOS_PREVIOS";
                            typeAsString = "System.Byte";
                        }
                        else if ((columnName == "A_O_REFUERZO") || (columnName == "AÑO_REFUERZO"))
                        {
                            columnName = "AÑO_REFUERZO";
                            typeAsString = "System.Int32";
                        }
                        dt.Columns.Add(new DataColumn()
                        {
                            ColumnName = columnNameDisplay,
                            DataType = Type.GetType(typeAsString)
                        });
                    }
                }
                ds.Tables.Add(dt);
                // With colectiva false, the DataSet holds only TB_Incisos.
                if (colectiva)
                {
                    command.CommandText = " SELECT * FROM TB_Capas LIMIT 1";
                    using (SqliteDataReader reader = command.ExecuteReader())
                    {
                        DataTable schemaTable = reader.GetSchemaTable();
                        foreach (DataRow row in schemaTable.Rows)
                        {
                            var columnName = row["BaseColumnName"].ToString();
                            var columnNameDisplay = Resources.ResourceManager.GetString(columnName,
                                    Thread.CurrentThread.CurrentCulture);
                            if (string.IsNullOrEmpty(columnNameDisplay))
                                columnNameDisplay = columnName;
                            string typeAsString = row["DataType"].ToString();
                            dtCapas.Columns.Add(new DataColumn()
                            {
                                ColumnName = columnNameDisplay,
                                DataType = Type.GetType(typeAsString)
                            });
                        }
                    }
                    command.CommandText = " SELECT * FROM TB_DatosGenerales LIMIT 1";
                    using (SqliteDataReader reader = command.ExecuteReader())
                    {
                        DataTable schemaTable = reader.GetSchemaTable();
                        foreach (DataRow row in schemaTable.Rows)
                        {
                            var columnName = row["BaseColumnName"].ToString();
                            var columnNameDisplay = Resources.ResourceManager.GetString(columnName,
                                    Thread.CurrentThread.CurrentCulture);
                            if (string.IsNullOrEmpty(columnNameDisplay))
                                columnNameDisplay = columnName;
                            string typeAsString = row["DataType"].ToString();

                            dtDatosGenerales.Columns.Add(new DataColumn()
                            {
                                ColumnName = columnNameDisplay,
                                DataType = Type.GetType(typeAsString)
                            });
                        }
                    }
                    ds.Tables.Add(dtCapas);
                    ds.Tables.Add(dtDatosGenerales);
                }
            }

            return ds;
        }

        /// <summary>
        /// Same three-table layout as getSchemaCol, with TB_Cumulos in place of TB_Incisos carrying
        /// the type overrides. It has no catch, so errors reach the caller unlogged.
        /// </summary>
        private static DataSet getSchemaClusters(string archivoSQLite)
        {
            DataSet ds = new DataSet("Cartera");
            var dt = new DataTable("TB_Cumulos");
            var dtCapas = new DataTable("TB_Capas");
            var dtDatosGenerales = new DataTable("TB_DatosGenerales");

            using (SqliteConnection connection = new SqliteConnection($"DataSource={archivoSQLite}"))
            {
                SQLitePCL.Batteries.Init();
                connection.Open();
                SqliteCommand command = connection.CreateCommand();
                command.CommandText = "SELECT * FROM TB_Cumulos LIMIT 1";
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    DataTable schemaTable = reader.GetSchemaTable();
                    foreach (DataRow row in schemaTable.Rows)
                    {
                        var columnName = row["BaseColumnName"].ToString();
                        var columnNameDisplay = Resources.ResourceManager.GetString(columnName,
                                Thread.CurrentThread.CurrentCulture);
                        if (string.IsNullOrEmpty(columnNameDisplay))
                            columnNameDisplay = columnName;
                        string typeAsString = row["DataType"].ToString();

                        if ((columnName == "FUE_REFORZADO")
                           || (columnName == "ESQUINA")
                           || (columnName == "COLUMNAS_CORTAS")
                           || (columnName == "SOBREPESO")
                           || (columnName == "HUNDIMIENTOS")
                           || (columnName == "FUE_REPARADO")
                           )
                        {
                            typeAsString = "System.Byte";
                        }
                        else if ((columnName == "GOLPETEO") || (columnName == "IRRE_ELEVACION"))
                        {
                            typeAsString = "System.Int32";
                        }
                        else if ((columnName == "A_O_CONSTRUCCION"))
                        {
                            columnName = "AÑO_CONSTRUCCION";
                            typeAsString = "System.Int32";
                        }
                        else if ((columnName == "DA_OS_PREVIOS"))
                        {
                            columnName = "DAÑOS_PREVIOS";
                            typeAsString = "System.Byte";
                        }
                        else if ((columnName == "A_O_REFUERZO"))
                        {
                            columnName = "AÑO_REFUERZO";
                            typeAsString = "System.Int32";
                        }

                        dt.Columns.Add(new DataColumn()
                        {
                            ColumnName = columnNameDisplay,
                            DataType = Type.GetType(typeAsString)
                        });
                    }
                }

                command.CommandText = "SELECT * FROM TB_Capas LIMIT 1";
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    DataTable schemaTable = reader.GetSchemaTable();
                    foreach (DataRow row in schemaTable.Rows)
                    {
                        var columnName = row["BaseColumnName"].ToString();
                        var columnNameDisplay = Resources.ResourceManager.GetString(columnName,
                                Thread.CurrentThread.CurrentCulture);
                        if (string.IsNullOrEmpty(columnNameDisplay))
                            columnNameDisplay = columnName;
                        string typeAsString = row["DataType"].ToString();

                        dtCapas.Columns.Add(new DataColumn()
                        {
                            ColumnName = columnNameDisplay,
                            DataType = Type.GetType(typeAsString)
                        });
                    }
                }
                command.CommandText = "SELECT * FROM TB_DatosGenerales LIMIT 1";
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    DataTable schemaTable = reader.GetSchemaTable();
                    foreach (DataRow row in schemaTable.Rows)
                    {
                        var columnName = row["BaseColumnName"].ToString();
                        var columnNameDisplay = Resources.ResourceManager.GetString(columnName,
                                Thread.CurrentThread.CurrentCulture);
                        if (string.IsNullOrEmpty(columnNameDisplay))
                            columnNameDisplay = columnName;
                        string typeAsString = row["DataType"].ToString();

                        dtDatosGenerales.Columns.Add(new DataColumn()
                        {
                            ColumnName = columnNameDisplay,
                            DataType = Type.GetType(typeAsString)
                        });
                    }
                }
                ds.Tables.Add(dt);
                ds.Tables.Add(dtCapas);
                ds.Tables.Add(dtDatosGenerales);
            }

            return ds;
        }

        /// <summary>
        /// Appends every row of TB_INCISOS to the table built by getSchemaIndep, copying values by
        /// column position, and logs the row count. The outer loop over schema rows only wraps the
        /// read loop. Its first pass drains the reader, so later passes add nothing and each
        /// database row is added exactly once.
        /// </summary>
        private static DataSet fillIndep(string archivoSQLite, DataSet ds)
        {
            try
            {
                using (SqliteConnection connection = new SqliteConnection($"DataSource={archivoSQLite}"))
                {
                    SQLitePCL.Batteries.Init();
                    connection.Open();
                    SqliteCommand command = connection.CreateCommand();
                    command.CommandText = " SELECT * FROM TB_INCISOS";
                    // Counts the rows added, for the log line after the read.
                    int nRecords = 0;
                    using (SqliteDataReader reader = command.ExecuteReader())
                    {
                        DataTable schemaTable = reader.GetSchemaTable();
                        foreach (DataRow row in schemaTable.Rows)
                        {
                            while (reader.Read())
                            {
                                DataRow dr = ds.Tables["TB_INCISOS"].NewRow();
                                for (int fndx = 0; fndx < ds.Tables["TB_INCISOS"].Columns.Count; fndx++)
                                {
                                    // The value is handed to the DataRow, which must accept it for
                                    // the column's type. A value it cannot take throws, and the
                                    // exception is logged and rethrown below.
                                    dr[fndx] = reader.GetFieldValue<object>(fndx);
                                }
                                ds.Tables["TB_INCISOS"].Rows.Add(dr);
                                nRecords++;
                            }
                        }
                        WriteLog($"'TB_Incisos' records: {nRecords}");
                    }

                }

                return ds;
            }
            catch (Exception ex)
            {
                ErrorLog(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Fills the three collective tables from their SQLite tables, in that order, over one
        /// connection, copying values by position. It takes the DataSet built by getSchemaCol,
        /// whose table names it looks up, and returns the same instance, which the callers also
        /// keep using directly.
        /// </summary>
        private static DataSet fillCol(string archivoSQLite, DataSet ds)
        {
            using (SqliteConnection connection = new SqliteConnection($"DataSource={archivoSQLite}"))
            {
                SQLitePCL.Batteries.Init();
                connection.Open();
                SqliteCommand command = connection.CreateCommand();
                command.CommandText = " SELECT * FROM TB_Incisos";
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    DataTable schemaTable = reader.GetSchemaTable();
                    foreach (DataRow row in schemaTable.Rows)
                    {
                        while (reader.Read())
                        {
                            DataRow dr = ds.Tables["TB_Incisos"].NewRow();
                            for (int fndx = 0; fndx < ds.Tables["TB_Incisos"].Columns.Count; fndx++)
                            {
                                dr[fndx] = reader.GetFieldValue<object>(fndx);
                            }
                            ds.Tables["TB_Incisos"].Rows.Add(dr);
                        }

                    }
                }
                // TB_Capas and TB_DatosGenerales are read without the schema loop, each with a
                // single pass over its reader.
                command.CommandText = " SELECT * FROM TB_Capas";
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        DataRow dr = ds.Tables["TB_Capas"].NewRow();
                        for (int fndx = 0; fndx < ds.Tables["TB_Capas"].Columns.Count; fndx++)
                        {
                            dr[fndx] = reader.GetFieldValue<object>(fndx);
                        }
                        ds.Tables["TB_Capas"].Rows.Add(dr);
                    }
                }
                command.CommandText = " SELECT * FROM TB_DatosGenerales";
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        DataRow dr = ds.Tables["TB_DatosGenerales"].NewRow();
                        for (int fndx = 0; fndx < ds.Tables["TB_DatosGenerales"].Columns.Count; fndx++)
                        {
                            dr[fndx] = reader.GetFieldValue<object>(fndx);
                        }
                        ds.Tables["TB_DatosGenerales"].Rows.Add(dr);
                    }
                }
            }

            return ds;
        }

        /// <summary>
        /// Same row copy as fillIndep, for TB_RIESGOSNOVALUABLES. The upper-case table lookup finds
        /// the table getSchemaRNV created under a mixed-case name.
        /// </summary>
        private static DataSet fillRNV(string archivoSQLite, DataSet ds)
        {
            try
            {
                using (SqliteConnection connection = new SqliteConnection($"DataSource={archivoSQLite}"))
                {
                    SQLitePCL.Batteries.Init();
                    connection.Open();
                    SqliteCommand command = connection.CreateCommand();
                    command.CommandText = " SELECT * FROM TB_RIESGOSNOVALUABLES";
                    int nRecords = 0;
                    using (SqliteDataReader reader = command.ExecuteReader())
                    {
                        DataTable schemaTable = reader.GetSchemaTable();
                        foreach (DataRow row in schemaTable.Rows)
                        {
                            while (reader.Read())
                            {
                                DataRow dr = ds.Tables["TB_RIESGOSNOVALUABLES"].NewRow();
                                for (int fndx = 0; fndx < ds.Tables["TB_RIESGOSNOVALUABLES"].Columns.Count; fndx++)
                                {
                                    dr[fndx] = reader.GetFieldValue<object>(fndx);
                                }
                                ds.Tables["TB_RIESGOSNOVALUABLES"].Rows.Add(dr);
                                nRecords++;
                            }
                        }
                        // Logs the number of non-valuable risk rows read.
                        WriteLog($"'RNV' records: {nRecords}");
                    }

                }

                return ds;
            }
            catch (Exception ex)
            {
                ErrorLog(ex.Message);
                throw;
            }

        }

        /// <summary>
        /// Same as fillCol with TB_Cumulos as the first table. It needs a DataSet built by
        /// getSchemaClusters.
        /// </summary>
        private static DataSet fillClusters(string archivoSQLite, DataSet ds)
        {
            using (SqliteConnection connection = new SqliteConnection($"DataSource={archivoSQLite}"))
            {
                SQLitePCL.Batteries.Init();
                connection.Open();
                SqliteCommand command = connection.CreateCommand();
                command.CommandText = " SELECT * FROM TB_Cumulos";
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    DataTable schemaTable = reader.GetSchemaTable();
                    foreach (DataRow row in schemaTable.Rows)
                    {
                        while (reader.Read())
                        {
                            DataRow dr = ds.Tables["TB_Cumulos"].NewRow();
                            for (int fndx = 0; fndx < ds.Tables["TB_Cumulos"].Columns.Count; fndx++)
                            {
                                dr[fndx] = reader.GetFieldValue<object>(fndx);
                            }
                            ds.Tables["TB_Cumulos"].Rows.Add(dr);
                        }

                    }
                }
                command.CommandText = " SELECT * FROM TB_Capas";
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        DataRow dr = ds.Tables["TB_Capas"].NewRow();
                        for (int fndx = 0; fndx < ds.Tables["TB_Capas"].Columns.Count; fndx++)
                        {
                            dr[fndx] = reader.GetFieldValue<object>(fndx);
                        }
                        ds.Tables["TB_Capas"].Rows.Add(dr);
                    }
                }
                command.CommandText = " SELECT * FROM TB_DatosGenerales";
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        DataRow dr = ds.Tables["TB_DatosGenerales"].NewRow();
                        for (int fndx = 0; fndx < ds.Tables["TB_DatosGenerales"].Columns.Count; fndx++)
                        {
                            dr[fndx] = reader.GetFieldValue<object>(fndx);
                        }
                        ds.Tables["TB_DatosGenerales"].Rows.Add(dr);
                    }
                }
            }

            return ds;
        }

        /// <summary>
        /// Receives the portfolio's per-type counts. A later call for the same type replaces the
        /// earlier values instead of adding to them. A type outside 0..4 throws
        /// IndexOutOfRangeException inside the loader that raised the event.
        /// </summary>
        static void MiCartera_GeneraConteoErroresXCartera(int TipoCartera, int NumeroErrores, int NumeroRegistros, int NumeroAdvertencias)
        {
            errorsPortolio[TipoCartera] = NumeroErrores;
            recordsPortolio[TipoCartera] = NumeroRegistros;
            warningsPortolio[TipoCartera] = NumeroAdvertencias;
        }

        /// <summary>
        /// Prints the percentage and then the message, only when the configuration asks for
        /// detailed progress.
        /// </summary>
        static void MiCartera_Avance(string Mensaje, double PorcentajeDeAvance)
        {
            if (_analysis.reportDetailedProgress)
                Console.WriteLine("{1} | {0}", Mensaje, PorcentajeDeAvance);
        }

        /// <summary>
        /// Forwards to the shared log; Ejecuta initializes it before the first call.
        /// </summary>
        public static void WriteLog(string msj)
        {
            Utilities.WriteLog(msj);
        }

        /// <summary>
        /// Forwards to the shared error log.
        /// </summary>
        public static void ErrorLog(string msj)
        {
            Utilities.ErrorLog(msj);
        }

        /// <summary>
        /// Escribe los archivos de resultados Generales y Fue por Modelo
        /// </summary>
        private static void EscribeArchivosResultadosYCargaErroresOrg()
        {
            // The order matters: the general results fill the static totals, which
            // GeneraArchivoResultadosYFuenteOrg then stores in the portfolio.
            EscribeResultadosGeneralesOrg();
            GeneraArchivoResultadosYFuenteOrg();
        }

        /// <summary>
        /// Genera el archivo de resultados generales por línea de negocio
        /// </summary>
        private static void EscribeResultadosGeneralesOrg()
        {
            // For each model's results, sums the insured, retained and insurable values and
            // premiums over that model's buildings, separately for individual and collective
            // policies. It then writes the general results file through generaArchivoCNSF_Reg.
            // Models with no building whose Ramo equals ModeloAsociado, or without correct
            // results, are skipped. The static totals are overwritten per model, so afterwards
            // they hold the last model written.
            string DirDestinoGenerales = null;
            string Modelo = null;
            foreach (DictionaryEntry _resultados in Evaluacion.ConjuntoResultados)
            {
                // The key is upper-cased and compared below with each building's trimmed,
                // upper-cased Ramo, so a building with Ramo " sismo" still counts for the SISMO
                // key.
                Modelo = _resultados.Key.ToString().ToUpper();
                CResEvaluacion resultados = (CResEvaluacion)_resultados.Value;
                // This test compares Ramo with ModeloAsociado as they stand, without trimming or a
                // case change.
                if (miCartera.Edificios.Where(f => f.Ramo == resultados.ModeloAsociado).Count() == 0)
                {
                    continue;
                }

                if (resultados.ContieneResultadosCorrectos)
                {
                    // The file is named by the localized general-results prefix followed by the
                    // localized model name and .xls, inside the results folder.
                    DirDestinoGenerales = System.IO.Path.Combine(_analysis.ResultsPath, String.Format("{0}{1}.xls", Multilenguaje.ResultadosGenerales, Resources.ResourceManager.GetString(resultados.ModeloAsociado, Thread.CurrentThread.CurrentCulture)));

                    double ValorAsegurableRiesNoVal1 = 0;
                    double ValorRetenidoRiesNoVal1 = 0;

                    double SumaAseguradaIndependientes = 0;
                    double SumaAseguradaIndependientesRetenida = 0;
                    double SumaAseguradaIndependientesReal = 0;
                    double SumaAseguradaIndependientesRetenidaReal = 0;
                    double SumaAseguradaIndependientesPrimaNeta = 0;
                    double SumaAseguradaIndependientesPrimaNetaRetenida = 0;

                    double SumaAseguradaColectivas = 0;
                    double SumaAseguradaColectivasRetenida = 0;
                    double SumaAseguradaColectivasReal = 0;
                    double SumaAseguradaColectivasRetenidaReal = 0;
                    double SumaAseguradaColectivasPrimaNeta = 0;
                    double SumaAseguradaColectivasPrimaNetaRetenida = 0;

                    double[] valoresGenerales;
                    int indiceValoresGenerales = 0;
                    double sumaAsegurableDeObjetosIndependientesPrimerRiesgo = 0;
                    double auxRetParaCalcular = 0;
                    double contAuxRetParaCalcular = 0;
                    double auxSumaAsegRetDePoliza = 0;
                    double sumaValorIndemnizablePorDebajoDeRetencion = 0;
                    double auxSumaIndemRetenidoPorDebajoDeRetencion = 0;

                    // Each policy owns the inclusive building range
                    // EdificioInicial..EdificioFinal, and buildings of other models within it are
                    // skipped.
                    for (int i = 1; i <= miCartera.NumPolizas; i++)
                    {
                        for (int j = miCartera.get_Poliza(i).EdificioInicial; j <= miCartera.get_Poliza(i).EdificioFinal; j++)
                        {
                            if (miCartera.get_Edificio(j).Ramo.Trim().ToUpper() != Modelo)
                            {
                                continue;
                            }

                            #region "Independientes"
                            if (miCartera.get_Poliza(i).Tipo == TiposPoliza.Individual)
                            {
                                // For individual policies, the insured sum is the limit for the
                                // building's first-loss value type, and the retained sum is that
                                // limit times the retention factor: a limit of 1000 at factor 0.4
                                // adds 400.
                                SumaAseguradaIndependientes = SumaAseguradaIndependientes + miCartera.get_Edificio(j).get_ValorLimite(miCartera.get_Edificio(j).ValorTipoPrimerRiesgo);
                                SumaAseguradaIndependientesRetenida = SumaAseguradaIndependientesRetenida + (miCartera.get_Edificio(j).get_ValorLimite(miCartera.get_Edificio(j).ValorTipoPrimerRiesgo) * miCartera.get_Edificio(j).ValorFactorRetencion);
                                SumaAseguradaIndependientesReal = SumaAseguradaIndependientesReal + miCartera.get_Edificio(j).ValorAsegurable;
                                // Premiums are taken from the model's results for the same
                                // building index.
                                SumaAseguradaIndependientesPrimaNeta = SumaAseguradaIndependientesPrimaNeta + resultados.get_PrimaEdificio(j).Total;
                                SumaAseguradaIndependientesPrimaNetaRetenida = SumaAseguradaIndependientesPrimaNetaRetenida + resultados.get_PrimaEdificio(j).Retenida;

                                // At the last building of an individual policy, the model's
                                // indemnifiable value at retention over all individual policies is
                                // scaled back to a full value by the retention share. For example,
                                // 60 retained of 100 insured gives 60 %, and an indemnifiable 30
                                // gives 30 / 0.6 = 50. Zero insured makes the share NaN.
                                if (j == miCartera.Polizas[i].EdificioFinal && miCartera.Polizas[i].Tipo == TiposPoliza.Individual)
                                {

                                    double porcConRet = 0;
                                    // These sums run across all policies so far, not only the
                                    // current one. The share is therefore the cumulative ratio,
                                    // and the values are set, not added once per policy: the last
                                    // individual policy leaves them over all of them (the
                                    // collective values added so far are those of
                                    // sumaValorIndemnizablePorDebajoDeRetencion).
                                    porcConRet = (SumaAseguradaIndependientesRetenida * 100) / SumaAseguradaIndependientes;
                                    sumaAsegurableDeObjetosIndependientesPrimerRiesgo = miCartera.get_ValorIndemnizableRetencionIndependientes(resultados.ModeloAsociado) / (porcConRet / 100);
                                    auxSumaIndemRetenidoPorDebajoDeRetencion = sumaValorIndemnizablePorDebajoDeRetencion + miCartera.get_ValorIndemnizableRetencionIndependientes(resultados.ModeloAsociado);
                                    porcConRet = 0;
                                }

                                // Individual buildings stop here. Every policy type other than
                                // Individual is handled as collective below.
                                continue;
                            }

                            #endregion

                            #region "Colectivas"

                            if (j == miCartera.get_Poliza(i).EdificioInicial)
                            {
                                // A collective policy adds its top layer's limit once, at its
                                // first building: a top limit of 600 adds 600 whatever the
                                // building count.
                                SumaAseguradaColectivas = SumaAseguradaColectivas + miCartera.get_Poliza(i).UltimaCapa.Limite;

                                double auxSumaAseguradaCol = 0;
                                double auxRetColPorCapa = 0;

                                // Only these two layered types add a retained amount; other
                                // collective types add none.
                                switch (miCartera.get_Poliza(i).Tipo)
                                {
                                    case TiposPoliza.ExdeslindeLmtGlobalRetDedCasa:

                                        auxRetParaCalcular = miCartera.get_Poliza(i)[1].Limite;

                                        // For this type, layer 1 is left out. Layers 2..NumCapas
                                        // each count their width above the layer below times their
                                        // retention percent. Limits 100, 300 and 600 with
                                        // retentions of 50 and 20 on layers 2 and 3 give 200 × 0.5
                                        // + 300 × 0.2 = 160.
                                        for (int kndx = 2; kndx <= miCartera.get_Poliza(i).NumCapas; kndx++)
                                        {
                                            auxSumaAseguradaCol = miCartera.get_Poliza(i)[kndx].Limite - miCartera.get_Poliza(i)[kndx - 1].Limite;
                                            auxRetColPorCapa = auxRetColPorCapa + (auxSumaAseguradaCol * (miCartera.get_Poliza(i)[kndx].Retencion / 100));
                                        }

                                        SumaAseguradaColectivasRetenida = SumaAseguradaColectivasRetenida + auxRetColPorCapa;
                                        auxRetColPorCapa = 0;
                                        auxSumaAseguradaCol = 0;
                                        auxRetParaCalcular = 0;
                                        indiceValoresGenerales = 0;
                                        contAuxRetParaCalcular = 0;
                                        break;
                                    case TiposPoliza.ExcesosSublimitesDeclaradosLmtGlobal:
                                        // Here all layers count from 1, and layer 1's lower bound
                                        // is read from entry 0 of the policy's layer indexer.
                                        for (int kndx = 1; kndx <= miCartera.get_Poliza(i).NumCapas; kndx++)
                                        {
                                            auxSumaAseguradaCol = miCartera.get_Poliza(i)[kndx].Limite - miCartera.get_Poliza(i)[kndx - 1].Limite;
                                            auxRetColPorCapa = auxRetColPorCapa + (auxSumaAseguradaCol * (miCartera.get_Poliza(i)[kndx].Retencion / 100));
                                            indiceValoresGenerales++;
                                        }
                                        SumaAseguradaColectivasRetenida = SumaAseguradaColectivasRetenida + auxRetColPorCapa;
                                        auxRetColPorCapa = 0;
                                        auxSumaAseguradaCol = 0;
                                        auxRetParaCalcular = 0;

                                        indiceValoresGenerales = 0;
                                        break;
                                }
                            }

                            // Insurable value and premiums are added for every collective
                            // building, not only the first.
                            SumaAseguradaColectivasReal = SumaAseguradaColectivasReal + miCartera.get_Edificio(j).ValorAsegurable;
                            SumaAseguradaColectivasPrimaNeta = SumaAseguradaColectivasPrimaNeta + resultados.get_PrimaEdificio(j).Total;
                            SumaAseguradaColectivasPrimaNetaRetenida = SumaAseguradaColectivasPrimaNetaRetenida + resultados.get_PrimaEdificio(j).Retenida;

                            // At the last building of a layered policy, its indemnifiable value at
                            // retention is added once to both running sums.
                            if (j == miCartera.get_Poliza(i).EdificioFinal && miCartera.get_Poliza(i).Tipo == TiposPoliza.ExcesosSublimitesDeclaradosLmtGlobal)
                            {
                                double porcConRet = 0;

                                for (int kndx = 1; kndx <= miCartera.get_Poliza(i).NumCapas; kndx++)
                                {
                                    porcConRet = porcConRet + (miCartera.get_Poliza(i)[kndx].Retencion / 100);
                                    indiceValoresGenerales++;
                                }

                                auxSumaIndemRetenidoPorDebajoDeRetencion = auxSumaIndemRetenidoPorDebajoDeRetencion + miCartera.get_Poliza(i).ValorIndemnizableARetencionDePoliza;
                                sumaValorIndemnizablePorDebajoDeRetencion = sumaValorIndemnizablePorDebajoDeRetencion + miCartera.get_Poliza(i).ValorIndemnizableARetencionDePoliza;

                                porcConRet = 0;
                                indiceValoresGenerales = 0;

                            }
                            else if (j == miCartera.get_Poliza(i).EdificioFinal && miCartera.get_Poliza(i).Tipo == TiposPoliza.ExdeslindeLmtGlobalRetDedCasa)
                            {
                                double porcConRet = 0;

                                for (int kndx = 2; kndx <= miCartera.get_Poliza(i).NumCapas; kndx++)
                                {
                                    porcConRet = porcConRet + (miCartera.get_Poliza(i)[kndx].Retencion / 100);
                                    indiceValoresGenerales++;
                                }

                                auxSumaIndemRetenidoPorDebajoDeRetencion = auxSumaIndemRetenidoPorDebajoDeRetencion + miCartera.get_Poliza(i).ValorIndemnizableARetencionDePoliza;
                                sumaValorIndemnizablePorDebajoDeRetencion = sumaValorIndemnizablePorDebajoDeRetencion + miCartera.get_Poliza(i).ValorIndemnizableARetencionDePoliza;

                                porcConRet = 0;
                                indiceValoresGenerales = 0;
                            }
                            #endregion
                        }
                    }

                    // After the loops, the statics take this model's totals. The global insured
                    // sum joins the individual and collective insured sums.
                    SumaRetenidaPolizasIndividualesGlobal = SumaAseguradaIndependientesRetenida;
                    SumaRetenidaPolizasColectivasGlobal = SumaAseguradaColectivasRetenida;
                    SumaRetenidaGlobal = SumaAseguradaColectivasRetenida + SumaAseguradaIndependientesRetenida;
                    SumaAseguradaGlobal = SumaAseguradaIndependientes + SumaAseguradaColectivas;
                    // Collective retention share in percent: 250 retained of 1000 insured gives
                    // 25. With no collective insured sum this is 0/0, which is NaN.
                    double ptoRetColectiva = ((SumaAseguradaColectivasRetenida * 100) / SumaAseguradaColectivas);

                    double sumaAsegurableColectivasPrimerRiesgo = 0;
                    // Scales the collective indemnifiable value back by the share: 50 at 25 %
                    // gives 50 × 100 / 25 = 200. A NaN result is dropped by the check below,
                    // leaving the individual figure alone.
                    sumaAsegurableColectivasPrimerRiesgo = ((sumaValorIndemnizablePorDebajoDeRetencion * 100) / ptoRetColectiva);

                    if (!double.IsNaN(sumaAsegurableColectivasPrimerRiesgo))
                    {
                        sumaAsegurableDeObjetosIndependientesPrimerRiesgo = sumaAsegurableDeObjetosIndependientesPrimerRiesgo + sumaAsegurableColectivasPrimerRiesgo;
                    }

                    // The model's indemnifiable value at retention, stored in slot 13 below.
                    auxSumaAsegRetDePoliza = miCartera.get_ValorIndemnizableRetencion(resultados.ModeloAsociado);

                    // The global insurable value is the sum of the buildings' real insurable
                    // values, not of the policy limits.
                    SumaAsegurableGlobal = SumaAseguradaIndependientesReal + SumaAseguradaColectivasReal;

                    // Slot order of the array handed to generaArchivoCNSF_Reg: 0 insurable total;
                    // 1 and 2 individual insured and retained; 3 and 4 collective insured and
                    // retained; 5 and 6 real individual and collective; 7 to 10 individual and
                    // collective premiums, total then retained; 11 retained total; 12 first-loss
                    // insurable; 13 indemnifiable at retention.
                    valoresGenerales = new double[14];
                    valoresGenerales[0] = SumaAsegurableGlobal;
                    valoresGenerales[1] = SumaAseguradaIndependientes;
                    valoresGenerales[2] = SumaAseguradaIndependientesRetenida;
                    valoresGenerales[3] = SumaAseguradaColectivas;
                    valoresGenerales[4] = SumaAseguradaColectivasRetenida;
                    valoresGenerales[5] = SumaAseguradaIndependientesReal;
                    valoresGenerales[6] = SumaAseguradaColectivasReal;
                    valoresGenerales[7] = SumaAseguradaIndependientesPrimaNeta;
                    valoresGenerales[8] = SumaAseguradaIndependientesPrimaNetaRetenida;
                    valoresGenerales[9] = SumaAseguradaColectivasPrimaNeta;
                    valoresGenerales[10] = SumaAseguradaColectivasPrimaNetaRetenida;
                    valoresGenerales[11] = SumaRetenidaGlobal;
                    valoresGenerales[12] = sumaAsegurableDeObjetosIndependientesPrimerRiesgo;
                    valoresGenerales[13] = auxSumaAsegRetDePoliza;
       
                    var valAsegurableRiesgosNoVal = new DatosRiesgosNoValuables.PrimaRiesgoNovaluables();

                    // Non-valuable risks are summed for every model over the whole list, with no
                    // licence check here. The retained value is the insured sum times its percent
                    // (1000 at 30 adds 300), and each premium field is added into one
                    // PrimaRiesgoNovaluables.
                    foreach (DatosRiesgosNoValuables RNV in miCartera.DatosRiesgosNoValuables)
                    {
                        ValorAsegurableRiesNoVal1 += RNV.ValorSumaAsegurada;
                        ValorRetenidoRiesNoVal1 += (RNV.ValorSumaAsegurada * RNV.ValorPorcentajeRetencion) / 100;

                        valAsegurableRiesgosNoVal.mvarPrimaEmitidaTotal += RNV.Primas.mvarPrimaEmitidaTotal;
                        valAsegurableRiesgosNoVal.mvarPrimaEmitidaTotalDevengada += RNV.Primas.mvarPrimaEmitidaTotalDevengada;
                        valAsegurableRiesgosNoVal.mvarPrimaEmitidaTotalNoDevengada += RNV.Primas.mvarPrimaEmitidaTotalNoDevengada;
                        valAsegurableRiesgosNoVal.mvarPrimaEmitidaRetenida += RNV.Primas.mvarPrimaEmitidaRetenida;
                        valAsegurableRiesgosNoVal.mvarPrimaEmitidaRetenidaDevengada += RNV.Primas.mvarPrimaEmitidaRetenidaDevengada;
                        valAsegurableRiesgosNoVal.mvarPrimaEmitidaRetenidaNoDevengada += RNV.Primas.mvarPrimaEmitidaRetenidaNoDevengada;
                    }

                    ValorAsegurableRiesNoVal = ValorAsegurableRiesNoVal1;
                    ValorRetenidoRiesNoVal = ValorRetenidoRiesNoVal1;

                    SumaValorAsegurableTotal = SumaAseguradaGlobal;
                    // Uses the key as stored, while slot 13 above was read with ModeloAsociado.
                    SumaIndemnizableTotal = miCartera.get_ValorIndemnizableRetencion(_resultados.Key.ToString());

                    try
                    {

                        // A failure here is logged with context and rethrown, which stops the
                        // remaining models.
                        resultados.generaArchivoCNSF_Reg(_analysis.SystemPath, DirDestinoGenerales, RutaIndependientes, RutaColectiva, null, RutaRNV,
                               seg.VersionCompleta, ValorAsegurableRiesNoVal, ValorRetenidoRiesNoVal, valAsegurableRiesgosNoVal,
                               miCartera.get_ValorAsegurableRetenido(resultados.ModeloAsociado), SumaValorAsegurableTotal,
                               errorsPortolio, recordsPortolio, warningsPortolio, valoresGenerales, true, false, false);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog(string.Format("An exception occurred while writing the general results - {0}", ex.Message));
                        throw;
                    }
                }
                else
                {
                    continue;
                }
            }
        }

        /// <summary>
        /// Genera el archivo de resultados por línea de negocio fue
        /// </summary>
        private static void GeneraArchivoResultadosYFuenteOrg()
        {
            // When the licence enables rnv, stores the non-valuable risk totals and the static
            // global totals in the portfolio's HashRiesgosNoValuables. Then, for each model, it
            // writes the loss table, the shapefiles and a metadata XML. Hashtable.Add throws on a
            // key already present, so this part can run only once per portfolio instance.
            var valAsegurableRiesgosNoVal = new DatosRiesgosNoValuables.PrimaRiesgoNovaluables();
            double ValorAsegurableRiesNoVal1 = 0;
            double ValorRetenidoRiesNoVal1 = 0;
            // With rnv disabled, the hashtable is left untouched and the static rnv totals keep
            // the values set by the general results writer.
            if (seg.RNV)
            {
                foreach (DatosRiesgosNoValuables RNV in miCartera.DatosRiesgosNoValuables)
                {
                    ValorAsegurableRiesNoVal1 += RNV.ValorSumaAsegurada;
                    ValorRetenidoRiesNoVal1 += (RNV.ValorSumaAsegurada * RNV.ValorPorcentajeRetencion) / 100;

                    valAsegurableRiesgosNoVal.mvarPrimaEmitidaTotal += RNV.Primas.mvarPrimaEmitidaTotal;
                    valAsegurableRiesgosNoVal.mvarPrimaEmitidaTotalDevengada += RNV.Primas.mvarPrimaEmitidaTotalDevengada;
                    valAsegurableRiesgosNoVal.mvarPrimaEmitidaTotalNoDevengada += RNV.Primas.mvarPrimaEmitidaTotalNoDevengada;
                    valAsegurableRiesgosNoVal.mvarPrimaEmitidaRetenida += RNV.Primas.mvarPrimaEmitidaRetenida;
                    valAsegurableRiesgosNoVal.mvarPrimaEmitidaRetenidaDevengada += RNV.Primas.mvarPrimaEmitidaRetenidaDevengada;
                    valAsegurableRiesgosNoVal.mvarPrimaEmitidaRetenidaNoDevengada += RNV.Primas.mvarPrimaEmitidaRetenidaNoDevengada;
                }

                ValorAsegurableRiesNoVal = ValorAsegurableRiesNoVal1;
                ValorRetenidoRiesNoVal = ValorRetenidoRiesNoVal1;

                // Totals are stored as strings, while the global totals below are stored as
                // doubles; readers of the hashtable must expect both.
                miCartera.HashRiesgosNoValuables.Add("ValorAsegurableRiesgosNoVal", ValorAsegurableRiesNoVal.ToString());
                miCartera.HashRiesgosNoValuables.Add("ValorRetenidoRiesNoVal", ValorRetenidoRiesNoVal.ToString());

                miCartera.HashRiesgosNoValuables.Add("ValorPrimaEmitidaTotal", valAsegurableRiesgosNoVal.mvarPrimaEmitidaTotal.ToString());
                miCartera.HashRiesgosNoValuables.Add("ValorPrimaEmitidaTotalDevengada", valAsegurableRiesgosNoVal.mvarPrimaEmitidaTotalDevengada.ToString());
                miCartera.HashRiesgosNoValuables.Add("ValorPrimaEmitidaTotalNoDevengada", valAsegurableRiesgosNoVal.mvarPrimaEmitidaTotalNoDevengada.ToString());
                miCartera.HashRiesgosNoValuables.Add("ValorPrimaEmitidaRetenida", valAsegurableRiesgosNoVal.mvarPrimaEmitidaRetenida.ToString());
                miCartera.HashRiesgosNoValuables.Add("ValorPrimaEmitidaRetenidaDevengada", valAsegurableRiesgosNoVal.mvarPrimaEmitidaRetenidaDevengada.ToString());
                miCartera.HashRiesgosNoValuables.Add("ValorPrimaEmitidaRetenidaNoDevengada", valAsegurableRiesgosNoVal.mvarPrimaEmitidaRetenidaNoDevengada.ToString());

                // These statics hold the values of the last model written by
                // EscribeResultadosGeneralesOrg.
                miCartera.HashRiesgosNoValuables.Add("SumaValorAsegurableTotal", SumaValorAsegurableTotal);
                miCartera.HashRiesgosNoValuables.Add("SumaAseguradaGlobal", SumaAseguradaGlobal);
                miCartera.HashRiesgosNoValuables.Add("SumaRetenidaGlobal", SumaRetenidaGlobal);
                miCartera.HashRiesgosNoValuables.Add("SumaAsegurableGlobal", SumaAsegurableGlobal);

                miCartera.HashRiesgosNoValuables.Add("SumaAseguradaGlobalSismo", SumaAseguradaGlobalSismo);
                miCartera.HashRiesgosNoValuables.Add("SumaAseguradaGlobalRetenidaSismo", SumaAseguradaGlobalRetenidaSismo);
                miCartera.HashRiesgosNoValuables.Add("SumaAsegurableGlobalSismo", SumaAsegurableGlobalSismo);

                miCartera.HashRiesgosNoValuables.Add("SumaAseguradaGloballHidro", SumaAseguradaGloballHidro);
                miCartera.HashRiesgosNoValuables.Add("SumaAseguradaGlobalRetenidaHidro", SumaAseguradaGlobalRetenidaHidro);
                miCartera.HashRiesgosNoValuables.Add("SumaAsegurableGlobalHidro", SumaAsegurableGlobalHidro);

                miCartera.HashRiesgosNoValuables.Add("SumaAseguradaGloballVolcan", SumaAseguradaGloballVolcan);
                miCartera.HashRiesgosNoValuables.Add("SumaAseguradaGlobalRetenidaVolcan", SumaAseguradaGlobalRetenidaVolcan);
                miCartera.HashRiesgosNoValuables.Add("SumaAsegurableGlobalVolcan", SumaAsegurableGlobalVolcan);
            }

            foreach (DictionaryEntry _resultados in Evaluacion.ConjuntoResultados)
            {
                CResEvaluacion resultados = (CResEvaluacion)_resultados.Value;
                //Fue
                Utilities.WriteLog("Writing ELT");
                resultados.generaArchivoFue(_analysis.ResultsPath, false);

                //Shapefiles
                EscribeShapefilesOrg(resultados);

                //Metadatos
                string[] filesEntradaResultados = new string[4] { "", "", "", "" };
                // Input files by slot: 0 individual, 1 collective, 2 cluster, 3 rnv. Types that
                // are not configured stay empty strings, and micro files are not listed.
                foreach (Portfolio _portfolio in _analysis.Portfolios)
                {
                    switch (_portfolio.Type)
                    {
                        case portfolioType.ind:
                            {
                                filesEntradaResultados[0] = _portfolio.FileName;
                                break;
                            }
                        case portfolioType.col:
                            {
                                filesEntradaResultados[1] = _portfolio.FileName;
                                break;
                            }
                        case portfolioType.cluster:
                            {
                                filesEntradaResultados[2] = _portfolio.FileName;
                                break;
                            }
                        case portfolioType.rnv:
                            {
                                filesEntradaResultados[3] = _portfolio.FileName;
                                break;
                            }
                    }
                }

                // The metadata file is named DatosEvaluacion_ followed by the localized model
                // name, in the results folder.
                string NombreFuenteGeneradoraXML = Path.Combine(_analysis.ResultsPath, String.Format("DatosEvaluacion_{0}", Resources.ResourceManager.GetString(resultados.ModeloAsociado, CultureInfo.CurrentCulture)));
                resultados.generaMetadatosXML(NombreFuenteGeneradoraXML, _analysis.CutOffDate, filesEntradaResultados);
            }

        }

        /// <summary>
        /// Obtiene la suma de un campo dado para un registro de shapefile con la zona en específico
        /// </summary>
        /// <param name="nuevosCampos"></param>
        /// <param name="PathNewShape"></param>
        /// <param name="OriginalShape"></param>
        /// <param name="NombreCampo"></param>
        /// <param name="Modelo"></param>
        /// <param name="Resultados"></param>
        /// <param name="Formato"></param>
        /// <returns></returns>
        private static System.Collections.ArrayList AcumulaEnPoligono(ArrayList nuevosCampos, string PathNewShape, Shape OriginalShape, string NombreCampo, string Modelo, CResEvaluacion Resultados, Encoding Formato)
        {
            // Copies a polygon shapefile into a new one with extra numeric fields appended, filled
            // per record with the sums for that record's zone. The messages of any failures are
            // collected and returned, so an empty list means every record was written. A
            // non-polygon input returns at once with a single message.
            ArrayList Resultado = new ArrayList();

            #region Validamos que el tipo de Shape sea un poligono

            // Six polygon variants are accepted, and any other shape type is refused.
            switch ((TiposShape)OriginalShape.ShapeType)
            {
                case TiposShape.Polygon:
                case TiposShape.PolygonM:
                case TiposShape.PolygonZ:
                case TiposShape.POLYGONZExtended:
                case TiposShape.POLYGONMExtended:
                case TiposShape.Polygon3DExtended:

                    break;
                default:
                    Resultado.Add("The shapefile have a different format");
                    return Resultado;
            }
            #endregion

            #region Copiamos los campos del shape

            // Campos starts as the original field array. Array.Resize gives it a new, larger copy,
            // so the original shape's descriptors are not changed.
            DBFFieldDescriptor[] Campos = OriginalShape.Fields;
            int i, j, l;

            // n is the highest index of the original field array. The new fields take the slots
            // after it, each a float field 15 wide with 5 decimals.
            int n = Campos.Length - 1;

            try
            {
                //Ampliamos el Arreglo para poder incluir los nuevos campos
                System.Array.Resize(ref Campos, Campos.Length + nuevosCampos.Count);

                //Agregando Nuevos Campos
                for (l = 1; l <= nuevosCampos.Count; l++)
                {
                    Campos[n + l] = new DBFFieldDescriptor(nuevosCampos[l - 1].ToString(), 'F', 15, 5);
                }
            }
            catch (Exception eX)
            {
                Resultado.Add(eX.Message);
                return Resultado;
            }

            #endregion

            #region Creamos el nuevo shape con los campos necesarios
            //Creamos un Nuevo Shape con el Mismo tipo de Poligono pero con mas campos 
            try
            {
                Shape NuevoShape = new Shape();

                // The new shapefile has the same shape type as the original, with the extended
                // field list.
                NuevoShape.OpenCreate(PathNewShape, OriginalShape.ShapeType, Campos);

                //Recorremos cada registro del shape original
                for (i = 1; i <= OriginalShape.NumRecords; i++)
                {
                    // A failure on one record is added to the list, and the remaining records are
                    // still processed.
                    try
                    {
                        //Leemos el registro i. Con el formato de la Cartera
                        OriginalShape.LeeRecord(i, Formato);

                        // The record is sized to the extended field list, so it has room for the
                        // new values.
                        DBFRecord R = new DBFRecord(true, Campos.Length - 1); //Registro de DBF
                        //Ponemos en registro los mismos valores que tenia el shape original 
                        for (j = 1; j <= n; j++)
                        {
                            // Original values are copied as trimmed strings, field by field by
                            // name.
                            R[j] = OriginalShape.GetCurrentValueOfField(Campos[j].Nombre).ToString().Trim();
                        }

                        // The zone is read from the field named NombreCampo and matched against
                        // the buildings' zones by Acumulados.
                        string Zona = OriginalShape.GetCurrentValueOfField(NombreCampo).ToString().Trim(); //Valor que se a acumulado
                        double VA = 0;
                        double VR = 0;
                        double PARet = 0;
                        double PA = 0;
                        double PAHum = 0;

                        // The five sums are reset and recomputed for each record's zone.
                        Acumulados(Zona, Resultados, Modelo, ref VA, ref VR, ref PARet, ref PA, ref PAHum);

                        // Values go after the original fields in a fixed order: insurable,
                        // retained, total premium, retained premium, Hum premium. nuevosCampos
                        // needs at least five names, in that order.
                        R[n + 1] = VA.ToString("0.00");
                        R[n + 2] = VR.ToString("0.00");
                        R[n + 3] = PA.ToString("0.00");
                        R[n + 4] = PARet.ToString("0.00");
                        R[n + 5] = PAHum.ToString("0.00");

                        // The original geometry is reused, so the new file has the same polygons
                        // as the input.
                        NuevoShape.AddRecord(R, OriginalShape.RecordSHP);
                    }
                    catch (System.Exception eX)
                    {
                        Resultado.Add(eX.Message);
                    }
                }

                // Closing completes the new shapefile on disk.
                NuevoShape.Close();
            }
            catch (Exception eX)
            {
                Resultado.Add(eX.Message);
                return Resultado;
            }
            #endregion

            return Resultado;
        }

        /// <summary>
        /// Obtiene el valor asegurable, valor retenido, prima retenida, prima total y prima humana
        /// </summary>
        /// <param name="Zona"></param>
        /// <param name="Resultados"></param>
        /// <param name="Modelo"></param>
        /// <param name="ValAseg"></param>
        /// <param name="ValRet"></param>
        /// <param name="Ret"></param>
        /// <param name="Total"></param>
        /// <param name="Hum"></param>
        private static void Acumulados(string Zona, CResEvaluacion Resultados, string Modelo, ref double ValAseg, ref double ValRet, ref double Ret, ref double Total, ref double Hum)
        {
            // Resets all five sums. Then, only for the SISMO model, it adds up the premiums and
            // the DBF insurable and retained values of every building whose zone for that model
            // equals Zona; any other model returns zeros. Each call scans all buildings, so a
            // shapefile of R records costs R full scans.
            Ret = 0;
            Total = 0;
            Hum = 0;
            ValAseg = 0;
            ValRet = 0;

            if (Modelo == "SISMO")
            {
                // Buildings are numbered from 1 to NumEdificios.
                for (int i = 1; i <= miCartera.NumEdificios; i++)
                {
                    // The building's indexer gives its zone for the model key. The comparison is
                    // exact, including case and spaces.
                    if (miCartera.get_Edificio(i)[Modelo] == Zona)
                    {
                        Ret = Ret + Resultados.get_PrimaEdificio(i).Retenida;
                        Hum = Hum + Resultados.get_PrimaEdificio(i).Humana;
                        Total = Total + Resultados.get_PrimaEdificio(i).Total;

                        // The MiniEdificio serves the DBF value lookups for this building and its
                        // results.
                        var mini = new MiniEdificio(miCartera.get_Edificio(i), Resultados, i);

                        ValAseg = ValAseg + Convert.ToDouble(CResEvaluacion.get_ValorParaDBF("VALASEG", mini));
                        ValRet = ValRet + Convert.ToDouble(CResEvaluacion.get_ValorParaDBF("VALRET", mini));
                    }
                }
            }
        }

        /// <summary>
        /// Guarda los resultados del cálculo en un archivo comprimido (zip)
        /// </summary>
        /// <param name="fileRes"></param>
        /// <param name="eval"></param>
        /// <param name="cartera"></param>
        private static void saveProjectRReg(string fileRes, ref CEvaluacion eval, ref CCartera cartera, bool groundUp = false)
        {
            // Saves the accumulated results as a zip project. Each model's saved results and
            // metadata, the portfolio with its warnings, errors and non-valuable risks, and a
            // marker file are written to a new temp folder. The folder is compressed into fileRes
            // and then removed.
            string pathRes = fileRes;
            // The extension is added when missing: Resultados becomes Resultados.resSisR.
            if (!pathRes.EndsWith(".resSisR"))
            {
                pathRes += ".resSisR";
            }
            // An existing project is deleted first, and a failure to delete reaches the caller.
            if (File.Exists(pathRes))
            {
                try
                {
                    File.Delete(pathRes);
                }
                catch (Exception)
                {
                    throw;
                }
            }
            // The temp folder reuses, without its extension, the name of a temp file that
            // GetTempFileName creates.
            pathRes = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(Path.GetTempFileName()));
            Directory.CreateDirectory(pathRes);
            CResEvaluacion resultados = new CResEvaluacion();
            string[] filesEntradaResultados = new string[4] { "", "", "", "" };
            foreach (Portfolio _portfolio in _analysis.Portfolios)
            {
                switch (_portfolio.Type)
                {
                    case portfolioType.ind:
                        {
                            filesEntradaResultados[0] = _portfolio.FileName;
                            break;
                        }
                    case portfolioType.col:
                        {
                            filesEntradaResultados[1] = _portfolio.FileName;
                            break;
                        }
                    case portfolioType.cluster:
                        {
                            filesEntradaResultados[2] = _portfolio.FileName;
                            break;
                        }
                    case portfolioType.rnv:
                        {
                            filesEntradaResultados[3] = _portfolio.FileName;
                            break;
                        }
                }
            }

            // Each model writes its own .datSave entry, named after its ModeloAsociado.
            foreach (DictionaryEntry _resultados in eval.ConjuntoResultados)
            {
                resultados = (CResEvaluacion)_resultados.Value;
                resultados.guardarProyecto(Path.Combine(pathRes, resultados.ModeloAsociado + ".datSave"));
                resultados.generaMetadatosXML(Path.Combine(pathRes, resultados.ModeloAsociado + ".datSave"), _analysis.CutOffDate, filesEntradaResultados);
            }

            // The portfolio's warning and error lists are merged into its hashtables before the
            // binaries are written.
            Hashtable advertencias = cartera.AdvertenciasHashTable;
            Hashtable errores = cartera.ErroresHashTable;
            cartera.AgregaALEnHashTable(cartera.Advertencias, ref advertencias);
            cartera.AgregaALEnHashTable(cartera.Errores, ref errores);

            // Four binary files hold the portfolio, its warnings, its errors and its non-valuable
            // risks.
            cartera.guardarBinario(Path.Combine(pathRes, "Cartera.datCartera"));
            cartera.guardarBinarioAdvertencias(Path.Combine(pathRes, "Advertencias.datAdvertencias"));
            cartera.guardarBinarioErrores(Path.Combine(pathRes, "Errores.datErrores"));
            cartera.guardaBinariosDatosRiesgosNoValuables(Path.Combine(pathRes, "RiesgosNV.datRNV"));

            // Marker file holding the text Reg.
            File.WriteAllText(Path.Combine(pathRes, "weltezo.cor"), "Reg");


            // Every file of the temp folder is packed into the project file.
            ComprimirArchivos(fileRes, pathRes);
            
            // A failure to remove the temp folder is ignored, since the project file has already
            // been written.
            try
            {
                Directory.Delete(pathRes, true);
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Comprime los archivos del compute
        /// </summary>
        /// <param name="fileRes">Path destino del archivo compprimido</param>
        /// <param name="pathRes">Path de los archivos a comprimir</param>
        private static void ComprimirArchivos(string fileRes, string pathRes)
        {
            // Packs every file directly in pathRes, not subfolders, into fileRes at best
            // compression, reading each file wholly into memory. Entry names are the files' full
            // paths; Descomprimir keeps only the last part of each name when extracting. An error
            // on one entry is logged and the next file is still added. Any other error is logged,
            // and the method returns without throwing.
            string[] filenames = Directory.GetFiles(pathRes); //Guarda los archivos en el arreglo.
            if (Directory.Exists(pathRes))//se verifica que haya archivos en el
            {
                try
                {
                    // File.Create replaces any existing file at fileRes.
                    ZipOutputStream s = new ZipOutputStream(File.Create(fileRes));//Creamos el archivo en comprimido

                    s.SetLevel(Deflater.BEST_COMPRESSION);//Nivel de compresion

                    foreach (string filename in filenames)//Se agregan todos los archivos al nuevo comprimido
                    {
                        FileStream fs = File.OpenRead(filename);//Se Abre el archivo para leer 

                        byte[] buffer = new byte[fs.Length];//Se inicializa el buffer con el tamaño del archivo
                        fs.Read(buffer, 0, buffer.Length);//Se leen los bytes del archivo

                        ZipEntry ZipEntry = new ZipEntry(filename);
                        // Entry names are flagged as Unicode, so names with characters such as Ñ
                        // keep them.
                        ZipEntry.IsUnicodeText = true;
                        ZipEntry.DateTime = DateTime.Now;
                        ZipEntry.Size = fs.Length;

                        fs.Close();

                        try
                        {
                            s.PutNextEntry(ZipEntry);
                            s.Write(buffer, 0, buffer.Length);
                        }
                        catch (Exception eX)
                        {
                            ErrorLog(eX.Message);
                        }
                    }

                    // Finish writes the archive's closing directory before the stream is closed.
                    s.Finish();//Terminamos la compresion
                    s.Close();//Cerramos la comprseion
                }
                catch (Exception E)
                {
                    ErrorLog(E.Message);
                }
            }
        }

        /// <summary>
        /// Descomprime los archivos de un escenario comprimido (zip)
        /// </summary>
        /// <param name="directorio"></param>
        /// <param name="zipFic"></param>
        /// <param name="eliminar"></param>
        /// <returns></returns>
        private static bool Descomprimir(string directorio, string zipFic, bool eliminar = false)
        {
            // Extracts every entry of zipFic into directorio, flattening paths to file names, so
            // entries with the same name overwrite each other. It returns false without creating
            // anything when the archive does not exist, and true after extraction. The code-page
            // provider is registered first so that code-page encodings are available to the zip
            // reader.
            System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance);

            //Verifica que el archivo original exista
            if (!System.IO.File.Exists(zipFic))
                return false;

            // The archive stream is read entry by entry until GetNextEntry returns null.
            ZipInputStream s = new ZipInputStream(File.OpenRead(zipFic));

            //Descomprimimos todos los archivos del comprimido
            while (true)
            {
                //Obtenemos el nombre del siguiente archivo dentro del ZIP
                ZipEntry theEntry = s.GetNextEntry();

                //Validamos si ya no hay entradas en el comprimido
                if (theEntry != null)
                {
                    //Formamos la ruta 
                    string fileName = Path.Combine(directorio, Path.GetFileName(theEntry.Name));

                    // Any existing file of the same name in the target folder is replaced.
                    FileStream streamWriter = File.Create(fileName);

                    // Because names are flattened, this directory is always directorio itself.
                    Directory.CreateDirectory(Path.GetDirectoryName(fileName));

                    //Ponemos el tamaño del buffer (el tamaño que se lee en cada ciclo)
                    int size = 2048;
                    // Data is copied in 2048-byte blocks until Read returns 0, the end of the
                    // current entry.
                    byte[] data = new byte[size];

                    while (true)
                    {
                        //Leemos un bloque con el tamaño definido
                        size = s.Read(data, 0, data.Length);
                        //Validamos si leimos informacion
                        if (size > 0)
                        {
                            //Escribimos los bytes en el archivo de salida
                            if (streamWriter != null) streamWriter.Write(data, 0, size);
                        }
                        else
                        {
                            //Si no leimos no hay mas que escribir
                            break;
                        }
                    }

                    //cerramos para liberar lo usado
                    if (streamWriter != null) streamWriter.Close();
                }
                else
                {
                    // A null entry marks the end of the archive.
                    break;
                }
            }

            //Cerramos para liberar lo ocupado
            s.Close();

            // True means the archive existed and was read to its end.
            return true;
        }

    }
}
