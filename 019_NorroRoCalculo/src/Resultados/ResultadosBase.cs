/*
 * Locates the output files of an evaluation run inside DirResultados and reads headline figures
 * out of them. The files are a results workbook read through OLE DB, grouping and technique
 * shapefiles read with DotSpatial, a reserve XML and an error text file. The ValidaArchivos
 * methods only probe file names and return an ArchivosResultados of paths, and the reading methods
 * then consume those paths. FechaFinalizacion is shared state that both the probing and the
 * workbook reading overwrite. DirResultados must be set before any probe, and DeleteBinariesRCore
 * must run after reading, because it removes the .xml and .log files the probes look for. Many
 * members only throw here and take effect in derived classes.
 */
using Microsoft.Extensions.Logging;
using NorroRo.Config;
using NorroRo.Config.Configs;
using NorroRo.Common;
using NorroRo.Common.Resultados;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Xml;
using DotSpatial.Data;

namespace NorroRo.Calculo.Resultados
{
    /// <summary>
    /// Base for the result readers. Its concrete helpers work only with DirResultados, the logger,
    /// ConfigManager and the paths passed in, so derived classes can reuse them. Every virtual that
    /// throws "No implementado" must be overridden before a caller may use it.
    /// </summary>
    public abstract class ResultadosBase
    {
        #region ATRIBUTOS
        /// <summary>
        /// Receives errors from ResultadosZonasAgrupacion, ZonasToGeoJSON, ResultadosTecnicos and
        /// DeleteBinariesRCore, and is handed on to ShapeToGeoJson. The constructor does no null
        /// check, so a null logger fails only when one of those error paths runs.
        /// </summary>
        protected readonly Microsoft.Extensions.Logging.ILogger logger;
        #endregion

        #region PROPIEDADES
        /// <summary>
        /// Stays DateTime.MinValue until a results file is found. After that it holds the creation
        /// time of the last workbook or CSV that a probe or ReadExcelResultados touched, so the
        /// most recent call decides its value.
        /// </summary>
        public DateTime FechaFinalizacion { get; set; }
        public string path_tmp_sistema { get; set; }
        /// <summary>
        /// Root folder for every probe and delete. Path.Combine and Directory.GetFiles throw on a
        /// null value, so it must be assigned before any ValidaArchivos call or
        /// DeleteBinariesRCore.
        /// </summary>
        public string DirResultados { get; set; }

        protected string Path_Resutados { get; set; }
        protected string Path_Tecnicas { get; set; }
        protected string Path_PML { get; set; }
        #endregion

        #region CONSTRUCTOR
        /// <summary>
        /// Sets only the logger and the MinValue date. The directory properties start null and must
        /// be assigned by the caller.
        /// </summary>
        public ResultadosBase(Microsoft.Extensions.Logging.ILogger logger)
        {
            this.logger = logger;
            FechaFinalizacion = DateTime.MinValue;
        }

        /// <summary>
        /// Maps a state name to its display spelling using ordinal, case-sensitive Contains tests.
        /// The first test that matches wins, and a null Estado throws. Each returned spelling fails
        /// every test, so a second call returns it unchanged.
        /// </summary>
        public string Corrige_Estado(string Estado)
        {
            // Checked first, so any text containing this phrase becomes "CDMX" before the other
            // patterns are tried.
            if (Estado.Contains("Distrito Federal"))
            {
                return "CDMX";
            }
            else if (Estado.Contains("M?xico") || Estado.Contains("M??xico"))
            {
                // Each pair of tests accepts the name with either one or two '?' characters at the
                // accented letter and returns the accented form. For example, "Estado de M?xico"
                // returns "México".
                return "México";
            }
            else if (Estado.Contains("Michoac?n") || Estado.Contains("Michoac??n"))
            {
                return "Michoacán";
            }
            else if (Estado.Contains("Quer?taro") || Estado.Contains("Quer??taro"))
            {
                return "Querétaro";
            }
            else if (Estado.Contains("Potos?") || Estado.Contains("Potos??"))
            {
                return "San Luis Potosí";
            }
            else if (Estado.Contains("Le?n") || Estado.Contains("Le??n"))
            {
                return "Nuevo León";
            }
            else if (Estado.Contains("Yucat?n") || Estado.Contains("Yucat??n"))
            {
                return "Yucatán";
            }
            else
            {
                // Anything unmatched, including an already corrected name, passes through as
                // given.
                return Estado;
            }
        }

        /// <summary>
        /// Expands a shortened zone name by substring match, checked in the order shown. Each full
        /// name still contains its own key, so "Alfa 1 Golfo de México" maps to itself and the
        /// method can be applied repeatedly.
        /// </summary>
        public string Corrige_Alfa(string Zona)
        {
            if (Zona.Contains("Alfa 1 Int"))
            {
                return "Alfa 1 Interior de la República";
            }
            else if (Zona.Contains("Alfa 1 Golfo"))
            {
                return "Alfa 1 Golfo de México";
            }
            else if (Zona.Contains("Alfa 1 Pac"))
            {
                return "Alfa 1 Pacífico Sur";
            }
            else if (Zona.Contains("Alfa 1 Pen"))
            {
                return "Alfa 1 Peninsula de Yucatán";
            }
            else
            {
                // Other zones and null-free unmatched text are returned unchanged. A null Zona
                // throws on Contains.
                return Zona;
            }
        }

        public string QuitaMoneda(string valor)
        {
            // It removes the current culture's symbol, then "€" and "$", then trims spaces. For
            // example, "$ 1,250.50 " becomes "1,250.50", which ReadExcelResultados then parses
            // with the current culture.
            return valor.Replace(CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol, "").Replace("€", "").Replace("$", "").Trim();
        }

        /// <summary>
        /// This and the other members whose body only throws have no base behaviour. Calling them
        /// on a type that does not override them raises an Exception with the message "No
        /// implementado".
        /// </summary>
        public virtual ArchivosResultados ValidaArchivosAnalisis()
        {
            throw new Exception("No implementado");
        }

        public virtual ArchivosResultados FixFiles(RAMO ramo, string suffix = "")
        {
            throw new Exception("No implementado");
        }

        /// <summary>
        /// Probes DirResultados for the fixed-name outputs of the branches named by ramo. Each hit
        /// sets one property of a new ArchivosResultados. A call with only ramo binds here rather
        /// than to the suffix overload, because C# prefers the candidate that needs no default
        /// argument.
        /// </summary>
        public virtual ArchivosResultados ValidaArchivosResultados(RAMO ramo)
        {
            // Properties whose file is not found keep their default, so callers must check for
            // null paths. The grouping lists exist only for the branch or branches that were
            // probed.
            ArchivosResultados archivos = new ArchivosResultados();

            // These two message files are looked for whatever the value of ramo.
            if (File.Exists(Path.Combine(DirResultados, "NotificacionesXML.xml")))
                archivos.Notificaciones = Path.Combine(DirResultados, "NotificacionesXML.xml");

            if (File.Exists(Path.Combine(DirResultados, "ErroresAdvertenciasXML.xml")))
                archivos.AdvertenciasErrores = Path.Combine(DirResultados, "ErroresAdvertenciasXML.xml");

            // AMBOS runs both this block and the HIDRO block below, so one object can carry both
            // branches.
            if (ramo == RAMO.SISMO || ramo == RAMO.AMBOS)
            {

                // Created before any probe so that later .Count checks work even when no grouping
                // shapefile exists.
                archivos.AgrupacionSismo = new List<string>();

                // Candidates for one property are tested in sequence, and each hit overwrites the
                // previous one, so the last existing file wins. If both the _AMBOS and _EARTHQUAKE
                // XML files exist, ResultadosSismoXML ends up pointing at _EARTHQUAKE.
                if (File.Exists(Path.Combine(DirResultados, "ResultadosXML_AMBOS.xml")))
                    archivos.ResultadosSismoXML = Path.Combine(DirResultados, "ResultadosXML_AMBOS.xml");

                if (File.Exists(Path.Combine(DirResultados, "ResultadosXML_TMP_SISMO.xml")))
                    archivos.ResultadosSismoXML = Path.Combine(DirResultados, "ResultadosXML_TMP_SISMO.xml");

                if (File.Exists(Path.Combine(DirResultados, "ResultadosXML_TMP_HIDRO.xml")))
                    archivos.ResultadosSismoXML = Path.Combine(DirResultados, "ResultadosXML_TMP_HIDRO.xml");

                if (File.Exists(Path.Combine(DirResultados, "ResultadosXML_SISMO.xml")))
                    archivos.ResultadosSismoXML = Path.Combine(DirResultados, "ResultadosXML_SISMO.xml");

                if (File.Exists(Path.Combine(DirResultados, "ResultadosXML_EARTHQUAKE.xml")))
                    archivos.ResultadosSismoXML = Path.Combine(DirResultados, "ResultadosXML_EARTHQUAKE.xml");

                // The same last-match rule applies to the workbook. "Resultados
                // Generales_SISMO.xlsx" is tested last, so when it exists it beats every "General
                // Results_*" and "_AMBOS" variant.
                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_AMBOS.xlsx")))
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "Resultados Generales_AMBOS.xlsx");

                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_TMP_SISMO.xlsx")))
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "Resultados Generales_TMP_SISMO.xlsx");

                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_TMP_HIDRO.xlsx")))
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "Resultados Generales_TMP_HIDRO.xlsx");

                if (File.Exists(Path.Combine(DirResultados, "General Results_AMBOS.xlsx")))
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "General Results_AMBOS.xlsx");

                if (File.Exists(Path.Combine(DirResultados, "General Results_TMP_SISMO.xlsx")))
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "General Results_TMP_SISMO.xlsx");

                if (File.Exists(Path.Combine(DirResultados, "General Results_TMP_HIDRO.xlsx")))
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "General Results_TMP_HIDRO.xlsx");

                if (File.Exists(Path.Combine(DirResultados, "General Results_EARTHQUAKE.xlsx")))
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "General Results_EARTHQUAKE.xlsx");

                // The .xls name is tested before the .xlsx name, so when both exist the .xlsx path
                // is kept.
                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_SISMO.xls")))
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "Resultados Generales_SISMO.xls");

                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_SISMO.xlsx")))
                    archivos.ResultadosSismo = Path.Combine(DirResultados, "Resultados Generales_SISMO.xlsx");

                // The technique shapefile follows the same override order, ending with
                // _EARTHQUAKE.
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AMBOS.shp")))
                    archivos.TecnicasSismo = Path.Combine(DirResultados, "ProcAut_AMBOS.shp");

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_TMP_SISMO.shp")))
                    archivos.TecnicasSismo = Path.Combine(DirResultados, "ProcAut_TMP_SISMO.shp");

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_TMP_HIDRO.shp")))
                    archivos.TecnicasSismo = Path.Combine(DirResultados, "ProcAut_TMP_HIDRO.shp");

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_SISMO.shp")))
                    archivos.TecnicasSismo = Path.Combine(DirResultados, "ProcAut_SISMO.shp");

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_EARTHQUAKE.shp")))
                    archivos.TecnicasSismo = Path.Combine(DirResultados, "ProcAut_EARTHQUAKE.shp");

                // The evaluation data XML is stored as PMLSismo and also follows last-match order.
                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_AMBOS.xml")))
                    archivos.PMLSismo = Path.Combine(DirResultados, "DatosEvaluacion_AMBOS.xml");

                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_TMP_SISMO.xml")))
                    archivos.PMLSismo = Path.Combine(DirResultados, "DatosEvaluacion_TMP_SISMO.xml");

                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_TMP_HIDRO.xml")))
                    archivos.PMLSismo = Path.Combine(DirResultados, "DatosEvaluacion_TMP_HIDRO.xml");

                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_SISMO.xml")))
                    archivos.PMLSismo = Path.Combine(DirResultados, "DatosEvaluacion_SISMO.xml");

                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_EARTHQUAKE.xml")))
                    archivos.PMLSismo = Path.Combine(DirResultados, "DatosEvaluacion_EARTHQUAKE.xml");

                // Unlike the single-path properties, grouping shapefiles accumulate. Every
                // existing candidate is added in the order tested, and ResultadosZonasAgrupacion
                // and ZonasToGeoJSON later read all of them.
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_AMBOS_Peru.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, "ProcAut_AG_AMBOS_Peru.shp"));

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_TMP_SISMO_Peru.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, "ProcAut_AG_TMP_SISMO_Peru.shp"));

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_TMP_HIDRO_Peru.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, "ProcAut_AG_TMP_HIDRO_Peru.shp"));

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AGSISMO_Mexico.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, "ProcAut_AGSISMO_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AGEARTHQUAKE_Mexico.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, "ProcAut_AGEARTHQUAKE_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_SISMO_Mexico.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, "ProcAut_AG_SISMO_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_EARTHQUAKE_Mexico.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, "ProcAut_AG_EARTHQUAKE_Mexico.shp"));

                // The reserve XML is later read by RecuperaReserva.
                if (File.Exists(Path.Combine(DirResultados, "Premiums_Reserve_S.xml")))
                    archivos.ReservaSismo = Path.Combine(DirResultados, "Premiums_Reserve_S.xml");

                // File.Exists returns false for a null path, so when no workbook was found
                // FechaFinalizacion keeps its earlier value.
                if (File.Exists(archivos.ResultadosSismo))
                    FechaFinalizacion = File.GetCreationTime(archivos.ResultadosSismo);
            }

            // The hydro probes mirror the earthquake ones, with HIDRO and HYDRO spellings and the
            // same last-match rule.
            if (ramo == RAMO.HIDRO || ramo == RAMO.AMBOS)
            {
                archivos.AgrupacionHidro = new List<string>();

                if (File.Exists(Path.Combine(DirResultados, "ResultadosXML_HIDRO.xml")))
                    archivos.ResultadosHidroXML = Path.Combine(DirResultados, "ResultadosXML_HIDRO.xml");

                if (File.Exists(Path.Combine(DirResultados, "ResultadosXML_HYDRO.xml")))
                    archivos.ResultadosHidroXML = Path.Combine(DirResultados, "ResultadosXML_HYDRO.xml");

                // Order is .xls, then .xlsx, then "General Results_Hydro.xlsx", and the last
                // existing file is kept.
                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_HIDRO.xls")))
                    archivos.ResultadosHidro = Path.Combine(DirResultados, "Resultados Generales_HIDRO.xls");

                if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_HIDRO.xlsx")))
                    archivos.ResultadosHidro = Path.Combine(DirResultados, "Resultados Generales_HIDRO.xlsx");

                if (File.Exists(Path.Combine(DirResultados, "General Results_Hydro.xlsx")))
                    archivos.ResultadosHidro = Path.Combine(DirResultados, "General Results_Hydro.xlsx");

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_HIDRO.shp")))
                    archivos.TecnicasHidro = Path.Combine(DirResultados, "ProcAut_HIDRO.shp");

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_HYDRO.shp")))
                    archivos.TecnicasHidro = Path.Combine(DirResultados, "ProcAut_HYDRO.shp");

                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_HIDRO.xml")))
                    archivos.PMLHidro = Path.Combine(DirResultados, "DatosEvaluacion_HIDRO.xml");

                if (File.Exists(Path.Combine(DirResultados, "DatosEvaluacion_HYDRO.xml")))
                    archivos.PMLHidro = Path.Combine(DirResultados, "DatosEvaluacion_HYDRO.xml");

                // All four grouping names are added if present, so a folder holding both spellings
                // yields two entries.
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AGHIDRO_Mexico.shp")))
                    archivos.AgrupacionHidro.Add(Path.Combine(DirResultados, "ProcAut_AGHIDRO_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AGHYDRO_Mexico.shp")))
                    archivos.AgrupacionHidro.Add(Path.Combine(DirResultados, "ProcAut_AGHYDRO_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_HIDRO_Mexico.shp")))
                    archivos.AgrupacionHidro.Add(Path.Combine(DirResultados, "ProcAut_AG_HIDRO_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_HYDRO_Mexico.shp")))
                    archivos.AgrupacionHidro.Add(Path.Combine(DirResultados, "ProcAut_AG_HYDRO_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, "Premiums_Reserve_H.xml")))
                    archivos.ReservaHidro = Path.Combine(DirResultados, "Premiums_Reserve_H.xml");

                // With AMBOS this runs after the earthquake block, so an existing hydro workbook's
                // creation time replaces the earthquake one.
                if (File.Exists(archivos.ResultadosHidro))
                    FechaFinalizacion = File.GetCreationTime(archivos.ResultadosHidro);
            }

            return archivos;
        }

        /// <summary>
        /// Variant for runs whose outputs carry a suffix inside the file name. It also collects
        /// .log files and the text error files, and it reads CSV results and pml_sc XML files
        /// instead of the fixed names.
        /// </summary>
        public virtual ArchivosResultados ValidaArchivosResultados(RAMO ramo, string suffix = "")
        {
            ArchivosResultados archivos = new ArchivosResultados();

            if (File.Exists(Path.Combine(DirResultados, "NotificacionesXML.xml")))
                archivos.Notificaciones = Path.Combine(DirResultados, "NotificacionesXML.xml");

            if (File.Exists(Path.Combine(DirResultados, "ErroresAdvertenciasXML.xml")))
                archivos.AdvertenciasErrores = Path.Combine(DirResultados, "ErroresAdvertenciasXML.xml");

            // Directory.GetFiles throws when DirResultados does not exist, so unlike the other
            // overload this one needs the folder to be present.
            archivos.LogFiles = Directory.GetFiles(DirResultados, "*.log");

            // Errors.txt replaces the XML path if present, and PortfolioErrors.txt replaces both,
            // because it is tested last.
            if (File.Exists(Path.Combine(DirResultados, "Errors.txt")))
                archivos.AdvertenciasErrores = Path.Combine(DirResultados, "Errors.txt");

            if (File.Exists(Path.Combine(DirResultados, "PortfolioErrors.txt")))
                archivos.AdvertenciasErrores = Path.Combine(DirResultados, "PortfolioErrors.txt");

            if (ramo == RAMO.SISMO || ramo == RAMO.AMBOS)
            {

                archivos.AgrupacionSismo = new List<string>();

                // The suffix is spliced in literally. With suffix "A", the probes look for
                // "Resultados Generales_A_SISMO.xlsx", "pml_scA_SISMO.xml",
                // "GeneralResultsA_SISMO.csv" and "ProcAutA_SISMO.shp".
                if (File.Exists(Path.Combine(DirResultados, $"Resultados Generales_{suffix}_SISMO.xls")))
                    archivos.ResultadosSismo = Path.Combine(DirResultados, $"Resultados Generales_{suffix}_SISMO.xls");

                if (File.Exists(Path.Combine(DirResultados, $"Resultados Generales_{suffix}_SISMO.xlsx")))
                    archivos.ResultadosSismo = Path.Combine(DirResultados, $"Resultados Generales_{suffix}_SISMO.xlsx");

                if (File.Exists(Path.Combine(DirResultados, $"pml_sc{suffix}_EARTHQUAKE.xml")))
                    archivos.PMLSismo = Path.Combine(DirResultados, $"pml_sc{suffix}_EARTHQUAKE.xml");

                if (File.Exists(Path.Combine(DirResultados, $"pml_sc{suffix}_SISMO.xml")))
                    archivos.PMLSismo = Path.Combine(DirResultados, $"pml_sc{suffix}_SISMO.xml");

                // The CSV names are tested after the workbooks, so an existing CSV replaces any
                // workbook path in ResultadosSismo. The _EARTHQUAKE CSV, tested last, wins
                // overall.
                if (File.Exists(Path.Combine(DirResultados, $"GeneralResults{suffix}_SISMO.csv")))
                    archivos.ResultadosSismo = Path.Combine(DirResultados, $"GeneralResults{suffix}_SISMO.csv");

                if (File.Exists(Path.Combine(DirResultados, $"GeneralResults{suffix}_EARTHQUAKE.csv")))
                    archivos.ResultadosSismo = Path.Combine(DirResultados, $"GeneralResults{suffix}_EARTHQUAKE.csv");

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_SISMO.shp")))
                    archivos.TecnicasSismo = Path.Combine(DirResultados, $"ProcAut{suffix}_SISMO.shp");

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_EARTHQUAKE.shp")))
                    archivos.TecnicasSismo = Path.Combine(DirResultados, $"ProcAut{suffix}_EARTHQUAKE.shp");

                // Eight grouping variants are probed, covering two naming styles, two spellings
                // and two region names, and every one that exists is appended.
                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_AG_SISMO_Mexico.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, $"ProcAut{suffix}_AG_SISMO_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_AGSISMO_Mexico.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, $"ProcAut{suffix}_AGSISMO_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_AG_EARTHQUAKE_Mexico.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, $"ProcAut{suffix}_AG_EARTHQUAKE_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_AGEARTHQUAKE_Mexico.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, $"ProcAut{suffix}_AGEARTHQUAKE_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_AG_SISMO_Guatemala.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, $"ProcAut{suffix}_AG_SISMO_Guatemala.shp"));

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_AG_EARTHQUAKE_Guatemala.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, $"ProcAut{suffix}_AG_EARTHQUAKE_Guatemala.shp"));

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_AGSISMO_Guatemala.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, $"ProcAut{suffix}_AGSISMO_Guatemala.shp"));

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_AGEARTHQUAKE_Guatemala.shp")))
                    archivos.AgrupacionSismo.Add(Path.Combine(DirResultados, $"ProcAut{suffix}_AGEARTHQUAKE_Guatemala.shp"));

                // This reserve file follows the suffix naming pattern of the other probes in this
                // overload.
                if (File.Exists(Path.Combine(DirResultados, $"Premiums{suffix}_Reserve_S.xml")))
                    archivos.ReservaSismo = Path.Combine(DirResultados, $"Premiums{suffix}_Reserve_S.xml");

                // The date comes from whichever results file won, whether workbook or CSV.
                if (File.Exists(archivos.ResultadosSismo))
                    FechaFinalizacion = File.GetCreationTime(archivos.ResultadosSismo);
            }

            // Hydro side of the suffix probes. CSV names again override workbook names, and HYDRO,
            // tested after HIDRO, wins where both exist.
            if (ramo == RAMO.HIDRO || ramo == RAMO.AMBOS)
            {
                archivos.AgrupacionHidro = new List<string>();

                if (File.Exists(Path.Combine(DirResultados, $"Resultados Generales_{suffix}_HIDRO.xls")))
                    archivos.ResultadosHidro = Path.Combine(DirResultados, $"Resultados Generales_{suffix}_HIDRO.xls");

                if (File.Exists(Path.Combine(DirResultados, $"Resultados Generales_{suffix}_HIDRO.xlsx")))
                    archivos.ResultadosHidro = Path.Combine(DirResultados, $"Resultados Generales_{suffix}_HIDRO.xlsx");

                if (File.Exists(Path.Combine(DirResultados, $"pml_sc{suffix}_HYDRO.xml")))
                    archivos.PMLHidro = Path.Combine(DirResultados, $"pml_sc{suffix}_HYDRO.xml");

                if (File.Exists(Path.Combine(DirResultados, $"pml_sc{suffix}_HIDRO.xml")))
                    archivos.PMLHidro = Path.Combine(DirResultados, $"pml_sc{suffix}_HIDRO.xml");

                if (File.Exists(Path.Combine(DirResultados, $"GeneralResults{suffix}_HIDRO.csv")))
                    archivos.ResultadosHidro = Path.Combine(DirResultados, $"GeneralResults{suffix}_HIDRO.csv");

                if (File.Exists(Path.Combine(DirResultados, $"GeneralResults{suffix}_HYDRO.csv")))
                    archivos.ResultadosHidro = Path.Combine(DirResultados, $"GeneralResults{suffix}_HYDRO.csv");

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_HIDRO.shp")))
                    archivos.TecnicasHidro = Path.Combine(DirResultados, $"ProcAut{suffix}_HIDRO.shp");

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_HYDRO.shp")))
                    archivos.TecnicasHidro = Path.Combine(DirResultados, $"ProcAut{suffix}_HYDRO.shp");

                // All four grouping spellings accumulate as they do in the earthquake block.
                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_AG_HIDRO_Mexico.shp")))
                    archivos.AgrupacionHidro.Add(Path.Combine(DirResultados, $"ProcAut{suffix}_AG_HIDRO_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_AGHIDRO_Mexico.shp")))
                    archivos.AgrupacionHidro.Add(Path.Combine(DirResultados, $"ProcAut{suffix}_AGHIDRO_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_AG_HYDRO_Mexico.shp")))
                    archivos.AgrupacionHidro.Add(Path.Combine(DirResultados, $"ProcAut{suffix}_AG_HYDRO_Mexico.shp"));

                if (File.Exists(Path.Combine(DirResultados, $"ProcAut{suffix}_AGHYDRO_Mexico.shp")))
                    archivos.AgrupacionHidro.Add(Path.Combine(DirResultados, $"ProcAut{suffix}_AGHYDRO_Mexico.shp"));


                if (File.Exists(Path.Combine(DirResultados, $"Premiums{suffix}_Reserve_H.xml")))
                    archivos.ReservaHidro = Path.Combine(DirResultados, $"Premiums{suffix}_Reserve_H.xml");

                // With AMBOS the hydro result file's date overwrites the earthquake one set above.
                if (File.Exists(archivos.ResultadosHidro))
                    FechaFinalizacion = File.GetCreationTime(archivos.ResultadosHidro);
            }

            return archivos;
        }

        /// <summary>
        /// Reads the headline figures from the general results workbook through the ACE OLE DB
        /// provider. HDR=NO makes the first row of each range data, so Rows[0][0] is the top cell
        /// of the range asked for. Every cell
        /// address depends on the layout of the sheet. The regulatory layout (isRegulatorio other
        /// than INACTIVO) sits one row higher than the standard one. For example, the version is read
        /// from C37 in the standard layout and from C36 in the regulatory one.
        /// </summary>
        protected void ReadExcelResultados(ResultadoEvaluacion resultado, string PathResultados,bool cumulo = false, ESTATUS isRegulatorio = ESTATUS.INACTIVO)
        {
            // The path is concatenated directly into the connection string. The ACE provider must
            // be installed and matched to the process bitness for the connection to open.
            string connectionString = "Provider=Microsoft.ACE.OLEDB.12.0;" + "Data Source=" + PathResultados + ";Extended Properties='Excel 12.0 Xml;HDR=NO'";
            // A path containing "Results" (ordinal, case-sensitive) selects the English sheet
            // names; every other path uses the Spanish ones. The detail sheet is read only for the
            // cutoff date.
            var worksheetName = PathResultados.Contains("Results") ? "Detailed General Results" : "Resultados Generales Completo";
            var workSheet1 = PathResultados.Contains("Results") ? "General Results" : "Resultados Generales";

            // The connection is never opened explicitly. DataAdapter.Fill opens a closed
            // connection and closes it again for each query, and the using block disposes it at
            // the end.
            using (System.Data.OleDb.OleDbConnection conn = new System.Data.OleDb.OleDbConnection(connectionString))
            {
                DataTable dt = new DataTable();
                // D6:G6 returns one row of four columns, and only the first cell, D6, is kept.
                OleDbCommand cmd = new OleDbCommand($"SELECT * FROM [{worksheetName}$D6:G6]", conn);

                using (OleDbDataAdapter da = new OleDbDataAdapter())
                {
                    da.SelectCommand = cmd;
                    da.Fill(dt);
                }

                // Dates are kept as the provider's text rendering of the cell, which can follow
                // the machine's culture.
                resultado.FechaCorte = dt.Rows[0][0].ToString();

                cmd = new OleDbCommand($"SELECT * FROM [{workSheet1}$D5:D5]", conn);
                dt = new DataTable();
                using (OleDbDataAdapter da = new OleDbDataAdapter())
                {
                    da.SelectCommand = cmd;
                    da.Fill(dt);
                }

                resultado.FechaEvaluacion = dt.Rows[0][0].ToString();

                // isRegulatorio is compared only with INACTIVO, so any other ESTATUS value selects
                // the layout one row higher.
                if (isRegulatorio == ESTATUS.INACTIVO)
                {
                    cmd = new OleDbCommand($"SELECT * FROM [{workSheet1}$C37:C37]", conn);
                }
                else
                {
                    cmd = new OleDbCommand($"SELECT * FROM [{workSheet1}$C36:C36]", conn);
                }

                dt = new DataTable();
                using (OleDbDataAdapter da = new OleDbDataAdapter())
                {
                    da.SelectCommand = cmd;
                    da.Fill(dt);
                }

                resultado.Version = dt.Rows[0][0].ToString();

                if (isRegulatorio == ESTATUS.INACTIVO)
                {
                    // A two-row range yields two DataTable rows. Rows[0] is the upper cell (D17,
                    // or D16 in the regulatory layout) and Rows[1] is the cell below it.
                    cmd = new OleDbCommand($"SELECT * FROM [{workSheet1}$D17:D18]", conn);
                }
                else
                {
                    cmd = new OleDbCommand($"SELECT * FROM [{workSheet1}$D16:D17]", conn);
                }

                dt = new DataTable();
                using (OleDbDataAdapter da = new OleDbDataAdapter())
                {
                    da.SelectCommand = cmd;
                    da.Fill(dt);
                }

                // Both values pass through QuitaMoneda and are then parsed with the current
                // culture. A blank cell or text such as "N/A" throws, and nothing in this method
                // catches it.
                resultado.Prima_Total = Convert.ToDouble(QuitaMoneda(dt.Rows[0][0].ToString()));
                resultado.PML_Total = Convert.ToDouble(QuitaMoneda(dt.Rows[1][0].ToString()));

                if (isRegulatorio == ESTATUS.INACTIVO)
                {
                    // Column F holds the retained counterparts of the column D totals read just
                    // above, at the same rows.
                    cmd = new OleDbCommand($"SELECT * FROM [{workSheet1}$F17:F18]", conn);
                }
                else
                {
                    cmd = new OleDbCommand($"SELECT * FROM [{workSheet1}$F16:F17]", conn);
                }

                dt = new DataTable();
                using (OleDbDataAdapter da = new OleDbDataAdapter())
                {
                    da.SelectCommand = cmd;
                    da.Fill(dt);
                }

                resultado.Prima_Retenida = Convert.ToDouble(QuitaMoneda(dt.Rows[0][0].ToString()));
                resultado.PML_Retenido = Convert.ToDouble(QuitaMoneda(dt.Rows[1][0].ToString()));

                if (isRegulatorio == ESTATUS.INACTIVO)
                {
                    cmd = new OleDbCommand($"SELECT * FROM [{workSheet1}$D16:D16]", conn);
                }
                else
                {
                    cmd = new OleDbCommand($"SELECT * FROM [{workSheet1}$D15:D15]", conn);
                }

                dt = new DataTable();
                using (OleDbDataAdapter da = new OleDbDataAdapter())
                {
                    da.SelectCommand = cmd;
                    da.Fill(dt);
                }

                // The insured value sits one row above the premium pair: D16 standard, D15
                // regulatory.
                resultado.ValorAsegurado = Convert.ToDouble(QuitaMoneda(dt.Rows[0][0].ToString()));

                if (isRegulatorio == ESTATUS.INACTIVO)
                {
                    cmd = new OleDbCommand($"SELECT * FROM [{workSheet1}$F16:F16]", conn);
                }
                else
                {
                    cmd = new OleDbCommand($"SELECT * FROM [{workSheet1}$F15:F15]", conn);
                }

                dt = new DataTable();
                using (OleDbDataAdapter da = new OleDbDataAdapter())
                {
                    da.SelectCommand = cmd;
                    da.Fill(dt);
                }

                resultado.ValorRetenido = Convert.ToDouble(QuitaMoneda(dt.Rows[0][0].ToString()));

                if (isRegulatorio == ESTATUS.INACTIVO)
                {
                    // The insurable value is read from D26, or D25 in the regulatory layout, well
                    // below the other figures.
                    cmd = new OleDbCommand($"SELECT * FROM [{workSheet1}$D26:D26]", conn);
                }
                else
                {
                    cmd = new OleDbCommand($"SELECT * FROM [{workSheet1}$D25:D25]", conn);
                }
                dt = new DataTable();
                using (OleDbDataAdapter da = new OleDbDataAdapter())
                {
                    da.SelectCommand = cmd;
                    da.Fill(dt);
                }

                resultado.ValorAsegurable = Convert.ToDouble(QuitaMoneda(dt.Rows[0][0].ToString()));
                // Set only after every read succeeds, so a failed read leaves FechaFinalizacion at
                // the value from the last probe.
                FechaFinalizacion = File.GetCreationTime(PathResultados);
            }
        }

        /// <summary>
        /// The cumulus, scenario and RNV probes have no base behaviour and must be supplied by
        /// derived classes.
        /// </summary>
        public virtual ArchivosResultados ValidaArchivosResultadosCumulos(RAMO ramo, string suffix = "")
        {
            throw new Exception("No implementado");
        }

        public virtual ArchivosResultados ValidaArchivosResultadosEscenario(RAMO ramo)
        {
            throw new Exception("No implementado");
        }

        public virtual ArchivosResultados ValidaArchivosRNV()
        {
            throw new Exception("No implementado");
        }

        public virtual void ResultadosTarifasTecnicas(ArchivosResultados archivos, IResultados resultados)
        {
            throw new Exception("No implementado");
        }

        /// <summary>
        /// Fills resultado.SISMO.ZonaAgrupacion from every earthquake grouping shapefile. The catch
        /// is empty, so any failure (null SISMO list, unreadable file, unparsable number) leaves
        /// resultado untouched and logs nothing.
        /// </summary>
        public virtual void ResultadosZonasAgrupacion(ArchivosResultados archivos, ref Resultado resultado)
        {
            try
            {
                //SISMO
                if (resultado.SISMO != null && archivos.AgrupacionSismo.Count > 0)
                {
                    // Rows from all grouping files are merged into this one list in file order.
                    var ZonaAgrupacion = new List<Common.Evaluacion.ZonaAgrupacion>();
                    foreach (var file in archivos.AgrupacionSismo)
                    {
                        // FillAttributes loads the attribute table so featureSet.DataTable has
                        // rows to read.
                        IFeatureSet featureSet = FeatureSet.OpenFile(file);
                        featureSet.FillAttributes();

                        /// Lee los elementos del archivo de formas.
                        DataTable tablaDatos = featureSet.DataTable;
                        Common.Evaluacion.ZonaAgrupacion itemZona = null;
                        // GroundUp is optional per file, so it is copied only when the column
                        // exists.
                        bool existColumGroundUp = tablaDatos.Columns.Contains("GroundUp");
                        for (int i = 0; i < tablaDatos.Rows.Count; i++)
                        {
                            // A row is kept when at least one of the five values is non-zero. A
                            // row of 0, 0, 0, 0, 0 is dropped, and 0, 0, 5, 0, 0 is kept. Parsing
                            // uses the current culture, and an empty cell throws, which aborts the
                            // whole method.
                            if (float.Parse(tablaDatos.Rows[i]["ASEGURABLE"].ToString()) != 0 ||
                                double.Parse(tablaDatos.Rows[i]["ASEGURADA"].ToString()) != 0 ||
                                double.Parse(tablaDatos.Rows[i]["RETENIDA"].ToString()) != 0 ||
                                double.Parse(tablaDatos.Rows[i]["PR_T"].ToString()) != 0 ||
                                double.Parse(tablaDatos.Rows[i]["PR_R"].ToString()) != 0)
                            {
                                itemZona = new Common.Evaluacion.ZonaAgrupacion();
                                // A DataRow indexer returns DBNull rather than null for missing
                                // values, and DBNull.ToString() is empty, so an empty cell still
                                // ends up as "".
                                itemZona.REGION = tablaDatos.Rows[i]["REGION"] == null ? "" : tablaDatos.Rows[i]["REGION"].ToString();
                                itemZona.ZonasAfectacion = tablaDatos.Rows[i]["AGRUPACION"] == null ? "" : tablaDatos.Rows[i]["AGRUPACION"].ToString();
                                itemZona.ASEGURABLE = tablaDatos.Rows[i]["ASEGURABLE"] == null ? "" : tablaDatos.Rows[i]["ASEGURABLE"].ToString();
                                itemZona.ASEGURADA = tablaDatos.Rows[i]["ASEGURADA"] == null ? "" : tablaDatos.Rows[i]["ASEGURADA"].ToString();
                                itemZona.RETENIDA = tablaDatos.Rows[i]["RETENIDA"] == null ? "" : tablaDatos.Rows[i]["RETENIDA"].ToString();
                                itemZona.PR_T = tablaDatos.Rows[i]["PR_T"] == null ? "" : tablaDatos.Rows[i]["PR_T"].ToString();
                                itemZona.PR_R = tablaDatos.Rows[i]["PR_R"] == null ? "" : tablaDatos.Rows[i]["PR_R"].ToString();

                                if (existColumGroundUp)
                                    itemZona.GroundUp = tablaDatos.Rows[i]["GroundUp"] == null ? "" : tablaDatos.Rows[i]["GroundUp"].ToString();

                                ZonaAgrupacion.Add(itemZona);
                            }
                        }
                    }

                    // The list is assigned only after every file has been read, so a partial read
                    // is never published.
                    resultado.SISMO.ZonaAgrupacion = ZonaAgrupacion;
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Returns the grouping rows for one branch. It returns null when ramo is AMBOS, when the
        /// branch list is empty or null, or when reading fails, so callers must handle null.
        /// </summary>
        public virtual List<Common.Evaluacion.ZonaAgrupacion> ResultadosZonasAgrupacion(ArchivosResultados archivos, RAMO ramo)
        {
            try
            {
                //SISMO
                if (ramo == RAMO.SISMO && archivos.AgrupacionSismo.Count > 0)
                {
                    // Uses the same filter and field copy as the ref overload, but returns the
                    // list instead of storing it.
                    var ZonaAgrupacion = new List<Common.Evaluacion.ZonaAgrupacion>();
                    foreach (var file in archivos.AgrupacionSismo)
                    {
                        IFeatureSet featureSet = FeatureSet.OpenFile(file);
                        featureSet.FillAttributes();

                        /// Lee los elementos del archivo de formas.
                        DataTable tablaDatos = featureSet.DataTable;
                        Common.Evaluacion.ZonaAgrupacion itemZona = null;
                        bool existColumGroundUp = tablaDatos.Columns.Contains("GroundUp");
                        for (int i = 0; i < tablaDatos.Rows.Count; i++)
                        {
                            if (float.Parse(tablaDatos.Rows[i]["ASEGURABLE"].ToString()) != 0 ||
                                double.Parse(tablaDatos.Rows[i]["ASEGURADA"].ToString()) != 0 ||
                                double.Parse(tablaDatos.Rows[i]["RETENIDA"].ToString()) != 0 ||
                                double.Parse(tablaDatos.Rows[i]["PR_T"].ToString()) != 0 ||
                                double.Parse(tablaDatos.Rows[i]["PR_R"].ToString()) != 0)
                            {
                                itemZona = new Common.Evaluacion.ZonaAgrupacion();
                                itemZona.REGION = tablaDatos.Rows[i]["REGION"] == null ? "" : tablaDatos.Rows[i]["REGION"].ToString();
                                itemZona.ZonasAfectacion = tablaDatos.Rows[i]["AGRUPACION"] == null ? "" : tablaDatos.Rows[i]["AGRUPACION"].ToString();
                                itemZona.ASEGURABLE = tablaDatos.Rows[i]["ASEGURABLE"] == null ? "" : tablaDatos.Rows[i]["ASEGURABLE"].ToString();
                                itemZona.ASEGURADA = tablaDatos.Rows[i]["ASEGURADA"] == null ? "" : tablaDatos.Rows[i]["ASEGURADA"].ToString();
                                itemZona.RETENIDA = tablaDatos.Rows[i]["RETENIDA"] == null ? "" : tablaDatos.Rows[i]["RETENIDA"].ToString();
                                itemZona.PR_T = tablaDatos.Rows[i]["PR_T"] == null ? "" : tablaDatos.Rows[i]["PR_T"].ToString();
                                itemZona.PR_R = tablaDatos.Rows[i]["PR_R"] == null ? "" : tablaDatos.Rows[i]["PR_R"].ToString();

                                if (existColumGroundUp)
                                    itemZona.GroundUp = tablaDatos.Rows[i]["GroundUp"] == null ? "" : tablaDatos.Rows[i]["GroundUp"].ToString();

                                ZonaAgrupacion.Add(itemZona);
                            }
                        }
                    }

                    return ZonaAgrupacion;
                }
                //HIDRO
                else if (ramo == RAMO.HIDRO && archivos.AgrupacionHidro.Count > 0)
                {
                    // Hydro rows use the same non-zero filter but carry CVE_ENT and ZonaHidro
                    // instead of REGION and AGRUPACION.
                    var ZonaAgrupacion = new List<Common.Evaluacion.ZonaAgrupacion>();
                    foreach (var file in archivos.AgrupacionHidro)
                    {
                        IFeatureSet featureSet = FeatureSet.OpenFile(file);
                        featureSet.FillAttributes();

                        /// Lee los elementos del archivo de formas.
                        DataTable tablaDatos = featureSet.DataTable;
                        Common.Evaluacion.ZonaAgrupacion itemZona = null;
                        bool existColumGroundUp = tablaDatos.Columns.Contains("GroundUp");
                        for (int i = 0; i < tablaDatos.Rows.Count; i++)
                        {

                            if (float.Parse(tablaDatos.Rows[i]["ASEGURABLE"].ToString()) != 0 ||
                                double.Parse(tablaDatos.Rows[i]["ASEGURADA"].ToString()) != 0 ||
                                double.Parse(tablaDatos.Rows[i]["RETENIDA"].ToString()) != 0 ||
                                double.Parse(tablaDatos.Rows[i]["PR_T"].ToString()) != 0 ||
                                double.Parse(tablaDatos.Rows[i]["PR_R"].ToString()) != 0)
                            {
                                itemZona = new Common.Evaluacion.ZonaAgrupacion();
                                // Accessing a column that the shapefile lacks throws
                                // ArgumentException, which lands in the catch and makes the method
                                // return null.
                                itemZona.CVE_ENT = tablaDatos.Rows[i]["CVE_ENT"] == null ? "" : tablaDatos.Rows[i]["CVE_ENT"].ToString();
                                itemZona.ZonaHidro = tablaDatos.Rows[i]["ZonaHidro"] == null ? "" : tablaDatos.Rows[i]["ZonaHidro"].ToString();
                                itemZona.ASEGURABLE = tablaDatos.Rows[i]["ASEGURABLE"] == null ? "" : tablaDatos.Rows[i]["ASEGURABLE"].ToString();
                                itemZona.ASEGURADA = tablaDatos.Rows[i]["ASEGURADA"] == null ? "" : tablaDatos.Rows[i]["ASEGURADA"].ToString();
                                itemZona.RETENIDA = tablaDatos.Rows[i]["RETENIDA"] == null ? "" : tablaDatos.Rows[i]["RETENIDA"].ToString();
                                itemZona.PR_T = tablaDatos.Rows[i]["PR_T"] == null ? "" : tablaDatos.Rows[i]["PR_T"].ToString();
                                itemZona.PR_R = tablaDatos.Rows[i]["PR_R"] == null ? "" : tablaDatos.Rows[i]["PR_R"].ToString();

                                if (existColumGroundUp)
                                    itemZona.GroundUp = tablaDatos.Rows[i]["GroundUp"] == null ? "" : tablaDatos.Rows[i]["GroundUp"].ToString();

                                ZonaAgrupacion.Add(itemZona);
                            }
                        }
                    }
                    return ZonaAgrupacion;
                }

                // Reached for AMBOS or when the chosen branch has no grouping files.
                return null;
            }
            catch (Exception ex)
            {
                // The error is logged with the method name and the caller receives null, just as
                // if nothing had been found.
                logger.LogError(ex, MethodBase.GetCurrentMethod().Name);
                return null;
            }
        }

        /// <summary>
        /// Writes one GeoJSON file per existing grouping shapefile into archivos.PathStoreResults.
        /// Earthquake files are named with S and hydro files with H, and the single Agrupacion file
        /// is converted according to ramo. Errors are logged and stop the remaining conversions.
        /// </summary>
        public virtual void ZonasToGeoJSON(ArchivosResultados archivos, RAMO ramo)
        {
            try
            {
                // One converter instance serves every file in this call.
                ShapeToGeoJson para = new ShapeToGeoJson(logger);
                //SISMO
                if (archivos.AgrupacionSismo != null && archivos.AgrupacionSismo.Count > 0)
                {
                    // The counter advances only for files that exist, so the outputs are numbered
                    // 0, 1, 2… without gaps. For example, three listed files with the middle one
                    // missing give FileGeoJSONS_0.json and FileGeoJSONS_1.json.
                    int i = 0;
                    foreach (var file in archivos.AgrupacionSismo)
                    {
                        //raw file
                        if (File.Exists(file))
                        {
                            para.GeneraGeoJSON(file, RAMO.SISMO, Path.Combine(archivos.PathStoreResults, $"FileGeoJSONS_{i++}.json"));
                        }
                    }
                }

                //HIDRO
                if (archivos.AgrupacionHidro != null && archivos.AgrupacionHidro.Count > 0)
                {
                    int i = 0;
                    foreach (var file in archivos.AgrupacionHidro)
                    {
                        //raw file
                        if (File.Exists(file))
                        {
                            para.GeneraGeoJSON(file, RAMO.HIDRO, Path.Combine(archivos.PathStoreResults, $"FileGeoJSONH_{i++}.json"));
                        }
                    }
                }

                //COMODIN
                if (!string.IsNullOrEmpty(archivos.Agrupacion) && File.Exists(archivos.Agrupacion))
                {

                    if (ramo == RAMO.SISMO)
                    {
                        // The doubled braces are escapes in the interpolated string, so the path
                        // ends in the literal text "FileGeoJSONS_{0}.json".
                        para.GeneraGeoJSON(archivos.Agrupacion, RAMO.SISMO, Path.Combine(archivos.PathStoreResults, $"FileGeoJSONS_{{0}}.json"));
                    }
                    else
                    {
                        // Any ramo other than SISMO, including AMBOS, is converted as hydro under
                        // the H name.
                        para.GeneraGeoJSON(archivos.Agrupacion, RAMO.HIDRO, Path.Combine(archivos.PathStoreResults, $"FileGeoJSONH_{{0}}.json"));
                    }
                }
            }
            catch (Exception ex)
            {
                logger.LogError(ex, MethodBase.GetCurrentMethod().Name);
            }
        }

        public virtual void ResultadosPerdidasUbicacion(ArchivosResultados archivos, IResultados resultados, RAMO ramo, ref Resultado resultado)
        {
            throw new Exception("No implementado");
        }

        public virtual void RecuperaResultadosEvaluacionEscenario(IResultados resultados)
        {
            throw new Exception("No implementado");
        }

        public virtual void Notificaciones(ArchivosResultados archivos, ref Resultado resultado)
        {
            throw new Exception("No implementado");
        }

        public virtual void Advertencias_Errores(ArchivosResultados archivos, ref Resultado resultado)
        {
            throw new Exception("No implementado");
        }

        /// <summary>
        /// Totals the technique shapefile of one branch. When the active configuration's type name
        /// is Config_Regulatorio, it writes the earned and unearned premium sums into resultado.
        /// Errors are logged and leave resultado unchanged.
        /// </summary>
        public void ResultadosTecnicos(ArchivosResultados archivos, ResultadoEvaluacion resultado, RAMO ramo)
        {
            try
            {
                double AseguradaSismo = 0;
                double RetenidaSismo = 0;
                double PRT = 0;
                double Devengado_Total = 0;
                double Devengado_Retenido = 0;
                double NoDevengado_Total = 0;
                double NoDevengado_Retenido = 0;

                // Only SISMO selects the earthquake file; HIDRO and AMBOS both read TecnicasHidro.
                string pathArchivo = ramo == RAMO.SISMO ? archivos.TecnicasSismo : archivos.TecnicasHidro;
                // With no file, the loop is skipped and, in the regulatory configuration, all four
                // figures are written as 0.
                if (!string.IsNullOrEmpty(pathArchivo))
                {
                    /// Obtiene el objeto del archivo de formas.
                    IFeatureSet featureSet = FeatureSet.OpenFile(pathArchivo);
                    featureSet.FillAttributes();

                    foreach (IFeature feature in featureSet.Features)
                    {
                        DataRow dRow = feature.DataRow;
                        AseguradaSismo += Convert.ToDouble(dRow.ItemArray[3]);
                        RetenidaSismo += Convert.ToDouble(dRow.ItemArray[4]);
                        PRT += Convert.ToDouble(dRow.ItemArray[5]);

                        // The comparison uses the type's Name, so only a configuration class named
                        // exactly Config_Regulatorio matches; a subclass with another name does
                        // not. The config is fetched again for every feature.
                        if (typeof(Config_Regulatorio).Name == ConfigManager.GetConfig().GetType().Name)
                        {
                            Devengado_Total += Convert.ToDouble(dRow.ItemArray[10]);
                            Devengado_Retenido += Convert.ToDouble(dRow.ItemArray[11]);
                            NoDevengado_Total += Convert.ToDouble(dRow.ItemArray[12]);
                            NoDevengado_Retenido += Convert.ToDouble(dRow.ItemArray[13]);
                        }

                    }
                }

                // Written only after the loop completes, so an exception mid-file leaves the
                // earlier values in resultado.
                if (typeof(Config_Regulatorio).Name == ConfigManager.GetConfig().GetType().Name)
                {
                    resultado.Devengado_Total = Devengado_Total;
                    resultado.Devengado_Retenido = Devengado_Retenido;
                    resultado.NoDevengado_Total = NoDevengado_Total;
                    resultado.NoDevengado_Retenido = NoDevengado_Retenido;
                }
            }
            catch (Exception ex)
            {
                // The exception is logged under the method name and not rethrown.
                logger.LogError(ex, MethodBase.GetCurrentMethod().Name);
            }
        }

        /// <summary>
        /// Every RecuperaResultados overload and the other recovery members here throw until a
        /// derived class overrides them.
        /// </summary>
        public virtual void RecuperaResultados(ArchivosResultados archivos, ref Resultado resultado, RAMO ramo, string suffix = "")
        {
            throw new Exception("No implementado");
        }

        public virtual void RecuperaCumulos(ArchivosResultados archivos, ref Resultado resultado, RAMO ramo, ESTATUS isRegulatorio, string suffix = "")
        {
            throw new Exception("No implementado");
        }

        public virtual void RecuperaResultados(ArchivosResultados archivos, ref Resultado resultado, RAMO ramo)
        {
            throw new Exception("No implementado");
        }

        public virtual ResultadoEvaluacion RecuperaResultados(ArchivosResultados archivos, RAMO ramo)
        {
            throw new Exception("No implementado");
        }

        public virtual void RecuperaResultados(ArchivosResultados archivos, ref Resultado resultado)
        {
            throw new Exception("No implementado");
        }

        public virtual void RecuperaAnalisis(ArchivosResultados archivos, ref Resultado resultado)
        {
            throw new Exception("No implementado");
        }

        public virtual void RecuperaResultadosRNV(ArchivosResultados archivos, ref Resultado resultado)
        {
            throw new Exception("No implementado");
        }

        public virtual void RecuperaResultadosEscenario(ArchivosResultados archivos, ref Resultado resultado)
        {
            throw new Exception("No implementado");
        }

        public virtual void RecuperaPML(ResultadoEvaluacion resultado, string PathPML)
        {
            throw new Exception("No implementado");
        }

        /// <summary>
        /// Loads every Premiums element of the reserve XML into resultado.Reservas. A missing file
        /// leaves Reservas as it was. Nothing is caught, so malformed XML or a missing required
        /// child propagates to the caller.
        /// </summary>
        public virtual void RecuperaReserva(ResultadoEvaluacion resultado, string PathReserva)
        {
            if (File.Exists(PathReserva))
            {
                XmlDocument xmlDocument = new XmlDocument();
                xmlDocument.Load(PathReserva);
                var ItemReserva = new List<Common.Evaluacion.Reserva>();
                // The "//Premiums" XPath matches at any depth, so nested Premiums elements are
                // collected as well.
                foreach (XmlNode nodo in xmlDocument.SelectNodes("//Premiums"))
                {
                    var item = new Common.Evaluacion.Reserva();
                    // Primas must exist on each node, otherwise SelectSingleNode returns null and
                    // InnerText throws. Text other than the three recognised values leaves
                    // TipoReserva at its default.
                    if (nodo.SelectSingleNode("./Primas").InnerText == "Total")
                    {
                        item.TipoReserva = Common.Evaluacion.TipoReserva.TOTAL;
                    }
                    if (nodo.SelectSingleNode("./Primas").InnerText == "Devengada")
                    {
                        item.TipoReserva = Common.Evaluacion.TipoReserva.DEVENGADA;
                    }
                    if (nodo.SelectSingleNode("./Primas").InnerText == "NoDevengada")
                    {
                        item.TipoReserva = Common.Evaluacion.TipoReserva.NODEVENGADA;
                    }

                    // Tot and Ret are required and are parsed with the current culture, so a value
                    // such as "1.5" depends on the decimal separator of the culture the process
                    // runs under.
                    item.Tot = Convert.ToDouble(nodo.SelectSingleNode("./Tot").InnerText);
                    item.Ret = Convert.ToDouble(nodo.SelectSingleNode("./Ret").InnerText);
                    // GUp and Hum are optional, and the fields keep their defaults when the
                    // element is absent.
                    if (nodo.SelectSingleNode("./GUp") != null)
                        item.GUp = Convert.ToDouble(nodo.SelectSingleNode("./GUp").InnerText);
                    if (nodo.SelectSingleNode("./Hum") != null)
                        item.Hum = Convert.ToDouble(nodo.SelectSingleNode("./Hum").InnerText);

                    ItemReserva.Add(item);
                }
                // Replaces the whole list, even with an empty one when the file has no Premiums
                // elements.
                resultado.Reservas = ItemReserva;
            }
        }

        public virtual void ReadXMLResultados(ResultadoEvaluacion resultado, string PathResultados)
        {
            throw new Exception("No implementado");
        }

        public virtual void ReadCSVResultados(ResultadoEvaluacion resultado, string PathResultados)
        {
            throw new Exception("No implementado");
        }

        public virtual void ReadResultadosRNV(ResultadoEvaluacion resultado, string PathResultados)
        {
            throw new Exception("No implementado");
        }

        public virtual void ReadZonasAgrupacionResultados(ResultadoEvaluacion resultado, string PathResultados)
        {
            throw new Exception("No implementado");
        }
        #endregion

        #region Temporales RCore
        /// <summary>
        /// Removes intermediate engine files from DirResultados, but only when DELETE_BINS is on.
        /// XML files go only when DELETE_XML is also on. The first file that cannot be deleted
        /// stops the rest of the sweep, and the error is logged.
        /// </summary>
        public void DeleteBinariesRCore()
        {
            if (!ConfigManager.GetConfig().DELETE_BINS)
                return;

            try
            {
                // This also removes the notification, error and results XML files, so it must run
                // after the probes and readers have used them.
                if (ConfigManager.GetConfig().DELETE_XML)
                {
                    foreach (string file in Directory.GetFiles(DirResultados, "*.xml"))
                    {
                        File.Delete(file);
                    }
                }

                // Each extension is swept separately in the order shown, with no recursion into
                // subfolders.
                foreach (var item in Directory.GetFiles(DirResultados, "*.bin"))
                {
                    File.Delete(item);
                }

                foreach (var item in Directory.GetFiles(DirResultados, "*.rhb"))
                {
                    File.Delete(item);
                }

                foreach (var item in Directory.GetFiles(DirResultados, "*.id"))
                {
                    File.Delete(item);
                }

                foreach (var item in Directory.GetFiles(DirResultados, "*.idx"))
                {
                    File.Delete(item);
                }

                // Log files collected by the probes into LogFiles are removed here, so any path
                // list gathered earlier goes stale.
                foreach (var item in Directory.GetFiles(DirResultados, "*.log"))
                {
                    File.Delete(item);
                }

                foreach (var item in Directory.GetFiles(DirResultados, "*.lss"))
                {
                    File.Delete(item);
                }
            }
            catch (Exception e)
            {
                // The exception is passed as a message argument, not as the exception parameter of
                // LogError.
                logger.LogError("DeleteBinariesRCore", e);
            }
        }
        #endregion

        /// <summary>
        /// Lightweight probe used when only the error outputs matter. It fills LogFiles and
        /// AdvertenciasErrores and leaves every other path null. Directory.GetFiles throws if
        /// DirResultados does not exist.
        /// </summary>
        public virtual ArchivosResultados ValidaArchivosAdvertenciasErrores()
        {
            ArchivosResultados archivos = new ArchivosResultados();
            archivos.LogFiles = Directory.GetFiles(DirResultados, "*.log");

            if (File.Exists(Path.Combine(DirResultados, "Errors.txt")))
                archivos.AdvertenciasErrores = Path.Combine(DirResultados, "Errors.txt");

            return archivos;
        }

        /// <summary>
        /// Rebuilds the error messages of resultado from PortfolioErrors.txt. Existing ERROR-level
        /// messages are dropped first, while notifications and other levels stay.
        /// </summary>
        public void Notificaciones_Advertencias_Errores(ref Resultado resultado)
        {
            if (resultado.Mensajes == null)
                resultado.Mensajes = new List<MensajePATM>();

            //Remover las adventencias y errores
            resultado.Mensajes.RemoveAll(i => i.Nivel == Common.TIPO_MENSAJE.ERROR);

            // Without this file, only the removal of ERROR messages takes effect and nothing is
            // added.
            string path = Path.Combine(DirResultados, "PortfolioErrors.txt");
            if (File.Exists(path))
            {
                // The lines are read with Encoding.Default, so accented text decodes according to
                // the platform's default encoding.
                List<string> lines = System.IO.File.ReadAllLines(path, System.Text.Encoding.Default).ToList();
                int i = 0;
                foreach (var item in lines)
                {
                    if (i >= 10)
                    {
                        resultado.Mensajes.Add(new MensajePATM()
                        {
                            Mensaje = $"El numero de errores supera la cantidad de 10. Se sugiere descargar el archivo de resultados para consultar la totalidad de errores.",
                            Nivel = Common.TIPO_MENSAJE.ERROR
                        });
                        break;
                    }

                    // Each line, including a blank one, becomes its own ERROR message tagged
                    // AMBOS.
                    resultado.Mensajes.Add(new MensajePATM() { Nivel = Common.TIPO_MENSAJE.ERROR, Mensaje = item, Ramo = RAMO.AMBOS });
                    i++;
                }

                // This counts every remaining message, so an empty file adds the "no errors"
                // notification only when no non-error messages were kept from before.
                if (resultado.Mensajes.Count == 0)
                {
                    resultado.Mensajes.Add(new MensajePATM() { Nivel = Common.TIPO_MENSAJE.NOTIFICACION, Mensaje = "No se reportan errores y/o advertencias.", Ramo = RAMO.AMBOS });
                }
            }
        }
    }
}
