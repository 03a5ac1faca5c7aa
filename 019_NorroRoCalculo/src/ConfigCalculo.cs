/*
 * Describes how one external calculation engine is launched. ConfigCalculo turns the calculation
 * type and peril into a peril code, and the set portfolio paths into a portfolio type digit. From
 * these it builds the command line and a ProcessStartInfo for Windows or for mono on Linux.
 * ConfigCalculoRCoreBase swaps that command line for a JSON config path followed by the process
 * type and chunk numbers, and adds chunk count, validation and JSON cleanup. The two RCore
 * subclasses fill the shared configRCore model by writing (WriteConfig), loading (LoadJsonFile) or
 * re-chunking (WriteProcess) that JSON file. One of these must run before BuildArguments,
 * IsEscenario, WriteProcess or ReturnConfiguration, which all dereference configRCore.
 */
using NorroRo.Config;
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Linq;

namespace NorroRo.Calculo
{

    public class ConfigCalculo
    {
        /// <summary>
        /// Selects which of the three code tables in Ramo applies; any other value makes Ramo
        /// return "-".
        /// </summary>
        public Common.TIPO_CALCULO Tipo_Calculo;

        public NorroRo.Common.TIPO_CARTERA TipoCartera_ { get; set; }
        public NorroRo.Common.RAMO Ramo_ { get; set; }
        public string WorkingDirectory { get; set; }
        /// <summary>
        /// Peril code passed as the first engine argument and written to the JSON Perils field. For
        /// example, REGULATORIA with SISMO gives "SR", while ACTUALIZADA with ZAGROS gives "T".
        /// Combinations not listed fall through to the final "-".
        /// </summary>
        public string Ramo
        {
            get
            {

                if (Tipo_Calculo == Common.TIPO_CALCULO.RHMEX_NORMAL || Tipo_Calculo == Common.TIPO_CALCULO.ACTUALIZADA || Tipo_Calculo == Common.TIPO_CALCULO.FloodZagrosMitigation)
                {
                    switch (Ramo_)
                    {
                        case Common.RAMO.SISMO:
                            return "S";
                        case Common.RAMO.HIDRO:
                            return "H";
                        case Common.RAMO.ZAGROS:
                            if (Tipo_Calculo == Common.TIPO_CALCULO.FloodZagrosMitigation)
                                return "-";
                            else
                                return "T";
                    }
                }
                else if(Tipo_Calculo == Common.TIPO_CALCULO.REGULATORIA)
                {
                    switch (Ramo_)
                    {
                        case Common.RAMO.SISMO:
                            return "SR";//PERIL SISMO
                        case Common.RAMO.HIDRO:
                            return "H";
                        case Common.RAMO.ZAGROS:
                            return "TR";//PERIL FLOOD
                    }
                }
                else if (Tipo_Calculo == Common.TIPO_CALCULO.IncentivosFinanciamiento_Evaluacion)
                {
                    switch (Ramo_)
                    {
                        case Common.RAMO.SISMO:
                            return "SC";//PERIL SISMO
                        case Common.RAMO.HIDRO:
                            return "HC";
                    }
                }

                return "-";
            }
        }
        /// <summary>
        /// Digit from which portfolio paths are non-empty, plus three when a scenario path is set.
        /// Both paths give 3, or 6 with a scenario; only the first gives 1 or 4; only the second
        /// gives 2 or 5. No path gives "-" whatever the scenario, and int.Parse in WriteConfig
        /// throws FormatException on that value.
        /// </summary>
        public virtual string TipoCartera
        {
            get
            {
                if (!string.IsNullOrEmpty(RutaBaseXML) && !string.IsNullOrEmpty(RutaBaseXML2))
                {
                    if (string.IsNullOrEmpty(RutaEscenario))
                        return "3";
                    else
                        return "6";
                }
                else if (!string.IsNullOrEmpty(RutaBaseXML))
                {
                    if (string.IsNullOrEmpty(RutaEscenario))
                        return "1";
                    else
                        return "4";
                }
                else if (!string.IsNullOrEmpty(RutaBaseXML2))
                {
                    if (string.IsNullOrEmpty(RutaEscenario))
                        return "2";
                    else
                        return "5";
                }

                return "-";
            }
        }

        /// <summary>
        /// Defaults to the local date at construction in yyyy-MM-dd form. The factory overwrites it
        /// with rutas.FechaCorte.
        /// </summary>
        private string FechaCorte_ = DateTime.Now.ToString("yyyy-MM-dd");
        /// <summary>
        /// Default engine executable, kept unless a factory sets FileName and
        /// NameSpaceFileNameDirectory, as it does for RH-Mex.
        /// </summary>
        private string FileName_ = "Sistema R.exe";
        private string NameSpaceFileName_ = "SistemaR";

        public string RutaResultados { get; set; }
        public string RutaBaseXML { get; set; }
        public string RutaBaseXML2 { get; set; }
        public string RutaEscenario { get; set; }

        public string FechaCorte
        {
            get
            {
                return FechaCorte_;
            }
            set
            {
                FechaCorte_ = value;
            }
        }
        public string FileName
        {
            get
            {
                return FileName_;
            }

            set
            {
                FileName_ = value;
            }
        }
        public string NameSpaceFileNameDirectory
        {
            get
            {

                return NameSpaceFileName_;
            }

            set
            {
                NameSpaceFileName_ = value;
            }
        }

        /// <summary>
        /// Windows runs the configured executable (FileName) directly; Linux runs it with mono,
        /// the engines being .NET Framework programs. Any other OS throws.
        /// </summary>
        public ProcessStartInfo InformacionSistema()
        {
            // With UseShellExecute true, Windows looks for FileName in WorkingDirectory, so a bare
            // executable name here is resolved against that folder.
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                ProcessStartInfo startInfo = new ProcessStartInfo
                {
                    UseShellExecute = true,
                    FileName = FileName,
                    WindowStyle = ProcessWindowStyle.Hidden,
                    WorkingDirectory = WorkingDirectory,
                    Arguments = BuildArguments()
                };

                return startInfo;
            }
            else if (RuntimeInformation.IsOSPlatform(OSPlatform.Linux))
            {
                // mono needs the program path as its first argument. It is combined from
                // WorkingDirectory, with null treated as empty so FileName stays relative, quoted,
                // and followed by the same engine arguments.
                ProcessStartInfo startInfo = new ProcessStartInfo
                {
                    UseShellExecute = true,
                    FileName = "mono",
                    WindowStyle = ProcessWindowStyle.Hidden,
                    WorkingDirectory = WorkingDirectory,
                    Arguments = $"\"{Path.Combine(WorkingDirectory ?? "", FileName)}\" {BuildArguments()}"
                };

                return startInfo;
            }
            else
            {
                throw new Exception("Plataforma no soportada");
            }
        }

        /// <summary>
        /// Layout is: peril, cut-off date, portfolio type, the quoted results path (quoted even
        /// when empty), then each non-empty portfolio path quoted. For example, Ramo "S", date F,
        /// only the first path X gives S F 1 "R" "X", with the trailing space trimmed. If only the
        /// second path is set, a double space is left before it.
        /// </summary>
        public virtual string BuildArguments()
        {
            return (Ramo + " " + FechaCorte + " " + TipoCartera + " \"" + RutaResultados + "\" " + (string.IsNullOrEmpty(RutaBaseXML) ? "" : "\"" + RutaBaseXML + "\"") + " " + (string.IsNullOrEmpty(RutaBaseXML2) ? "" : "\"" + RutaBaseXML2 + "\"")).Trim();

        }
    }

    /// <summary>
    /// Shared base for the JSON-driven engine: the executable receives only the config file path
    /// and chunk data, and everything else travels inside the JSON.
    /// </summary>
    public class ConfigCalculoRCoreBase : ConfigCalculo
    {
        public Common.IConfigRCore configRCore { get; set; }

        /// <summary>
        /// Ignores RutaEscenario, so only 1, 2, 3 or "-" is possible; the scenario reaches the
        /// engine through the JSON Scenario field instead.
        /// </summary>
        public override string TipoCartera
        {
            get
            {
                if (!string.IsNullOrEmpty(RutaBaseXML) && !string.IsNullOrEmpty(RutaBaseXML2)) return "3";
                if (!string.IsNullOrEmpty(RutaBaseXML)) return "1";
                if (!string.IsNullOrEmpty(RutaBaseXML2)) return "2";
                return "-";
            }
        }

        public string PathSystem { get; set; }
        public NorroRo.Common.TIPO_PROCESO TipoProceso { get; set; }
        public int InitialChunk { get; set; }
        public bool reportProgress
        {
            get
            {
                return true;
            }
        }

        public System.Collections.Generic.List<Common.Cartera> Carteras { get; set; }
        /// <summary>
        /// Number of chunks written to pTot. RHMEX_NORMAL always uses 1. Otherwise a configured
        /// NumeroCores of 0 means automatic: with up to 4 processors all are used, and above that
        /// two are left free. For example, 8 processors give 6 and 4 give 4. Any non-zero setting
        /// is used as is.
        /// </summary>
        public int TotalChunk
        {
            get
            {
                if (Tipo_Calculo == Common.TIPO_CALCULO.RHMEX_NORMAL)
                    return 1;

                if (ConfigManager.GetConfig().NumeroCores == 0)
                {
                    if (Environment.ProcessorCount <= 4)
                        return Environment.ProcessorCount;
                    else
                        return Environment.ProcessorCount - 2;
                }
                else
                    return ConfigManager.GetConfig().NumeroCores;
            }
        }
        /// <summary>
        /// Path of the JSON file the engine reads. DeleteJsonPrev clears its whole folder, and
        /// WriteProcess repoints it.
        /// </summary>
        public string Path_Json_Config { get; set; }

        /// <summary>
        /// WriteConfig joins these into comma-separated strings, for example {50,100} becomes
        /// "50,100".
        /// </summary>
        public int[] Tr { get; set; }
        public int[] SubPerils { get; set; }


        /// <summary>
        /// Collects every problem rather than stopping at the first, and throws nothing; an empty
        /// list means the checks passed. Path_Json_Config and the peril are not checked here.
        /// </summary>
        public System.Collections.Generic.List<string> ValidaConfiguracion()
        {
            var mensajesErrorValidacion = new System.Collections.Generic.List<string>();

            if (
                (string.IsNullOrEmpty(RutaBaseXML) && string.IsNullOrEmpty(RutaBaseXML2))
                )
            {
                mensajesErrorValidacion.Add("Las rutas de carteras se encuentran vacías.");
            }

            if (string.IsNullOrEmpty(FechaCorte)) mensajesErrorValidacion.Add("La fecha de corte no se encuentra definida.");

            if (string.IsNullOrEmpty(RutaResultados)) mensajesErrorValidacion.Add("La ruta de resultados no se encuentra definida.");

            if (string.IsNullOrEmpty(PathSystem)) mensajesErrorValidacion.Add("La ruta del sistema no se encuentra definida.");

            return mensajesErrorValidacion;
        }

        /// <summary>
        /// Removes every .json file in the folder that holds Path_Json_Config, not just that file,
        /// so calling it after other chunk configs are written there would delete them too. A null
        /// Path_Json_Config makes the FileInfo constructor throw.
        /// </summary>
        public void DeleteJsonPrev()
        {
            var filesToDelete = Directory.GetFiles(new FileInfo(Path_Json_Config).DirectoryName, "*.json");
            foreach (var item in filesToDelete)
            {
                File.Delete(item);
            }
        }


        /// <summary>
        /// Reads the Scenario of the loaded JSON model, not RutaEscenario, so configRCore must
        /// already be set.
        /// </summary>
        public bool IsEscenario()
        {
            return !string.IsNullOrEmpty(configRCore.Scenario);
        }

        /// <summary>
        /// For example, config "cfg_1.json" with process type L, start chunk 1 and 4 chunks gives
        /// "cfg_1.json" L 1 4. The values come from configRCore, so they reflect the last
        /// WriteConfig, WriteProcess or LoadJsonFile.
        /// </summary>
        public override string BuildArguments()
        {

            return $"\"{Path_Json_Config}\" {configRCore.ProcessType} {configRCore.pIni} {configRCore.pTot}";
        }
    }

    /// <summary>
    /// Uses the standard ConfigRCore model and serializer.
    /// </summary>
    public class ConfigCalculoRCore : ConfigCalculoRCoreBase, IConfigCalculoRCore
    {


        /// <summary>
        /// Replaces configRCore wholesale with what the file holds; the object's own properties are
        /// not updated from it.
        /// </summary>
        public void LoadJsonFile()
        {
            if (!File.Exists(Path_Json_Config))
                throw new Exception("El archivo base de configuración no existe.");

            using (var sr = new StreamReader(Path_Json_Config))
            {
                var json = sr.ReadToEnd();
                configRCore = Common.ConfigRCoreTools.DeserializeConfigRCore(json);
            }
        }

        /// <summary>
        /// The parameter shadows the property. The JSON is written to the given path, and only then
        /// is the property repointed so BuildArguments names the new file. Only pIni and
        /// ProcessType change, and pTot is kept.
        /// </summary>
        public void WriteProcess(string Path_Json_Config, Common.TIPO_PROCESO TipoProceso, int thread = 1)
        {
            configRCore.pIni = thread;
            configRCore.ProcessType = TipoProceso.ToString();

            var newRCoreVariables = Common.ConfigRCoreTools.SerializeConfigRCore(configRCore as Common.ConfigRCore);
            File.WriteAllText(Path_Json_Config, newRCoreVariables);

            this.Path_Json_Config = Path_Json_Config;
        }

        /// <summary>
        /// Rebuilds the model from this object's properties instead of editing a loaded one, so any
        /// earlier file at the path is deleted first. TotalChunk reads the global config here.
        /// int.Parse throws when neither portfolio path is set. The method either returns true or
        /// throws.
        /// </summary>
        public bool WriteConfig(Common.ExtraConfigRCore extraConfig = null)
        {
            if (File.Exists(Path_Json_Config))
                File.Delete(Path_Json_Config);

            var ConfigRCore = new Common.ConfigRCore();
            ConfigRCore.CutOffDate = this.FechaCorte;
            ConfigRCore.Perils = Ramo;
            ConfigRCore.pIni = this.InitialChunk;
            ConfigRCore.pTot = this.TotalChunk;
            ConfigRCore.PortfolioType = int.Parse(TipoCartera);
            ConfigRCore.Portfolios = Carteras;
            ConfigRCore.ResultsPath = RutaResultados;
            ConfigRCore.SystemPath = PathSystem;
            ConfigRCore.ProcessType = TipoProceso.ToString();
            ConfigRCore.Tr = Tr == null ? null : string.Join(",", Tr);
            ConfigRCore.SubPerils = SubPerils == null ? null : string.Join(",", SubPerils);
            ConfigRCore.Scenario = RutaEscenario;

            // Values here override those set above, including CutOffDate replacing FechaCorte.
            if (extraConfig != null)
            {
                ConfigRCore.CutOffDate = extraConfig.CutOffDate;
                ConfigRCore.DisasterCash = extraConfig.DisasterCash;
                ConfigRCore.reserve = extraConfig.reserve;                
                ConfigRCore.pmlZAGR = extraConfig.PmlZAGR;                
                ConfigRCore.lossEscPol = extraConfig.lossEscPol;                
                ConfigRCore.evalDetCont = extraConfig.evalDetCont; 
                ConfigRCore.HumanLosses = extraConfig.HumanLosses;
                ConfigRCore.pctRet = extraConfig.pctRet;
                ConfigRCore.shapefiles = extraConfig.Shapefiles;
                ConfigRCore.extraFields = extraConfig.ExtraFields;
                ConfigRCore.conseqLosses = extraConfig.conseqLossess;
                ConfigRCore.SP = extraConfig.SP;
                ConfigRCore.AEP = extraConfig.AEP;
                ConfigRCore.AnioEscenario = extraConfig.AnioEscenario;
            }
            
            // CustomPerils is copied only when extraConfig exists and the configured REGION
            // collection contains 51.
            if(extraConfig != null && ConfigManager.GetConfig().REGION.Contains(51))//Configuración CustomPerils
            {
                ConfigRCore.CustomPerils = extraConfig.CustomPerils;
            }

            // Stored before serializing so that later WriteProcess, BuildArguments and
            // ReturnConfiguration use this model.
            this.configRCore = ConfigRCore;

            var newRCoreVariables = Common.ConfigRCoreTools.SerializeConfigRCore(ConfigRCore);
            File.WriteAllText(Path_Json_Config, newRCoreVariables);

            return true;
        }




        /// <summary>
        /// Serializes the in-memory model, which can differ from the file on disk after changes not
        /// yet written.
        /// </summary>
        public string ReturnConfiguration()
        {
            var JsonConfig = Common.ConfigRCoreTools.SerializeConfigRCore(configRCore as Common.ConfigRCore);
            return JsonConfig;
        }

    }

    /// <summary>
    /// Same flow as ConfigCalculoRCore but with the RHMEX model and serializer, a default return
    /// period list and a smaller set of extra fields.
    /// </summary>
    public class ConfigCalculoRCore_RHMEX : ConfigCalculoRCoreBase, IConfigCalculoRCore
    {


        public void LoadJsonFile()
        {
            if (!File.Exists(Path_Json_Config))
                throw new Exception("El archivo base de configuración no existe.");

            using (var sr = new StreamReader(Path_Json_Config))
            {
                var json = sr.ReadToEnd();
                
                configRCore = Common.ConfigRCoreTools.DeserializeConfigRCore_RHMEX(json);
            }
        }

        public void WriteProcess(string Path_Json_Config, Common.TIPO_PROCESO TipoProceso, int thread = 1)
        {
            configRCore.pIni = thread;
            configRCore.ProcessType = TipoProceso.ToString();

            var newRCoreVariables = Common.ConfigRCoreTools.SerializeConfigRCore_RHMEX(configRCore as Common.ConfigRCore_RHMEX);
            File.WriteAllText(Path_Json_Config, newRCoreVariables);

            this.Path_Json_Config = Path_Json_Config;
        }

        public bool WriteConfig(Common.ExtraConfigRCore extraConfig = null)
        {
            if (File.Exists(Path_Json_Config))
                File.Delete(Path_Json_Config);

            var ConfigRCore = new Common.ConfigRCore_RHMEX();
            ConfigRCore.CutOffDate = this.FechaCorte;
            ConfigRCore.Perils = Ramo;
            ConfigRCore.pIni = this.InitialChunk;
            // Compares type names only, so pTot is 1 only when the active config's exact class is
            // Config_Regulatorio; a subclass has a different name.
            if(typeof(NorroRo.Config.Configs.Config_Regulatorio).Name == ConfigManager.GetConfig().GetType().Name)
            {                
                ConfigRCore.pTot = 1;
            }
            else
                ConfigRCore.pTot = this.TotalChunk;

            ConfigRCore.PortfolioType = int.Parse(TipoCartera);
            ConfigRCore.Portfolios = Carteras;
            ConfigRCore.ResultsPath = RutaResultados;
            ConfigRCore.SystemPath = PathSystem;
            ConfigRCore.ProcessType = TipoProceso.ToString();
            // When Tr is null, this fixed list is written instead of null as in the base variant.
            ConfigRCore.Tr = Tr == null ? "0,50,100,250,500,1000,1500,2500" : string.Join(",", Tr);
            ConfigRCore.SubPerils = SubPerils == null ? null : string.Join(",", SubPerils);
            ConfigRCore.Scenario = RutaEscenario;

            // Only these four extra values are copied, and CutOffDate keeps FechaCorte, unlike
            // ConfigCalculoRCore.WriteConfig.
            if (extraConfig != null)
            {
                ConfigRCore.DisasterCash = extraConfig.DisasterCash;
                ConfigRCore.pmlZAGR = extraConfig.PmlZAGR;
                ConfigRCore.shapefiles = extraConfig.Shapefiles;
                ConfigRCore.extraFields = extraConfig.ExtraFields;
            }

            this.configRCore = ConfigRCore;

            var newRCoreVariables = Common.ConfigRCoreTools.SerializeConfigRCore_RHMEX(ConfigRCore);
            File.WriteAllText(Path_Json_Config, newRCoreVariables);

            return true;
        }




        public string ReturnConfiguration()
        {
            var JsonConfig = Common.ConfigRCoreTools.SerializeConfigRCore_RHMEX(configRCore as Common.ConfigRCore_RHMEX);
            return JsonConfig;
        }

        public override string BuildArguments()
        {

            return $"\"{Path_Json_Config}\" {configRCore.ProcessType} {configRCore.pIni} {configRCore.pTot}";
        }

    }
}
