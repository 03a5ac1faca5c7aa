using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Text;
using R.ClasesVarias;
using R.ResEvaluacion;
using Sistema_R_Core.Common;
using WELTEZO.FileTypes;

namespace Sistema_R_Core
{
    /// <summary>
    /// The rest of SistemaR_Core: the hazard models of a run and the grouping-zone shapefiles.
    /// </summary>
    partial class SistemaR_Core
    {
        /// <summary>
        /// Loads the hazard models from the system folder of the run and keeps those that the
        /// licence authorises in perilsAvailable, by model name.
        /// </summary>
        private static void initHazard()
        {
            WriteLog("Loading hazard models...");
            LecturaTipoModelo.ServerMode = true;
            LecturaTipoModelo.systemFolder = _analysis.SystemPath;

            perilsAvailable = seg.ModelosAutorizadosHashtable;
            WriteLog($"Models Loaded: {perilsAvailable.Count}");
        }

        /// <summary>
        /// Sets up a run on the hazard files of one scenario, unpacked in dir, for the given perils.
        /// </summary>
        private static void initHazardScenario(string perils, string dir)
        {
            WriteLog("Loading scenario...");
            LecturaTipoModelo.ServerMode = true;
            LecturaTipoModelo.systemFolder = _analysis.SystemPath;
            LecturaTipoModelo.ScenarioPath = dir;
            LecturaTipoModelo.Peril = perils;
        }

        /// <summary>
        /// Writes, for each grouping-zone shapefile of the settings that belongs to the model of
        /// these results, a copy with the values and premiums of the buildings in each zone.
        /// </summary>
        private static void EscribeShapefilesOrg(CResEvaluacion resultados)
        {
            EscribeShapefilesZAGR(resultados, "ProcAut_AG");
        }

        /// <summary>
        /// Same as EscribeShapefilesOrg, for the results of one scenario.
        /// </summary>
        private static void EscribeShapefilesEscenario(CResEvaluacion resultados)
        {
            EscribeShapefilesZAGR(resultados, "Escenario_AG");
        }

        /// <summary>
        /// Writes &lt;ResultsPath&gt;/&lt;prefijo&gt;_&lt;model name&gt;_&lt;country name&gt;.shp for each entry of
        /// the shapefiles setting whose peril is the model of the results. The zone of each polygon
        /// is read from the same attribute the country model groups its buildings by.
        /// </summary>
        private static void EscribeShapefilesZAGR(CResEvaluacion resultados, string prefijo)
        {
            if (_analysis.shapefiles == null)
                return;

            string modelo = resultados.ModeloAsociado;
            string nombreCampo = (modelo == "SISMO" || modelo == "VOLCAN") ? "ZONA_SISMO" : "ZonaHidro";

            foreach (shpZAGR shp in _analysis.shapefiles)
            {
                if (!string.Equals(shp.peril, modelo, StringComparison.OrdinalIgnoreCase))
                    continue;

                var original = new Shape();
                if (!original.OpenRead(Path.GetFullPath(shp.shapefile)))
                {
                    ErrorLog($"The shapefile {shp.shapefile} could not be opened");
                    continue;
                }

                string pais = countriesAvailable != null && countriesAvailable.ContainsKey(shp.countryCode)
                    ? ((Ipais)countriesAvailable[shp.countryCode]).Nombre
                    : shp.countryCode.ToString();
                string destino = Path.Combine(_analysis.ResultsPath, $"{prefijo}_{Resources.ResourceManager.GetString(modelo, CultureInfo.CurrentCulture)}_{pais}");
                var campos = new ArrayList { "VALASEG", "VALRET", "PR_T", "PR_R", "PR_H" };

                WriteLog($"Writing shapefile {destino}");
                foreach (object error in AcumulaEnPoligono(campos, destino, original, nombreCampo, modelo, resultados, Encoding.Default))
                    ErrorLog(error.ToString());

                original.Close();
            }
        }
    }
}
