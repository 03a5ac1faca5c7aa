/*
 * Wraps one R.Utils.Utils instance that loads a stored results file and answers per-model (RAMO)
 * queries on it: premium tables, loss curves, a simulation export and layer edits. InitXLService
 * finds the file at Store/<MD5 of the evaluation id>/Resultados.resSisR under the TMP_SISTEMA
 * setting. InitXLServiceRCore then builds _utils from the requested simulation count and seed,
 * loads the file and applies the caller's layers. Every other method reads the shared _utils,
 * isLoadedProject and _modelosValidos, so init must have succeeded on the same instance first.
 * ProcessService, GeneraArchivoSim, the Recupera methods and CargaCapas use _utils without calling
 * isValidConfiguration.
 */
using Microsoft.Extensions.Configuration;
using GeolocDLL;
using R.Utils;
using NorroRo.Common;
using NorroRo.Common.ViewsModels;
using NorroRo.Config;
using NorroRo.Locale;
using System.Data;

namespace NorroRo.Core.Services
{
    public class XLService : IXLService
    {
        private readonly ILogger _logger;
        private readonly IConfiguration configuration;
        /// <summary>
        /// Replaced by a new instance on every InitXLServiceRCore call and null before the first
        /// one.
        /// </summary>
        private R.Utils.Utils _utils;
        private RH_Mex.Utils.Utils _utilsRHMex;
        /// <summary>
        /// Set to true only after a successful load and never set back to false.
        /// </summary>
        private bool isLoadedProject;
        /// <summary>
        /// Model keys reported by the loaded file, matched against RAMO names by
        /// isValidConfiguration.
        /// </summary>
        private List<string> _modelosValidos;
        /// <summary>
        /// Leaves configuration null, so InitXLService on such an instance throws inside its try
        /// and returns a failed response; InitXLServiceRCore can still be called directly with a
        /// path.
        /// </summary>
        public XLService(ILogger logger)
        {
            _logger = logger;
        }

        public XLService(ILogger logger, IConfiguration configuration)
        {
            this.configuration = configuration;
            _logger = logger;
        }

        /// <summary>
        /// Exceptions from _utils propagate to the caller; Sucess is set to true whenever both
        /// lookups return.
        /// </summary>
        public XLResponseViewModel ProcessService(XLViewModel xlViewModel)
        {
            XLResponseViewModel response = new XLResponseViewModel();
            var table = RecuperaTablaPrimas(xlViewModel.Modelo);
            response.TablaPrimas = table;
            response.Curvas = RecuperaCurvas(xlViewModel.Modelo, xlViewModel);
            response.Sucess = true;
            return response;
        }

        public string GeneraArchivoSim(XLViewModel xlViewModel)
        {
            var tmpFile = System.IO.Path.GetTempFileName();
            // Replace swaps every "tmp" in the file name, e.g. tmp3F2A.tmp becomes sim3F2A.sim;
            // only the returned path changes, and the file GetTempFileName created keeps its own
            // name.
            tmpFile = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(tmpFile), System.IO.Path.GetFileName(tmpFile).Replace("tmp", "sim"));
            // The export is always for SISMO; an empty string tells the caller the simulation
            // threw.
            if (Simulacion(RAMO.SISMO, xlViewModel, tmpFile))
                return tmpFile;
            else
                return "";
        }

        public XLResponseViewModel InitXLService(XLViewModel xlViewModel)
        {
            try
            {
                // The folder name is the MD5 of the evaluation id, so the same evaluation always
                // maps to the same Store subfolder.
                var hasxed = HashHelper.CreateMD5(xlViewModel.EvaluacionId.ToString());
                var path = System.IO.Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, "Store", hasxed);
                var fileToRun = System.IO.Path.Combine(path, "Resultados.resSisR");
                // A missing results file is reported as a localized message rather than an
                // exception.
                if (!System.IO.File.Exists(fileToRun))
                    return new XLResponseViewModel() { Sucess = false, Mensaje = CultureHelper.GetValue("PML_Archivos_Inexistentes") };

                return InitXLServiceRCore(xlViewModel, fileToRun);
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(InitXLService));
                return new XLResponseViewModel() { Sucess = false, Mensaje = e.Message };
            }
        }
        public XLResponseViewModel InitXLServiceRCore(XLViewModel xlViewModel, string pathFile)
        {
            // Each init starts from the given simulation count and seed; flags and model keys from
            // an earlier load stay until LoadProject overwrites them.
            _utils = new R.Utils.Utils(xlViewModel.Config.NumeroSimulaciones, xlViewModel.Config.Semilla);
            LoadProject(pathFile);
            // LoadProject only logs load errors, so on a fresh instance an unreadable file shows
            // up here as NotSupportedException, which InitXLService turns into Sucess=false with
            // this message.
            if (!isValidConfiguration(xlViewModel.Modelo))
                throw new NotSupportedException($"Ramo {xlViewModel.Modelo.ToString()} no soportado por los resultados");

            // CargaCapas returns false only when a _utils call throws.
            if (CargaCapas(xlViewModel.Modelo, xlViewModel.Capas))
                return new XLResponseViewModel() { Sucess = true };

            return new XLResponseViewModel() { Sucess = false, Mensaje = "Error al iniciar XL Service." };
        }

        private void LoadProject(string path)
        {
            try
            {
                // The flag is set last, so a throw from either call leaves isLoadedProject
                // unchanged.
                _utils.LoadResSisR(path);
                _modelosValidos = _utils.ClavesModelos();
                isLoadedProject = true;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(LoadProject));
            }
        }

        public XL GetCurvaPerdidaBruta(RAMO ramo)
        {
            try
            {
                // Returns null both for an unusable model and for any exception, so callers cannot
                // tell the two apart.
                if (!isValidConfiguration(ramo)) return null;
                return _utils.ObtieneXLobj(ramo.ToString());
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(GetCurvaPerdidaBruta));
                return null;
            }
        }

        public List<ItemTablaPrima> RecuperaTablaPrimas(RAMO ramo)
        {
            // Rows are read by column position 0–4 in RecuperaTabla, not by column name.
            DataTable DtTablaPrima = _utils.TablaPrimasPorModelo(ramo.ToString());
            return RecuperaTabla(DtTablaPrima);
        }
        public List<ItemTablaPrima> RecuperaTablaReinst(RAMO ramo, XLViewModel xlViewModel)
        {
            DataTable DtTablaPrima = _utils.SimulaReinstalaciones(ramo.ToString(), xlViewModel.Config.NumeroSimulaciones, xlViewModel.Config.Semilla);
            return RecuperaTabla(DtTablaPrima);
        }

        public List<ItemTablaPrima> RecuperaTabla(DataTable dataTable)
        {
            List<ItemTablaPrima> TablaPrimas = new List<ItemTablaPrima>();
            foreach (DataRow DRowTablaPrima in dataTable.Rows)
            {
                ItemTablaPrima tabla = new ItemTablaPrima();
                tabla.Legenda = DRowTablaPrima[0].ToString();
                // NaN becomes the plain string "0", while other values get culture currency
                // format, e.g. 1234.5 becomes "$1,234.50" under en-US.
                tabla.PrimaNeta = double.IsNaN(Convert.ToDouble(DRowTablaPrima[1])) ? "0" : Convert.ToDouble(DRowTablaPrima[1]).ToString("C2");
                tabla.PrimaBruta = double.IsNaN(Convert.ToDouble(DRowTablaPrima[2])) ? "0" : Convert.ToDouble(DRowTablaPrima[2]).ToString("C2");
                // A DBNull in column 3 or 4 leaves ROL or NoReinst at its default.
                if (!DRowTablaPrima[3].Equals(DBNull.Value))
                    tabla.ROL = double.IsNaN(Convert.ToDouble(DRowTablaPrima[3])) ? 0 : Convert.ToDouble(DRowTablaPrima[3]);
                if (!DRowTablaPrima[4].Equals(DBNull.Value))
                    tabla.NoReinst = double.IsNaN(Convert.ToDouble(DRowTablaPrima[4])) ? 0 : Convert.ToDouble(DRowTablaPrima[4]);
                TablaPrimas.Add(tabla);
            }
            return TablaPrimas;
        }
        public Curvas RecuperaCurvas(RAMO ramo, XLViewModel xlViewModel)
        {
            // Each returned row is one point: column 0 becomes X, and column 1 becomes Y with NaN
            // mapped to 0.
            double[,] curvaPerdidaB = _utils.curvaPerdidaBrutaPML(ramo.ToString(), xlViewModel.Config.NumeroSimulaciones, xlViewModel.Config.Semilla);
            double[,] curvaPerdidaN = _utils.curvaPerdidaNetaPML(ramo.ToString(), xlViewModel.Config.NumeroSimulaciones, xlViewModel.Config.Semilla);
            var curvas = new List<Curva>();
            for (int i = 0; i < curvaPerdidaB.GetLength(0); i++)
            {
                curvas.Add(
                new Curva()
                {
                    X = curvaPerdidaB[i, 0],
                    Y = double.IsNaN(curvaPerdidaB[i, 1]) ? 0 : curvaPerdidaB[i, 1]
                });
            }
            var curvasN = new List<Curva>();
            for (int i = 0; i < curvaPerdidaN.GetLength(0); i++)
            {
                curvasN.Add(
                new Curva()
                {
                    X = curvaPerdidaN[i, 0],
                    Y = double.IsNaN(curvaPerdidaN[i, 1]) ? 0 : curvaPerdidaN[i, 1]
                });
            }
            List<Curva> curvas3 = null;
            // Acumulada stays null unless the caller asked for the annual aggregate curve.
            if (xlViewModel.PerdidaAcumuladoAnual)
                curvas3 = RecuperaCurvaAcumuladaAnual(ramo, xlViewModel);
            return new Curvas() { PerdidasBruta = curvas, PerdidasNeta = curvasN, Acumulada = curvas3 };
        }

        List<Curva> RecuperaCurvaAcumuladaAnual(RAMO ramo, XLViewModel xlViewModel)
        {
            double[,] curvaPerdidaB = _utils.curvaPerdidaAcumuladaAnualPML(ramo.ToString(), xlViewModel.Config.NumeroSimulaciones, xlViewModel.Config.Semilla);
            var curvas = new List<Curva>();
            for (int i = 0; i < curvaPerdidaB.GetLength(0); i++)
            {
                curvas.Add(
                new Curva()
                {
                    X = curvaPerdidaB[i, 0],
                    Y = double.IsNaN(curvaPerdidaB[i, 1]) ? 0 : curvaPerdidaB[i, 1]
                });
            }
            return curvas;
        }

        public bool Simulacion(RAMO ramo, XLViewModel xlViewModel, string pathOut)
        {
            try
            {
                _utils.Simulacion(ramo.ToString(), pathOut, xlViewModel.Config.NumeroSimulaciones, xlViewModel.Config.Semilla);
                return true;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(Simulacion));
                return false;
            }
        }

        public bool CargaCapas(RAMO ramo, List<LayerViewModel> capas)
        {
            try
            {
                // An empty list changes no layer and still returns true.
                if (capas.Count != 0)
                {
                    var isfirst = true;
                    foreach (var capa in capas)
                    {
                        // The first requested layer overwrites the existing layer 1 and every
                        // later one is appended; three layers mean one update and two appends.
                        if (isfirst)
                        {
                            var currCapa = _utils.getCapa(ramo.ToString(), 1);
                            currCapa.Coaseguro = capa.Coaseguro;
                            currCapa.Limite = capa.LimiteMaximo;
                            currCapa.Retencion = capa.Retencion;
                            _utils.ActualizaCapa(ramo.ToString(), 1, currCapa);
                            isfirst = false;
                        }
                        else
                        {
                            _utils.AgregaCapa(ramo.ToString(), new WELTEZO.Seguro.Capa()
                            {
                                Coaseguro = capa.Coaseguro,
                                Limite = capa.LimiteMaximo,
                                Retencion = capa.Retencion
                            });
                        }
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(CargaCapas));
                return false;
            }
        }
        public XL AgregaCapa(RAMO ramo)
        {
            try
            {
                if (!isValidConfiguration(ramo)) return null;
                // Appends a layer with every value set to zero and returns what ObtieneXLobj gives
                // after that change.
                _utils.AgregaCapa(ramo.ToString(), new WELTEZO.Seguro.Capa()
                {
                    Coaseguro = 0,
                    Deducible = 0,
                    Limite = 0,
                    Prima = 0,
                    Retencion = 0
                });
                return _utils.ObtieneXLobj(ramo.ToString());
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(AgregaCapa));
                return null;
            }
        }

        public bool LimpiaCapas(RAMO ramo)
        {
            try
            {
                if (!isValidConfiguration(ramo)) return false;
                var capa = _utils.getCapa(ramo.ToString(), 1);
                var nCapas = _utils.NumCapas(ramo.ToString());
                // Layers are deleted from the highest index down; with nCapas = 3 it removes 3,
                // then 2, then 1.
                for (int i = 0; i < (nCapas); i++)
                {
                    _utils.EliminaCapa(ramo.ToString(), nCapas - i);
                }
                return true;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(LimpiaCapas));
                return false;
            }
        }

        private bool isValidConfiguration(RAMO ramo)
        {
            // The load flag is checked first, so _modelosValidos is only read after a load has
            // filled it; AMBOS and NA are always rejected.
            if (!isLoadedProject) return false;
            if (ramo == RAMO.AMBOS || ramo == RAMO.NA) return false;
            if (!_modelosValidos.Contains(ramo.ToString())) return false;
            return true;
        }
    }
}
