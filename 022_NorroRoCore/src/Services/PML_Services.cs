/*
 * Computes a PML result (total, retained and grow values) for one evaluation from results files in
 * a temporary store folder. The folder is found from the evaluation id, and a loader is chosen by
 * branch and configuration. The loader returns a DataTable, and the result comes from the last row
 * of that table. A missing file, an empty load or any exception becomes a failed ResultPML with a
 * localized message.
 */
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Common.ViewsModels;
using NorroRo.Config;
using NorroRo.Config.Configs;
using NorroRo.Locale;
using System;
using System.Data;
using System.IO;

namespace NorroRo.Core.Services
{
    public class PML_Services
    {

        private readonly IConfiguration configuration;
        private readonly ILogger _logger;

        /// <summary>
        /// CORE_RH_Configuration decides which .resrh loader runs for the HIDRO branch.
        /// </summary>
        private readonly CORE_EVALUACION CORE_Configuration;
        private readonly CORE_EVALUACION CORE_RH_Configuration;

        public PML_Services(ILogger _logger, IConfiguration configuration, CORE_EVALUACION CORE_Configuration, CORE_EVALUACION CORE_RH_Configuration)
        {
            this.configuration = configuration;
            this.CORE_Configuration = CORE_Configuration;
            this.CORE_RH_Configuration = CORE_RH_Configuration;
            this._logger = _logger;
        }

        public ResultPML CalculaPML(PMLRequest request)
        {
            // The store folder name is the MD5 hash of the evaluation id's string form, so each
            // evaluation maps to a fixed folder under TMP_SISTEMA/Store.
            string fileName = HashHelper.CreateMD5(request.EvaluacionId.ToString());
            string path = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value!, "Store", fileName);

            // This returns early only when neither results file exists; if either one is present,
            // the branch logic below runs.
            if (!File.Exists(Path.Combine(path, "Resultados.resSisR")) && !File.Exists(Path.Combine(path, "ProyectoResultado.resrh")))
                return new ResultPML() { ExitoResult = false, Mensaje = CultureHelper.GetValue("PML_Archivos_Inexistentes") };

            DataTable? resultado = null;

            double total = 0;
            double retenida = 0;
            double grow = 0;

            try
            {
                // The last element is the requested period. For example, Periodo 250 makes the
                // array end in 250, and the .resrh loaders receive only that value, as 250.0.
                float[] Periodos = { 0, 50, 100, 200, 500, 1000, 1500, 2000, 2500, request.Periodo };

                // When both files exist, the .resSisR load runs second and replaces the table read
                // from .resrh.
                if (request.Ramo == RAMO.HIDRO)
                {
                    // Manejo de archivos .resrh con LoadResultsProjectsRH o LoadResultsProject_RH
                    if (File.Exists(Path.Combine(path, "ProyectoResultado.resrh")))
                    {
                        // The RH loader is used when the RH configuration is RCORE or regulatory
                        // files are enabled; otherwise the _RH variant is used.
                        if (CORE_RH_Configuration == CORE_EVALUACION.RCORE || ConfigManager.GetConfig().ARCHIVOS_REGULATORIOS)
                        {
                            LoadResultsProjectsRH.clLoadResultsProjectRH LoadResultsProject = new LoadResultsProjectsRH.clLoadResultsProjectRH();
                            resultado = LoadResultsProject.cargarProyecto(Path.Combine(path, "ProyectoResultado.resrh"), Convert.ToDouble(Periodos[Periodos.Length - 1]));
                        }
                        else
                        {
                            LoadResultsProject_RH.clLoadResultsProjectRH LoadResultsProject = new LoadResultsProject_RH.clLoadResultsProjectRH();
                            resultado = LoadResultsProject.cargarProyecto(Path.Combine(path, "ProyectoResultado.resrh"), Convert.ToDouble(Periodos[Periodos.Length - 1]));
                        }
                    }

                    // Manejo de archivos .resSisR con LoadResultsProject_RP
                    if (File.Exists(Path.Combine(path, "Resultados.resSisR")))
                    {
                        LoadResultsProject_RP.clLoadResultsProject LoadResultsProject = new LoadResultsProject_RP.clLoadResultsProject();
                        resultado = LoadResultsProject.cargarProyecto(path, Path.Combine(path, "Resultados.resSisR"), request.Ramo.ToString(), Periodos);
                    }
                }

                // SISMO reads only Resultados.resSisR, so a folder holding only the .resrh file
                // leaves resultado null.
                if (request.Ramo == RAMO.SISMO)
                {
                    if (File.Exists(Path.Combine(path, "Resultados.resSisR")))
                    {
                        // Types are compared by name, so the Peru loader runs only when the active
                        // config's class name equals Config_Peru's. That loader gets the literal
                        // "TMP_SISMO" instead of the branch name.
                        if (typeof(Config_Peru).Name == ConfigManager.GetConfig().GetType().Name)
                        {
                            LoadResultsProject.clLoadResultsProject cargador = new LoadResultsProject.clLoadResultsProject();
                            resultado = cargador.cargarProyecto(path, Path.Combine(path, "Resultados.resSisR"), "TMP_SISMO", Periodos);
                        }
                        else
                        {
                            LoadResultsProject_RP.clLoadResultsProject LoadResultsProject = new LoadResultsProject_RP.clLoadResultsProject();
                            resultado = LoadResultsProject.cargarProyecto(path, Path.Combine(path, "Resultados.resSisR"), request.Ramo.ToString(), Periodos);
                        }
                    }
                }

                // The table is null when Ramo is neither HIDRO nor SISMO, or when the file that
                // branch needs is absent.
                if (resultado == null)
                {
                    ResultPML result = new ResultPML();
                    result.ExitoResult = false;
                    result.Mensaje = CultureHelper.GetValue("PML_NO_EXISTE_PROYECTO");
                    return result;
                }

                // Valores de la última fila
                total = Convert.ToDouble(resultado.Rows[resultado.Rows.Count - 1][1].ToString());
                // Columns 1, 2 and 3 of the last row hold total, retained and grow. If the table
                // has no rows, the index is -1 and this throws, so the catch returns
                // PML_ERROR_CALCULO.
                retenida = Convert.ToDouble(resultado.Rows[resultado.Rows.Count - 1][2].ToString());
                grow = Convert.ToDouble(resultado.Rows[resultado.Rows.Count - 1][3].ToString());

                resultado = null;

                return new ResultPML()
                {
                    Total = total,
                    Retenida = retenida,
                    Grow = grow,
                    ExitoResult = true
                };
            }
            catch (Exception ex)
            {
                // The exception is logged here, and the caller sees only the localized message.
                _logger.LogError(ex, "CalculaPML");
                return new ResultPML() { ExitoResult = false, Mensaje = CultureHelper.GetValue("PML_ERROR_CALCULO") };
            }
        }
    }
}
