/*
 * Reads the output files that R-Core leaves in the inherited results directory (DirResultados) and
 * turns them into Resultado and ResultadoEvaluacion objects, or into one database row per
 * shapefile feature through IResultados. The ValidaArchivos methods check a set of known file
 * names and return an ArchivosResultados holding the paths found. The Recupera and Read methods
 * then take those paths and parse CSV key/value files, XML summaries, PML exceedance XML and
 * DotSpatial shapefiles. Where several candidate names are checked in turn, the last one that
 * exists wins. Most readers also overwrite FechaFinalizacion with the creation time of the file
 * they read, so the last reader called sets the finish time. The shapefile methods log and swallow
 * their exceptions, while the CSV and XML readers let parse errors reach the caller.
 */
using DotSpatial.Data;
using GeoAPI.Geometries;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.Resultados;
using NorroRo.Config;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml;

namespace NorroRo.Calculo.Resultados.R_Core
{
    /// <summary>
    /// Clase que hereda de ResultadosBase y que implementa los métodos para la recuperación de los resultados de los cálculos en R-Core.
    /// </summary>
    public class ResultadosCore : ResultadosBase
    {
        /// <summary>
        /// The logger goes to the base class. No logger field is declared here, so the catch blocks
        /// below write through the inherited logger member.
        /// </summary>
        public ResultadosCore(ILogger logger) : base(logger)
        {
        }

        /// <summary>
        /// Metodo que toma el archivo de advertencias de R-Core (PortfolioErrors.txt) y nombra los archivos a analizar en los siguientes pasos
        /// </summary>
        public override ArchivosResultados ValidaArchivosAnalisis()
        {
            // Every path in a fresh ArchivosResultados stays unset unless a check below finds its
            // file.
            ArchivosResultados archivos = new ArchivosResultados();

            // When the warnings file is absent, AdvertenciasErrores keeps its default. File.Exists
            // returns false for a null or empty path, so the next statement cannot throw on that
            // default.
            if (File.Exists(Path.Combine(DirResultados, "PortfolioErrors.txt")))
            {
                archivos.AdvertenciasErrores = Path.Combine(DirResultados, "PortfolioErrors.txt");
            }
            // The finish time comes from the creation time of the warnings file, else the current time.
            FechaFinalizacion = File.Exists(archivos.AdvertenciasErrores) ? File.GetCreationTime(archivos.AdvertenciasErrores) : DateTime.Now;
            // Only AdvertenciasErrores is set here. The result and PML paths that
            // RecuperaResultados reads must be filled in elsewhere before that method is called.
            return archivos;
        }

        /// <summary>
        /// Metodo que toma el archivo PortfolioErrors.txt y el log de R-Core, luego lo pasa a las advertencias o al metodo de recuperación de resultados
        /// </summary>
        public override ArchivosResultados ValidaArchivosAdvertenciasErrores()
        {
            // Checks the same warnings file as ValidaArchivosAnalisis but also gathers the log
            // files, and it does not touch FechaFinalizacion.
            ArchivosResultados archivos = new ArchivosResultados();

            // Directory.GetFiles searches only the top level of DirResultados. It returns an empty
            // array when there are no .log files and throws if the directory does not exist.
            archivos.LogFiles = Directory.GetFiles(DirResultados, "*.log");
            if (File.Exists(Path.Combine(DirResultados, "PortfolioErrors.txt")))
            {
                archivos.AdvertenciasErrores = Path.Combine(DirResultados, "PortfolioErrors.txt");
            }

            return archivos;
        }

        /// <summary>
        /// Metodo que toma todas las advertencias/errores y lo guarda en el objeto de resultado final.
        /// </summary>
        /// <param name="archivos"></param>
        /// <param name="resultado"></param>
        public override void Notificaciones(ArchivosResultados archivos, ref Resultado resultado)
        {
            // The archivos argument is not used here. Everything is handed to the inherited
            // Notificaciones_Advertencias_Errores, which works from the resultado alone.
            Notificaciones_Advertencias_Errores(ref resultado);
        }

        /// <summary>
        /// Metodo que toma el archivo PortfolioErrors.txt y lo guarda en el objeto de resultado
        /// </summary>
        /// <param name="archivos"></param>
        /// <param name="resultado"></param>
        public override void Advertencias_Errores(ArchivosResultados archivos, ref Resultado resultado)
        {
        }

        /// <summary>
        /// Metodo que toma los archivos de resultados y evaluación y los guarda en los objetos correspondientes del objeto final
        /// </summary>
        /// <param name="archivos"></param>
        /// <param name="resultado"></param>
        public override void RecuperaResultados(ArchivosResultados archivos, ref Resultado resultado, RAMO ramo)
        {
            // This overload reads the XML summary and the Excel results. It is gated only on the
            // main results path, so a missing XML or PML file is skipped quietly by its reader
            // instead of stopping the branch.
            if (!String.IsNullOrEmpty(archivos.ResultadosSismo))
            {
                // A new ResultadoEvaluacion replaces any earlier SISMO object. The four readers
                // then fill the same instance in order, so a field set by a later reader replaces
                // what an earlier one wrote.
                resultado.SISMO = new ResultadoEvaluacion();
                ReadXMLResultados(resultado.SISMO, archivos.ResultadosSismoXML);
                ReadExcelResultados(resultado.SISMO, archivos.ResultadosSismo);
                RecuperaPML(resultado.SISMO, archivos.PMLSismo);
                RecuperaReserva(resultado.SISMO, archivos.ReservaSismo);
            }
            // The HIDRO branch is independent of the SISMO one. When both paths are set, both
            // branches run and each fills its own object.
            if (!String.IsNullOrEmpty(archivos.ResultadosHidro))
            {
                resultado.HIDRO = new ResultadoEvaluacion();
                ReadXMLResultados(resultado.HIDRO, archivos.ResultadosHidroXML);
                ReadExcelResultados(resultado.HIDRO, archivos.ResultadosHidro);
                RecuperaPML(resultado.HIDRO, archivos.PMLHidro);
                RecuperaReserva(resultado.HIDRO, archivos.ReservaHidro);
            }
        }

        /// <summary>
        /// Metodo que toma los archivos de resultados y evaluación y los guarda en los objetos correspondientes del objeto final
        /// </summary>
        /// <param name="archivos"></param>
        /// <returns></returns>
        public override ResultadoEvaluacion RecuperaResultados(ArchivosResultados archivos, RAMO ramo)
        {
            // Always returns a new, non-null object. If ramo is neither SISMO nor HIDRO, or the
            // matching results path is empty, the caller gets an object with no fields filled.
            ResultadoEvaluacion resultado = new ResultadoEvaluacion();
            if (ramo == RAMO.SISMO)
            {
                if (!String.IsNullOrEmpty(archivos.ResultadosSismo))
                {
                    // Only the branch for the requested ramo runs, so the files for the other ramo
                    // are never opened even when their paths are set.
                    ReadCSVResultados(resultado, archivos.ResultadosSismo);
                    RecuperaPML(resultado, archivos.PMLSismo);
                    RecuperaReserva(resultado, archivos.ReservaSismo);
                }
            }
            if (ramo == RAMO.HIDRO)
            {
                if (!String.IsNullOrEmpty(archivos.ResultadosHidro))
                {
                    ReadCSVResultados(resultado, archivos.ResultadosHidro);
                    RecuperaPML(resultado, archivos.PMLHidro);
                    RecuperaReserva(resultado, archivos.ReservaHidro);
                }
            }
            return resultado;
        }

        /// <summary>
        /// Metodo que toma los archivos de resultados y evaluación y los guarda en los objetos correspondientes del objeto final
        /// </summary>
        /// <param name="archivos"></param>
        /// <param name="resultado"></param>
        public override void RecuperaResultados(ArchivosResultados archivos, ref Resultado resultado, RAMO ramo, String suffix = "")
        {
            // Five candidate RNV file names are checked in this order, and each one found
            // overwrites the previous one. For example, if GeneralResults_NRV.csv and Resultados
            // Generales_NRV.csv both exist, the second is kept. The caller's archivos object is
            // changed here, so a later RecuperaResultadosRNV call made with it will see the path.
            // This method does not read the RNV file itself.
            if (File.Exists(Path.Combine(DirResultados, "GeneralResults_NRV.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "GeneralResults_NRV.csv");
            }
            if (File.Exists(Path.Combine(DirResultados, "GeneralResults_NVR.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "GeneralResults_NVR.csv");
            }
            if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_RNV.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "Resultados Generales_RNV.csv");
            }
            if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_NVR.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "Resultados Generales_NVR.csv");
            }
            if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_NRV.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "Resultados Generales_NRV.csv");
            }
            // An empty suffix stores the evaluations directly in SISMO and HIDRO. Any other suffix
            // builds them in locals and stores them in one of the suffixed slots further down.
            if (String.IsNullOrEmpty(suffix))
            {
                if (!String.IsNullOrEmpty(archivos.ResultadosSismo))
                {
                    resultado.SISMO = new ResultadoEvaluacion();
                    ReadCSVResultados(resultado.SISMO, archivos.ResultadosSismo);
                    RecuperaPML(resultado.SISMO, archivos.PMLSismo);
                    RecuperaReserva(resultado.SISMO, archivos.ReservaSismo);
                }
                if (!String.IsNullOrEmpty(archivos.ResultadosHidro))
                {
                    resultado.HIDRO = new ResultadoEvaluacion();
                    ReadCSVResultados(resultado.HIDRO, archivos.ResultadosHidro);
                    RecuperaPML(resultado.HIDRO, archivos.PMLHidro);
                    RecuperaReserva(resultado.HIDRO, archivos.ReservaHidro);
                }
            }
            else
            {
                // With a suffix, the files are parsed before the suffix is checked. A suffix other
                // than the four recognised values still reads all the files, but the object is
                // then dropped and resultado is left unchanged.
                if (!String.IsNullOrEmpty(archivos.ResultadosSismo))
                {
                    ResultadoEvaluacion sismo = new ResultadoEvaluacion();
                    ReadCSVResultados(sismo, archivos.ResultadosSismo);
                    RecuperaPML(sismo, archivos.PMLSismo);
                    RecuperaReserva(sismo, archivos.ReservaSismo);

                    // The comparison is exact and case-sensitive, so "x1" or "X1 " matches none of
                    // the four slots.
                    if (suffix == "X1")
                        resultado.X1_SISMO = sismo;
                    if (suffix == "X2")
                        resultado.X2_SISMO = sismo;
                    if (suffix == "CP")
                        resultado.CP_SISMO = sismo;
                    if (suffix == "FAC")
                        resultado.FAC_SISMO = sismo;
                }
                if (!String.IsNullOrEmpty(archivos.ResultadosHidro))
                {
                    ResultadoEvaluacion hidro = new ResultadoEvaluacion();
                    ReadCSVResultados(hidro, archivos.ResultadosHidro);
                    RecuperaPML(hidro, archivos.PMLHidro);
                    RecuperaReserva(hidro, archivos.ReservaHidro);

                    // Applies the same suffix-to-slot mapping as the SISMO block, using the HIDRO
                    // properties.
                    if (suffix == "X1")
                        resultado.X1_HIDRO = hidro;
                    if (suffix == "X2")
                        resultado.X2_HIDRO = hidro;
                    if (suffix == "CP")
                        resultado.CP_HIDRO = hidro;
                    if (suffix == "FAC")
                        resultado.FAC_HIDRO = hidro;
                }
            }
        }

        /// <summary>
        /// Metodo que toma los archivos de resultados RNV y los guarda en los objetos correspondientes del objeto final
        /// </summary>
        /// <param name="archivos"></param>
        /// <param name="resultado"></param>
        public override void RecuperaResultadosRNV(ArchivosResultados archivos, ref Resultado resultado)
        {
            // Acts only when ResultadosRNV has been set, either by ValidaArchivosRNV or by the
            // suffix overload of RecuperaResultados. Otherwise resultado.RNV keeps its previous
            // value.
            if (!String.IsNullOrEmpty(archivos.ResultadosRNV))
            {
                resultado.RNV = new ResultadoEvaluacion();
                ReadResultadosRNV(resultado.RNV, archivos.ResultadosRNV);
            }
        }

        /// <summary>
        /// Metodo que lee el archivo XML (EvaluacionPortafolioXML.xml) y recupera los datos para generar el reporte personalizado.
        /// </summary>
        /// <param name="resultado"></param>
        /// <param name="PathResultados"></param>
        public override void ReadXMLResultados(ResultadoEvaluacion resultado, String PathResultados)
        {
            // If the file does not exist, nothing is changed, including FechaFinalizacion.
            XmlDocument XMLresultados = new XmlDocument();
            if (File.Exists(PathResultados))
            {
                XMLresultados.Load(PathResultados);

                // The "//" paths match the first element with that name anywhere in the document.
                // The three dates and version, plus PML_Total and PML_Retenido, are required:
                // SelectSingleNode returns null when they are absent, and reading InnerXml then
                // throws NullReferenceException. InnerXml also includes any child markup, not just
                // text.
                resultado.FechaCorte = XMLresultados.SelectSingleNode("//Fecha_Corte").InnerXml;
                resultado.FechaEvaluacion = XMLresultados.SelectSingleNode("//Fecha_Evaluacion").InnerXml;
                resultado.Version = XMLresultados.SelectSingleNode("//Version").InnerXml;
                resultado.PML_Total = Convert.ToDouble(QuitaMoneda(XMLresultados.SelectSingleNode("//PML/PML_Total").InnerXml));
                resultado.PML_Retenido = Convert.ToDouble(QuitaMoneda(XMLresultados.SelectSingleNode("//PML/PML_Retenido").InnerXml));
                // The ground-up PML is optional; when it is absent, PML_GroundUp keeps whatever
                // value it already had.
                if (XMLresultados.SelectSingleNode("//PML/PML_GroundUp") != null)
                    resultado.PML_GroundUp = Convert.ToDouble(QuitaMoneda(XMLresultados.SelectSingleNode("//PML/PML_GroundUp").InnerXml));

                // The Primas section is optional as a whole. Once it is present, Prima_Total and
                // Prima_Retenida become required and only Prima_GroundUp may be left out.
                if (XMLresultados.SelectSingleNode("//Primas") != null)
                {
                    resultado.Prima_Total = Convert.ToDouble(QuitaMoneda(XMLresultados.SelectSingleNode("//Primas/Prima_Total").InnerXml));
                    resultado.Prima_Retenida = Convert.ToDouble(QuitaMoneda(XMLresultados.SelectSingleNode("//Primas/Prima_Retenida").InnerXml));
                    if (XMLresultados.SelectSingleNode("//Primas/Prima_GroundUp") != null)
                        resultado.Prima_GroundUp = Convert.ToDouble(QuitaMoneda(XMLresultados.SelectSingleNode("//Primas/Prima_GroundUp").InnerXml));
                }

                // The element names differ from the property names: SP_Ret fills SP_Retenido and
                // SP_GUP fills SP_GroundUp. SP_Total and SP_Ret are required as soon as the SP
                // element exists.
                if (XMLresultados.SelectSingleNode("//SP") != null)
                {
                    resultado.SP_Total = Convert.ToDouble(QuitaMoneda(XMLresultados.SelectSingleNode("//SP/SP_Total").InnerXml));
                    resultado.SP_Retenido = Convert.ToDouble(QuitaMoneda(XMLresultados.SelectSingleNode("//SP/SP_Ret").InnerXml));
                    if (XMLresultados.SelectSingleNode("//SP/SP_GUP") != null)
                        resultado.SP_GroundUp = Convert.ToDouble(QuitaMoneda(XMLresultados.SelectSingleNode("//SP/SP_GUP").InnerXml));
                }

                // The finish time is overwritten with this file's creation time, replacing
                // whatever an earlier reader set.
                FechaFinalizacion = File.GetCreationTime(PathResultados);
            }
        }

        /// <summary>
        /// Metodo que lee el archivo de resultados (RiskEngineResults.csv)  y recupera los datos para generar el reporte personalizado.
        /// </summary>
        /// <param name="resultado"></param>
        /// <param name="PathResultados"></param>
        public override void ReadCSVResultados(ResultadoEvaluacion resultado, String PathResultados)
        {
            // A missing file leaves resultado and FechaFinalizacion untouched.
            if (!File.Exists(PathResultados))
                return;

            // A list is used instead of a dictionary, so duplicate keys are kept. Every lookup
            // below takes the first occurrence of a key.
            var tupleKeyValueList = new List<KeyValuePair<string, string>>();
            string[] lines = File.ReadAllLines(PathResultados);

            foreach (var line in lines)
            {
                // Only lines that split into exactly two fields are kept, so headers or lines with
                // more columns are ignored. For example, PMLGross,"1500.5" gives the key PMLGross
                // and the value "1500.5" with quotes, while PMLGross,"1,500.5" splits into three
                // parts and is dropped.
                var parts = line.Split(','); // Split the line by comma only
                if (parts.Length == 2)
                {
                    tupleKeyValueList.Add(new KeyValuePair<string, string>(parts[0], parts[1]));
                }
            }
            // Keys must match exactly, with no trimming and no quote removal; only the value has
            // its double quotes stripped. The unconditional keys are required. For a missing key,
            // FirstOrDefault returns a default pair whose Value is null, and Replace then throws
            // NullReferenceException.
            resultado.ValorAsegurable = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "TotalInsurableValue").Value.Replace("\"", ""));
            resultado.ValorAsegurado = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "GrossSumInsured").Value.Replace("\"", ""));
            resultado.ValorRetenido = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "RetainedSumInsured").Value.Replace("\"", ""));
            resultado.PML_Total = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "PMLGross").Value.Replace("\"", ""));
            resultado.PML_Total = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "PMLGross").Value.Replace("\"", ""));
            resultado.PML_Retenido = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "PMLRetained").Value.Replace("\"", ""));
            // Optional keys are checked with Count first, so their absence leaves the property at
            // its previous value instead of throwing.
            if (tupleKeyValueList.Count(i => i.Key == "PMLGroundUp") > 0)
            {
                resultado.PML_GroundUp = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "PMLGroundUp").Value.Replace("\"", ""));
            }
            // Like the PML pair above, the gross and retained premiums are required keys; only the
            // ground-up premium below is optional.
            resultado.Prima_Total = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "GrossPremium").Value.Replace("\"", ""));
            resultado.Prima_Retenida = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "RetainedPremium").Value.Replace("\"", ""));
            if (tupleKeyValueList.Count(i => i.Key == "GroundUpPremium") > 0)
            {
                resultado.Prima_GroundUp = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "GroundUpPremium").Value.Replace("\"", ""));
            }
            // All three SP values are optional in the CSV format, unlike the XML reader, where
            // SP_Total and SP_Ret are required once their section exists.
            if (tupleKeyValueList.Count(i => i.Key == "SP_Tot") > 0)
            {
                resultado.SP_Total = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "SP_Tot").Value.Replace("\"", ""));
            }
            if (tupleKeyValueList.Count(i => i.Key == "SP_Ret") > 0)
            {
                resultado.SP_Retenido = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "SP_Ret").Value.Replace("\"", ""));
            }
            if (tupleKeyValueList.Count(i => i.Key == "SP_GUp") > 0)
            {
                resultado.SP_GroundUp = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "SP_GUp").Value.Replace("\"", ""));
            }




            // The finish time comes from this CSV's creation time. When the PML and reserve
            // readers run afterwards, they leave it as it is here.
            FechaFinalizacion = File.GetCreationTime(PathResultados);
        }

        /// <summary>
        /// Metodo que lee el archivo de resultados formato NRV.  y recupera los datos para generar el reporte personalizado.
        /// </summary>
        /// <param name="resultado"></param>
        /// <param name="PathResultados"></param>
        public override void ReadResultadosRNV(ResultadoEvaluacion resultado, String PathResultados)
        {
            // Parses the same two-column key/value layout as ReadCSVResultados, including the
            // first-match rule and the null Value failure when a required key is missing.
            if (!File.Exists(PathResultados))
                return;

            var tupleKeyValueList = new List<KeyValuePair<string, string>>();
            string[] lines = File.ReadAllLines(PathResultados);

            foreach (var line in lines)
            {
                var parts = line.Split(','); // Split the line by comma only
                if (parts.Length == 2)
                {
                    tupleKeyValueList.Add(new KeyValuePair<string, string>(parts[0], parts[1]));
                }
            }
            // This format has no TotalInsurableValue key, so ValorAsegurable and ValorAsegurado
            // both take the GrossSumInsured value.
            resultado.ValorAsegurable = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "GrossSumInsured").Value.Replace("\"", ""));
            resultado.ValorAsegurado = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "GrossSumInsured").Value.Replace("\"", ""));
            resultado.ValorRetenido = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "RetainedSumInsured").Value.Replace("\"", ""));
            resultado.PML_Total = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "PMLGross").Value.Replace("\"", ""));
            resultado.PML_Retenido = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "PMLRetained").Value.Replace("\"", ""));
            if (tupleKeyValueList.Count(i => i.Key == "PMLGroundUp") > 0)
            {
                resultado.PML_GroundUp = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "PMLGroundUp").Value.Replace("\"", ""));
            }
            resultado.Prima_Total = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "GrossPremium").Value.Replace("\"", ""));
            resultado.Prima_Retenida = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "RetainedPremium").Value.Replace("\"", ""));
            if (tupleKeyValueList.Count(i => i.Key == "GroundUpPremium") > 0)
            {
                resultado.Prima_GroundUp = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "GroundUpPremium").Value.Replace("\"", ""));
            }
            // The three earned-premium values are optional and fill the Devengado properties. Each
            // key is matched exactly as written, including the ground-up one.
            if (tupleKeyValueList.Count(i => i.Key == "GrossEarnedRiskPremium") > 0)
            {
                resultado.Devengado_Total = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "GrossEarnedRiskPremium").Value.Replace("\"", ""));
            }
            if (tupleKeyValueList.Count(i => i.Key == "RetainedEarnedRiskPremium") > 0)
            {
                resultado.Devengado_Retenido = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "RetainedEarnedRiskPremium").Value.Replace("\"", ""));
            }
            if (tupleKeyValueList.Count(i => i.Key == "GrounUpEarnedRiskPremium") > 0)
            {
                resultado.Devengado_GroundUp = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "GrounUpEarnedRiskPremium").Value.Replace("\"", ""));
            }
            // The SP values are optional, just as in the general CSV reader.
            if (tupleKeyValueList.Count(i => i.Key == "SP_Tot") > 0)
            {
                resultado.SP_Total = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "SP_Tot").Value.Replace("\"", ""));
            }
            if (tupleKeyValueList.Count(i => i.Key == "SP_Ret") > 0)
            {
                resultado.SP_Retenido = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "SP_Ret").Value.Replace("\"", ""));
            }
            if (tupleKeyValueList.Count(i => i.Key == "SP_GUp") > 0)
            {
                resultado.SP_GroundUp = Convert.ToDouble(tupleKeyValueList.FirstOrDefault(i => i.Key == "SP_GUp").Value.Replace("\"", ""));
            }




            // Reading the RNV file also moves FechaFinalizacion to that file's creation time.
            FechaFinalizacion = File.GetCreationTime(PathResultados);
        }

        /// <summary>
        /// Metodo que lee el archivo de resultados (PMLExceedance.xml)  y recupera los datos para generar el reporte personalizado.
        /// </summary>
        /// <param name="resultado"></param>
        /// <param name="PathPML"></param>
        public override void RecuperaPML(ResultadoEvaluacion resultado, String PathPML)
        {
            // If the PML file is missing, Periodos is not touched and keeps any list it already
            // had.
            if (!File.Exists(PathPML))
                return;

            XmlDocument XMLpml = new XmlDocument();
            XMLpml.Load(PathPML);
            // Any earlier Periodos list is replaced, so calling this twice on the same object
            // keeps only the periods from the second file.
            resultado.Periodos = new List<Periodo>();

            // The period count is the number of children of the PML node divided by two, because
            // the loop reads a TR and a PML child for each period. For example, 10 children give
            // periods 1 to 5, and 7 children give 3, because the division drops the remainder. If
            // both node names exist, PML_Total decides the count. If neither exists, the loop does
            // not run and Periodos stays an empty list.
            int totalPeriodos = 0;
            if (XMLpml.SelectSingleNode("//PML_Gross") != null)
                totalPeriodos = XMLpml.SelectSingleNode("//PML_Gross").ChildNodes.Count / 2;
            if (XMLpml.SelectSingleNode("//PML_Total") != null)
                totalPeriodos = XMLpml.SelectSingleNode("//PML_Total").ChildNodes.Count / 2;

            // Periods are numbered from 1 because the element names carry a 1-based suffix, such
            // as TR_T1 and PML_T1.
            for (int i = 1; i <= totalPeriodos; i++)
            {
                Periodo periodo = new Periodo();
                periodo.Numero = i;
                // Each field has two possible element names, and the second one checked wins. The
                // PML_Gross year and total override the PML_Total ones, even though PML_Total
                // decides the count. A field with neither element keeps the default value of a new
                // Periodo.
                if ((XMLpml.SelectSingleNode("//PML_Total/TR_T" + i)) != null)
                {
                    // The year is converted as an integer, so text such as "100.0" raises a
                    // FormatException that is not caught here.
                    periodo.Anio = Convert.ToInt32(XMLpml.SelectSingleNode("//PML_Total/TR_T" + i).InnerText);
                }
                if ((XMLpml.SelectSingleNode("//PML_Gross/TR_T" + i)) != null)
                {
                    periodo.Anio = Convert.ToInt32(XMLpml.SelectSingleNode("//PML_Gross/TR_T" + i).InnerText);
                }
                if ((XMLpml.SelectSingleNode("//PML_Total/PML_T" + i)) != null)
                {
                    periodo.Total = Convert.ToDouble(XMLpml.SelectSingleNode("//PML_Total/PML_T" + i).InnerText);
                }
                if ((XMLpml.SelectSingleNode("//PML_Gross/PML_Gross" + i)) != null)
                {
                    periodo.Total = Convert.ToDouble(XMLpml.SelectSingleNode("//PML_Gross/PML_Gross" + i).InnerText);
                }
                // The retained PML comes from PML_R under PML_Retenido, or from PML_Retained under
                // PML_Retained; the latter wins when both are present.
                if ((XMLpml.SelectSingleNode("//PML_Retenido/PML_R" + i)) != null)
                {
                    periodo.Retenido = Convert.ToDouble(XMLpml.SelectSingleNode("//PML_Retenido/PML_R" + i).InnerText);
                }
                if ((XMLpml.SelectSingleNode("//PML_Retained/PML_Retained" + i)) != null)
                {
                    periodo.Retenido = Convert.ToDouble(XMLpml.SelectSingleNode("//PML_Retained/PML_Retained" + i).InnerText);
                }
                if ((XMLpml.SelectSingleNode("//PML_GroundUp/PML_GUP" + i)) != null)
                {
                    periodo.GroundUp = Convert.ToDouble(XMLpml.SelectSingleNode("//PML_GroundUp/PML_GUP" + i).InnerText);
                }
                // The AEP values fill the ALL_ properties and each has only one possible element
                // name.
                if ((XMLpml.SelectSingleNode("//AEP_Total/AEP_T" + i)) != null)
                {
                    periodo.ALL_Total = Convert.ToDouble(XMLpml.SelectSingleNode("//AEP_Total/AEP_T" + i).InnerText);
                }
                if ((XMLpml.SelectSingleNode("//AEP_Retenido/AEP_R" + i)) != null)
                {
                    periodo.ALL_Retenido = Convert.ToDouble(XMLpml.SelectSingleNode("//AEP_Retenido/AEP_R" + i).InnerText);
                }
                if ((XMLpml.SelectSingleNode("//AEP_GroundUp/AEP_GUP" + i)) != null)
                {
                    periodo.ALL_GroundUp = Convert.ToDouble(XMLpml.SelectSingleNode("//AEP_GroundUp/AEP_GUP" + i).InnerText);
                }


                // A period is added even when none of its elements was found, so the list length
                // always equals the computed count.
                resultado.Periodos.Add(periodo);
            }
        }

        /// <summary>
        /// Metodo que lee el shape de tarifas técnicas y procesas los datos para guardarlos en la base de datos.
        /// </summary>
        /// <param name="resultados"></param>
        public override void ResultadosTarifasTecnicas(ArchivosResultados archivos, IResultados resultados)
        {
            try
            {
                // Generic insert is on for every server type except MySQL and PostgreSQL. A
                // USE_GENERIC_INSERT setting of true forces it on, while false leaves the value
                // chosen from the server type. For example, PostgreSQL with the setting off gives
                // false, and PostgreSQL with it on gives true.
                bool genericInsert =  Config.ConfigManager.GetConfig().TypeServerDataBase != Common.Config.TypeServerDataBase.MYSQL && Config.ConfigManager.GetConfig().TypeServerDataBase != Common.Config.TypeServerDataBase.POSTGRESQL;
                if(Config.ConfigManager.GetConfig().USE_GENERIC_INSERT)
                    genericInsert = Config.ConfigManager.GetConfig().USE_GENERIC_INSERT;

                // The SISMO and HIDRO shapefiles are handled in turn. An exception in the first
                // one stops the whole method, so the second is never read.
                if (!String.IsNullOrEmpty(archivos.TecnicasSismo))
                {
                    IFeatureSet fs = null;
                    fs = FeatureSet.OpenFile(archivos.TecnicasSismo);
                    // FillAttributes loads the attribute table, so DataTable has rows to count and
                    // each feature's DataRow is filled before the loop reads it.
                    fs.FillAttributes();
                    // The row count is reported before any insert, and the HIDRO block reports its
                    // own count with a second call.
                    resultados.TotalIncisos(fs.DataTable.Rows.Count);

                    // POLICY_NUM is preferred when both column names exist. When neither exists,
                    // policyField stays empty, the indexer on the first row throws, and the outer
                    // catch ends the method.
                    string policyField = "";
                    if (fs.DataTable.Columns.Contains("NUM_POLIZA"))
                        policyField = "NUM_POLIZA";
                    if (fs.DataTable.Columns.Contains("POLICY_NUM"))
                        policyField = "POLICY_NUM";


                    // TIPO is read from the first column and GroundUp from the last, by position.
                    // All other values are read by column name, and NaN numbers become 0. Latitude
                    // and longitude are the Y and X of each geometry's centroid, in the
                    // shapefile's own coordinates.
                    foreach (IFeature feature in fs.Features)
                    {
                        DataRow row = feature.DataRow;
                        TarifaTecnica tarifa = new TarifaTecnica
                        {
                            RAMO = RAMO.SISMO,
                            TIPO = Convert.ToInt32(row.ItemArray[0]),
                            NUMREG = Convert.ToInt32(row["IDENTIFICA"]),
                            ZAGR = row["ZAGR"].ToString(),
                            ASEGURABLE = double.IsNaN(Convert.ToDouble(row["ASEGURABLE"])) ? 0 : Convert.ToDouble(row["ASEGURABLE"]),
                            ASEGURADA = double.IsNaN(Convert.ToDouble(row["ASEGURADA"])) ? 0 : Convert.ToDouble(row["ASEGURADA"]),
                            RETENIDA = double.IsNaN(Convert.ToDouble(row["RETENIDA"])) ? 0 : Convert.ToDouble(row.ItemArray[5]),
                            PR_T = double.IsNaN(Convert.ToDouble(row["PR_T"])) ? 0 : Convert.ToDouble(row["PR_T"]),
                            PR_R = double.IsNaN(Convert.ToDouble(row["PR_R"])) ? 0 : Convert.ToDouble(row["PR_R"]),
                            PR_T_AM = double.IsNaN(Convert.ToDouble(row["PR_T_AM"])) ? 0 : Convert.ToDouble(row["PR_T_AM"]),
                            PR_R_AM = double.IsNaN(Convert.ToDouble(row["PR_R_AM"])) ? 0 : Convert.ToDouble(row["PR_R_AM"]),
                            PR_T_DEV = double.IsNaN(Convert.ToDouble(row["PR_T_DEV"])) ? 0 : Convert.ToDouble(row["PR_T_DEV"]),
                            PR_T_NODEV = double.IsNaN(Convert.ToDouble(row["PR_T_NODEV"])) ? 0 : Convert.ToDouble(row["PR_T_NODEV"]),
                            PR_R_DEV = double.IsNaN(Convert.ToDouble(row["PR_R_DEV"])) ? 0 : Convert.ToDouble(row["PR_R_DEV"]),
                            PR_R_NODEV = double.IsNaN(Convert.ToDouble(row["PR_R_NODEV"])) ? 0 : Convert.ToDouble(row["PR_R_NODEV"]),
                            PMAX_T = double.IsNaN(Convert.ToDouble(row["PMAX_T"])) ? 0 : Convert.ToDouble(row["PMAX_T"]),
                            PMAX_R = double.IsNaN(Convert.ToDouble((row["PMAX_R"]))) ? 0 : Convert.ToDouble((row["PMAX_R"])),
                            GroundUp = Convert.ToDouble(row.ItemArray[row.ItemArray.Length - 1]),
                            NUMPOLIZA = row[policyField].ToString(),
                            LATITUD = feature.Geometry.Centroid.Coordinate.Y,
                            LONGITUD = feature.Geometry.Centroid.Coordinate.X
                        };




                        // One insert happens per feature as it is read. If a later feature throws,
                        // the rows already inserted stay in place and the remaining rows are
                        // skipped.
                        resultados.InsertaResultado(tarifa, genericInsert);
                    }
                }
                // The HIDRO shapefile goes through the same column mapping and policy-column
                // choice, tagged with RAMO.HIDRO.
                if (!String.IsNullOrEmpty(archivos.TecnicasHidro))
                {
                    IFeatureSet fs = FeatureSet.OpenFile(archivos.TecnicasHidro);
                    fs.FillAttributes();
                    DataTable dt = fs.DataTable;
                    resultados.TotalIncisos(dt.Rows.Count);

                    string policyField = "";
                    if (fs.DataTable.Columns.Contains("NUM_POLIZA"))
                        policyField = "NUM_POLIZA";
                    if (fs.DataTable.Columns.Contains("POLICY_NUM"))
                        policyField = "POLICY_NUM";

                    foreach (IFeature feature in fs.Features)
                    {
                        DataRow row = feature.DataRow;
                        TarifaTecnica tarifa = new TarifaTecnica
                        {
                            RAMO = RAMO.HIDRO,
                            TIPO = Convert.ToInt32(row.ItemArray[0]),
                            NUMREG = Convert.ToInt32(row["IDENTIFICA"]),
                            ZAGR = row["ZAGR"].ToString(),
                            ASEGURABLE = double.IsNaN(Convert.ToDouble(row["ASEGURABLE"])) ? 0 : Convert.ToDouble(row["ASEGURABLE"]),
                            ASEGURADA = double.IsNaN(Convert.ToDouble(row["ASEGURADA"])) ? 0 : Convert.ToDouble(row["ASEGURADA"]),
                            RETENIDA = double.IsNaN(Convert.ToDouble(row["RETENIDA"])) ? 0 : Convert.ToDouble(row.ItemArray[5]),
                            PR_T = double.IsNaN(Convert.ToDouble(row["PR_T"])) ? 0 : Convert.ToDouble(row["PR_T"]),
                            PR_R = double.IsNaN(Convert.ToDouble(row["PR_R"])) ? 0 : Convert.ToDouble(row["PR_R"]),
                            PR_T_AM = double.IsNaN(Convert.ToDouble(row["PR_T_AM"])) ? 0 : Convert.ToDouble(row["PR_T_AM"]),
                            PR_R_AM = double.IsNaN(Convert.ToDouble(row["PR_R_AM"])) ? 0 : Convert.ToDouble(row["PR_R_AM"]),
                            PR_T_DEV = double.IsNaN(Convert.ToDouble(row["PR_T_DEV"])) ? 0 : Convert.ToDouble(row["PR_T_DEV"]),
                            PR_T_NODEV = double.IsNaN(Convert.ToDouble(row["PR_T_NODEV"])) ? 0 : Convert.ToDouble(row["PR_T_NODEV"]),
                            PR_R_DEV = double.IsNaN(Convert.ToDouble(row["PR_R_DEV"])) ? 0 : Convert.ToDouble(row["PR_R_DEV"]),
                            PR_R_NODEV = double.IsNaN(Convert.ToDouble(row["PR_R_NODEV"])) ? 0 : Convert.ToDouble(row["PR_R_NODEV"]),
                            PMAX_T = double.IsNaN(Convert.ToDouble(row["PMAX_T"])) ? 0 : Convert.ToDouble(row["PMAX_T"]),
                            PMAX_R = double.IsNaN(Convert.ToDouble((row["PMAX_R"]))) ? 0 : Convert.ToDouble((row["PMAX_R"])),
                            GroundUp = Convert.ToDouble(row.ItemArray[row.ItemArray.Length - 1]),
                            NUMPOLIZA = row[policyField].ToString(),
                            LATITUD = feature.Geometry.Centroid.Coordinate.Y,
                            LONGITUD = feature.Geometry.Centroid.Coordinate.X
                        };

                        // Each HIDRO feature is inserted with the same genericInsert flag chosen
                        // at the start.
                        resultados.InsertaResultado(tarifa, genericInsert);
                    }
                }
            }
            catch (Exception ex)
            {
                // All errors are logged under the method name and swallowed, so the caller gets no
                // sign that rows are missing.
                logger.LogError(ex, "ResultadosTarifasTecnicas");
            }
        }

        /// <summary>
        /// For each ramo, every zone shapefile listed in archivos is read and the rows with
        /// non-zero amounts are gathered into one list. That list is attached to the existing SISMO
        /// or HIDRO evaluation. A ramo whose evaluation is null, or whose list of files is empty,
        /// is skipped.
        /// </summary>
        public override void ResultadosZonasAgrupacion(ArchivosResultados archivos, ref Resultado resultado)
        {
            try
            {
                // AgrupacionSismo must not be null. If it is, reading Count throws and the outer
                // catch skips both ramos.
                if (resultado.SISMO != null && archivos.AgrupacionSismo.Count > 0)
                {
                    List<Common.Evaluacion.ZonaAgrupacion> lstZonaAgrupacion = new List<Common.Evaluacion.ZonaAgrupacion>();


                    foreach (var agrupacionItem in archivos.AgrupacionSismo)
                    {

                        // Rows from every file in the list are added to the same list, in file
                        // order.
                        IFeatureSet fs = FeatureSet.OpenFile(agrupacionItem);
                        fs.FillAttributes();
                        DataTable dt = fs.DataTable;
                        Common.Evaluacion.ZonaAgrupacion zona = null;

                        // GroundUp is the only optional column. Every other column named below
                        // must exist, or the indexer throws an ArgumentException.
                        bool hasGroundUp = dt.Columns.Contains("GroundUp");


                        for (int i = 0; i < dt.Rows.Count; i++)
                        {

                            // A row is kept when any of its five amounts is non-zero, and rows
                            // that are zero in all five are left out. Parsing uses the current
                            // culture, and an empty or DBNull cell parses as "", which throws a
                            // FormatException. The exception goes to the outer catch, and this
                            // ramo's list is then never attached.
                            if (float.Parse(dt.Rows[i]["ASEGURABLE"].ToString()) != 0 ||
                                double.Parse(dt.Rows[i]["ASEGURADA"].ToString()) != 0 ||
                                double.Parse(dt.Rows[i]["RETENIDA"].ToString()) != 0 ||
                                double.Parse(dt.Rows[i]["PR_T"].ToString()) != 0 ||
                                double.Parse(dt.Rows[i]["PR_R"].ToString()) != 0)
                            {
                                zona = new Common.Evaluacion.ZonaAgrupacion();
                                // The DataRow indexer returns DBNull.Value rather than null for an
                                // empty cell, so these checks fall through to ToString. That call
                                // also yields "" for DBNull. The amounts are stored as the raw
                                // text, not the parsed numbers.
                                zona.REGION = dt.Rows[i]["REGION"] == null? "": dt.Rows[i]["REGION"].ToString();
                                zona.ZonasAfectacion = dt.Rows[i]["AGRUPACION"] == null ? "" : dt.Rows[i]["AGRUPACION"].ToString();
                                zona.ASEGURABLE = dt.Rows[i]["ASEGURABLE"] == null ? "" : dt.Rows[i]["ASEGURABLE"].ToString();
                                zona.ASEGURADA = dt.Rows[i]["ASEGURADA"] == null ? "" : dt.Rows[i]["ASEGURADA"].ToString();
                                zona.RETENIDA = dt.Rows[i]["RETENIDA"] == null ? "" : dt.Rows[i]["RETENIDA"].ToString();
                                zona.PR_T = dt.Rows[i]["PR_T"] == null ? "" : dt.Rows[i]["PR_T"].ToString();
                                zona.PR_R = dt.Rows[i]["PR_R"] == null ? "" : dt.Rows[i]["PR_R"].ToString();
                                if (hasGroundUp)
                                    zona.GroundUp = dt.Rows[i]["GroundUp"] == null ? "" : dt.Rows[i]["GroundUp"].ToString();


                                lstZonaAgrupacion.Add(zona);
                            }
                        }


                    }


                    // The list is assigned only after every file has been read, so a failure
                    // partway leaves SISMO.ZonaAgrupacion unchanged. A SISMO list that has already
                    // been assigned survives a later failure in the HIDRO block.
                    resultado.SISMO.ZonaAgrupacion = lstZonaAgrupacion;
                }
                // AgrupacionHidro must also be non-null to avoid the outer catch.
                if (resultado.HIDRO != null && archivos.AgrupacionHidro.Count > 0)
                {
                    List<Common.Evaluacion.ZonaAgrupacion> lstZonaAgrupacion = new List<Common.Evaluacion.ZonaAgrupacion>();
                    foreach (var agrupacionItem in archivos.AgrupacionHidro)
                    {
                        IFeatureSet fs = FeatureSet.OpenFile(agrupacionItem);
                        fs.FillAttributes();
                        DataTable dt = fs.DataTable;
                        Common.Evaluacion.ZonaAgrupacion zona = null;

                        bool hasGroundUp = dt.Columns.Contains("GroundUp");



                        for (int i = 0; i < dt.Rows.Count; i++)
                        {

                            if (float.Parse(dt.Rows[i]["ASEGURABLE"].ToString()) != 0 ||
                                double.Parse(dt.Rows[i]["ASEGURADA"].ToString()) != 0 ||
                                double.Parse(dt.Rows[i]["RETENIDA"].ToString()) != 0 ||
                                double.Parse(dt.Rows[i]["PR_T"].ToString()) != 0 ||
                                double.Parse(dt.Rows[i]["PR_R"].ToString()) != 0)
                            {
                                zona = new Common.Evaluacion.ZonaAgrupacion();
                                // HIDRO zones are keyed by CVE_ENT and ZonaHidro instead of REGION
                                // and AGRUPACION, and the filter and amounts are the same as for
                                // SISMO.
                                zona.CVE_ENT = dt.Rows[i]["CVE_ENT"] == null ? "" : dt.Rows[i]["CVE_ENT"].ToString();
                                zona.ZonaHidro = dt.Rows[i]["ZonaHidro"] == null ? "" : dt.Rows[i]["ZonaHidro"].ToString();
                                zona.ASEGURABLE = dt.Rows[i]["ASEGURABLE"] == null ? "" : dt.Rows[i]["ASEGURABLE"].ToString();
                                zona.ASEGURADA = dt.Rows[i]["ASEGURADA"] == null ? "" : dt.Rows[i]["ASEGURADA"].ToString();
                                zona.RETENIDA = dt.Rows[i]["RETENIDA"] == null ? "" : dt.Rows[i]["RETENIDA"].ToString();
                                zona.PR_T = dt.Rows[i]["PR_T"] == null ? "" : dt.Rows[i]["PR_T"].ToString();
                                zona.PR_R = dt.Rows[i]["PR_R"] == null ? "" : dt.Rows[i]["PR_R"].ToString();
                                if (hasGroundUp)
                                    zona.GroundUp = dt.Rows[i]["GroundUp"] == null ? "" : dt.Rows[i]["GroundUp"].ToString();


                                lstZonaAgrupacion.Add(zona);
                            }
                        }
                    }


                    // As with SISMO, the list is attached only after all HIDRO files have been
                    // read without an exception.
                    resultado.HIDRO.ZonaAgrupacion = lstZonaAgrupacion;
                }
            }
            catch (Exception ex)
            {
                logger.LogError(ex, "ResultadosZonasAgrupacion");
            }
        }

        /// <summary>
        /// Metodo que valida los archivos de resultados RNV que fueron generados en el cálculo y los pasa a la lógica para el a obtención de los resultados.
        /// </summary>
        /// <returns></returns>
        public override ArchivosResultados ValidaArchivosRNV()
        {
            // Uses the same five names in the same order as the suffix overload of
            // RecuperaResultados, so the last file that exists decides ResultadosRNV. No other
            // path is set.
            ArchivosResultados archivos = new ArchivosResultados();

            if (File.Exists(Path.Combine(DirResultados, "GeneralResults_NRV.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "GeneralResults_NRV.csv");
            }
            if (File.Exists(Path.Combine(DirResultados, "GeneralResults_NVR.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "GeneralResults_NVR.csv");
            }
            if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_RNV.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "Resultados Generales_RNV.csv");
            }
            if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_NVR.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "Resultados Generales_NVR.csv");
            }
            if (File.Exists(Path.Combine(DirResultados, "Resultados Generales_NRV.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "Resultados Generales_NRV.csv");
            }

            return archivos;
        }

        /// <summary>
        /// Metodo que valida los archivos de resultados de escenario que fueron generados en el cálculo y los pasa a la lógica para el a obtención de los resultados.
        /// </summary>
        /// <returns></returns>
        public override ArchivosResultados ValidaArchivosResultadosEscenario(RAMO ramo)
        {
            // Only the scenario XML and the GeneralResults_NRV.csv name are checked here, not the
            // other four RNV names used elsewhere.
            ArchivosResultados archivos = new ArchivosResultados();

            if (File.Exists(Path.Combine(DirResultados, "EvaluacionEscenarioXML.xml")))
            {
                archivos.ResultadosEscenario = Path.Combine(DirResultados, "EvaluacionEscenarioXML.xml");
            }
            if (File.Exists(Path.Combine(DirResultados, "GeneralResults_NRV.csv")))
            {
                archivos.ResultadosRNV = Path.Combine(DirResultados, "GeneralResults_NRV.csv");
            }

            // The zone (Agrupacion) and location (Ubicacion) candidates are checked in order, and
            // the last one found wins. For example, if AG_EvalEsc_SISMO_Mexico.shp and
            // ProcAut_AG_SISMO_Guatemala.shp both exist, the Guatemala file is kept. For
            // locations, ProcAut_SISMO.shp takes precedence over the other two.
            if (ramo == RAMO.SISMO)
            {
                if (File.Exists(Path.Combine(DirResultados, "AG_EvalEsc_SISMO_Mexico.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "AG_EvalEsc_SISMO_Mexico.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_SISMO_Mexico.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AG_SISMO_Mexico.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_EARTHQUAKE_Mexico.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AG_EARTHQUAKE_Mexico.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_SISMO_Guatemala.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AG_SISMO_Guatemala.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_EARTHQUAKE_Guatemala.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AG_EARTHQUAKE_Guatemala.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AGSISMO_Guatemala.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AGSISMO_Guatemala.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AGEARTHQUAKE_Guatemala.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AGEARTHQUAKE_Guatemala.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "Resultados por ubicacion_EvalUnEsc_SISMO.shp")))
                {
                    archivos.Ubicacion = Path.Combine(DirResultados, "Resultados por ubicacion_EvalUnEsc_SISMO.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_EARTHQUAKE.shp")))
                {
                    archivos.Ubicacion = Path.Combine(DirResultados, "ProcAut_EARTHQUAKE.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_SISMO.shp")))
                {
                    archivos.Ubicacion = Path.Combine(DirResultados, "ProcAut_SISMO.shp");
                }
            }

            // For HIDRO, ProcAut_AG_HIDRO_Mexico.shp wins among the zone files and
            // ProcAut_HYDRO.shp wins among the location files. A ramo other than SISMO or HIDRO
            // leaves Agrupacion and Ubicacion unset.
            if (ramo == RAMO.HIDRO)
            {
                if (File.Exists(Path.Combine(DirResultados, "AG_EvalEsc_HIDRO_Mexico.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "AG_EvalEsc_HIDRO_Mexico.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_HYDRO_Mexico.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AG_HYDRO_Mexico.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_AG_HIDRO_Mexico.shp")))
                {
                    archivos.Agrupacion = Path.Combine(DirResultados, "ProcAut_AG_HIDRO_Mexico.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "Resultados por ubicacion_EvalUnEsc_HIDRO.shp")))
                {
                    archivos.Ubicacion = Path.Combine(DirResultados, "Resultados por ubicacion_EvalUnEsc_HIDRO.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_HIDRO.shp")))
                {
                    archivos.Ubicacion = Path.Combine(DirResultados, "ProcAut_HIDRO.shp");
                }
                if (File.Exists(Path.Combine(DirResultados, "ProcAut_HYDRO.shp")))
                {
                    archivos.Ubicacion = Path.Combine(DirResultados, "ProcAut_HYDRO.shp");
                }
            }

            // The returned paths feed ResultadosPerdidasUbicacion, which reads Ubicacion.
            return archivos;
        }

        public override void RecuperaResultadosEscenario(ArchivosResultados archivos, ref Resultado resultado)
        {
        }

        /// <summary>
        /// Metodo que lee el shape de resultados de pérdidas por evento/periodo y procesas los datos para guardarlos en la base de datos.
        /// </summary>
        /// <param name="archivos"></param>
        /// <param name="resultados"></param>
        /// <param name="ramo"></param>
        public override void ResultadosPerdidasUbicacion(ArchivosResultados archivos, IResultados resultados, RAMO ramo, ref Resultado resultado)
        {
            // Inserts one row per location from the Ubicacion shapefile, using the same
            // generic-insert rule as ResultadosTarifasTecnicas. It also adds up the insurable and
            // retained values and the total and retained losses into resultado.ESCENARIO.
            try
            {
                bool genericInsert = Config.ConfigManager.GetConfig().TypeServerDataBase != Common.Config.TypeServerDataBase.MYSQL && Config.ConfigManager.GetConfig().TypeServerDataBase != Common.Config.TypeServerDataBase.POSTGRESQL;
                if (Config.ConfigManager.GetConfig().USE_GENERIC_INSERT)
                    genericInsert = Config.ConfigManager.GetConfig().USE_GENERIC_INSERT;

                // The totals start at zero, so a shapefile with no features still produces an
                // ESCENARIO whose four values are "0".
                double valorAsegurable = 0, valorRetenido = 0, perdidaTotal = 0, perdidaRetenida = 0;

                // Nothing happens, and ESCENARIO is left unchanged, when no location shapefile was
                // found.
                if (!String.IsNullOrEmpty(archivos.Ubicacion))
                {
                    IFeatureSet fs = null;
                    fs = FeatureSet.OpenFile(archivos.Ubicacion);
                    fs.FillAttributes();
                    resultados.TotalIncisos(fs.DataTable.Rows.Count);
                    foreach (IFeature feature in fs.Features)
                    {
                        DataRow row = feature.DataRow;
                        // TIPO, ZAGR and NUMPOLIZA are read by column position (0, 2 and 17), so
                        // the column order of the shapefile matters. The other values are read by
                        // name, and here the GroundUp column is required. An IDENTIFICA value that
                        // is NaN becomes 0 instead of failing the integer conversion.
                        TarifaTecnica tarifa = new TarifaTecnica
                        {
                            RAMO = ramo,
                            TIPO = Convert.ToInt32(row.ItemArray[0]),
                            NUMREG = Double.IsNaN(Convert.ToDouble(row["IDENTIFICA"])) ? 0 : Convert.ToInt32(row["IDENTIFICA"]),
                            ZAGR = row.ItemArray[2].ToString(),
                            ASEGURABLE = double.IsNaN(Convert.ToDouble(row["ASEGURABLE"])) ? 0 : Convert.ToDouble(row["ASEGURABLE"]),
                            ASEGURADA = double.IsNaN(Convert.ToDouble(row["ASEGURADA"])) ? 0 : Convert.ToDouble(row["ASEGURADA"]),
                            RETENIDA = double.IsNaN(Convert.ToDouble(row["RETENIDA"])) ? 0 : Convert.ToDouble(row["RETENIDA"]),
                            PMAX_T = double.IsNaN(Convert.ToDouble(row["PMAX_T"])) ? 0 : Convert.ToDouble(row["PMAX_T"]),
                            PMAX_R = double.IsNaN(Convert.ToDouble(row["PMAX_R"])) ? 0 : Convert.ToDouble(row["PMAX_R"]),
                            GroundUp = double.IsNaN(Convert.ToDouble(row["GroundUp"])) ? 0 : Convert.ToDouble(row["GroundUp"]),
                            NUMPOLIZA = row.ItemArray[17].ToString(),
                            LATITUD = feature.Geometry.Centroid.Coordinate.Y,
                            LONGITUD = feature.Geometry.Centroid.Coordinate.X
                        };

                        // Each row is inserted before its amounts are added to the totals. If a
                        // row fails partway, the earlier rows stay inserted and the totals are
                        // never stored.
                        resultados.InsertaResultado(tarifa, genericInsert);

                        // NaN cells count as 0 in the totals. For example, ASEGURABLE values of
                        // 100, NaN and 50 add up to 150.
                        valorAsegurable += Double.IsNaN(Convert.ToDouble(row["ASEGURABLE"])) ? 0 : Convert.ToDouble(row["ASEGURABLE"]);
                        valorRetenido += Double.IsNaN(Convert.ToDouble(row["RETENIDA"])) ? 0 : Convert.ToDouble(row["RETENIDA"]);
                        perdidaTotal += Double.IsNaN(Convert.ToDouble(row["PMAX_T"])) ? 0 : Convert.ToDouble(row["PMAX_T"]);
                        perdidaRetenida += Double.IsNaN(Convert.ToDouble(row["PMAX_R"])) ? 0 : Convert.ToDouble(row["PMAX_R"]);
                    }
                    // ESCENARIO is replaced only after every feature has been processed. The
                    // totals are stored as text using the current culture's default number format.
                    resultado.ESCENARIO = new ResultadoEscenario()
                    {
                        ValorAsegurable = valorAsegurable.ToString(),
                        PerdidaRetenida = perdidaRetenida.ToString(),
                        PerdidaTotal = perdidaTotal.ToString(),
                        ValorRetenido = valorRetenido.ToString()
                    };

                    // The finish time comes from the location shapefile's creation time.
                    if (File.Exists(archivos.Ubicacion))
                    {
                        FechaFinalizacion = File.GetCreationTime(archivos.Ubicacion);
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are logged under the method name and swallowed, like the other
                // shapefile readers.
                logger.LogError(ex, "ResultadosPerdidasUbicacion");
            }
        }
    }
}
