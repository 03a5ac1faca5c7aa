/*
 * Defines the JSON-bound settings for a run. ConfigRCore is the full form, ConfigRCore_RHMEX is a
 * reduced form without the boolean switches and custom perils, and ExtraConfigRCore carries the
 * extra options on their own. Portfolios, shapefiles and custom perils are nested as Cartera,
 * ItemShape and CustomPerils objects. ConfigRCoreTools turns JSON text into these objects and back
 * with System.Text.Json. Deserialization uses default options, so property names in the JSON must
 * match the C# names, casing included.
 */
namespace NorroRo.Common
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text.Json;

    /// <summary>
    /// ExtraConfigRCore does not implement IConfigRCore, and several of its names differ only in
    /// casing from ConfigRCore's (PmlZAGR against pmlZAGR, Shapefiles against shapefiles,
    /// ExtraFields against extraFields). Under case-sensitive matching, JSON written for one type
    /// therefore does not fill those properties of the other.
    /// </summary>
    public class ExtraConfigRCore
    {
        public int DisasterCash { get; set; }
        public bool PmlZAGR { get; set; }
        public List<ItemShape> Shapefiles { get; set; }
        public List<string> ExtraFields { get; set; }
        public bool reserve { get; set; }
        public bool pctRet { get; set; }
        public bool evalDetCont { get; set; }
        public bool lossEscPol { get; set; }
        public bool HumanLosses { get; set; }
        public bool conseqLossess { get; set; }
        public bool SP { get; set; }
        public bool AEP { get; set; }
        public string CutOffDate { get; set; }
        public DateTime AnioEscenario { get; set; }
        public List<CustomPerils> CustomPerils { get; set; }
    }

    public class ConfigRCore_RHMEX : IConfigRCore
    {
        public string ProcessType { get; set; }
        public int pIni { get; set; }
        public int pTot { get; set; }
        public string Perils { get; set; }
        public string CutOffDate { get; set; }
        public int PortfolioType { get; set; }
        public List<Cartera> Portfolios { get; set; }
        public string ResultsPath { get; set; }
        public string SystemPath { get; set; }
        public string Tr { get; set; }
        public string SubPerils { get; set; }
        public string Scenario { get; set; }
        public int DisasterCash { get; set; }
        public bool pmlZAGR { get; set; }
        public List<ItemShape> shapefiles { get; set; }
        public List<string> extraFields { get; set; }
        public DateTime AnioEscenario { get; set; }
    }

    public class ConfigRCore : IConfigRCore
    {
        public string ProcessType { get; set; }
        public int pIni { get; set; }
        public int pTot { get; set; }
        public string Perils { get; set; }
        public string CutOffDate { get; set; }
        public int PortfolioType { get; set; }
        public List<Cartera> Portfolios { get; set; }
        public string ResultsPath { get; set; }
        public string SystemPath { get; set; }
        public string Tr { get; set; }
        public string SubPerils { get; set; }
        public string Scenario { get; set; }
        public List<ItemShape> shapefiles { get; set; }
        public List<string> extraFields { get; set; }
        /// <summary>
        /// This property is read-only and always true. It is written when serializing, but any
        /// value in incoming JSON is ignored because there is no setter.
        /// </summary>
        public bool reportProgress => true;
        public int DisasterCash { get; set; }
        public bool pmlZAGR { get; set; }
        public bool reserve { get; set; }
        public bool pctRet { get; set; }
        public bool evalDetCont { get; set; }
        public bool lossEscPol { get; set; }
        public bool SP { get; set; }
        public bool HumanLosses { get; set; }
        public bool conseqLosses { get; set; }
        public bool AEP { get; set; }
        public bool reportDetailedProgress { get; set; }
        /// <summary>
        /// System.Text.Json parses this from an ISO 8601 date string. When the JSON has no such
        /// property, it keeps DateTime.MinValue.
        /// </summary>
        public DateTime AnioEscenario { get; set; }
        public List<CustomPerils> CustomPerils { get; set; }
    }

    public class CustomPerils
    {
        public List<PerilsList> PerilsList { get; set; }

        /// <summary>
        /// The name is computed on every read from the Modelo values in PerilsList, using
        /// case-sensitive ordinal equality. Both "HIDRO" and "SISMO" present gives "AMBOS", only
        /// "SISMO" gives "TMP_SISMO", and only "HIDRO" gives "TMP_HIDRO". Neither, including an
        /// empty list, gives an empty string. With only a getter, it is written out when
        /// serializing but never read back from JSON.
        /// </summary>
        public string Name
        {
            get
            {
                bool hidro = PerilsList.FirstOrDefault(i => i.Modelo == "HIDRO") != null;
                bool sismo = PerilsList.FirstOrDefault(i => i.Modelo == "SISMO") != null;
                if (hidro & sismo)
                    return "AMBOS";
                else if (sismo)
                    return "TMP_SISMO";
                else if (hidro)
                    return "TMP_HIDRO";
                else
                    return "";
            }
        }
    }

    public class PerilsList
    {
        public int Id { get; set; }
        public string Modelo { get; set; }
        public string AMEFile { get; set; }
    }

    public class Cartera
    {
        public string FileName { get; set; }
        public TypeFile Type { get; set; }
    }

    public class ItemShape
    {
        public int countryCode { get; set; }
        public string peril { get; set; }
        public string shapefile { get; set; }
    }

    public class ConfigRCoreTools
    {
        /// <summary>
        /// Default options make property matching case-sensitive. Malformed JSON throws
        /// JsonException, and the literal null yields null.
        /// </summary>
        public static ConfigRCore DeserializeConfigRCore(string configRCore)
        {
            return JsonSerializer.Deserialize<ConfigRCore>(configRCore);
        }

        public static string SerializeConfigRCore(ConfigRCore configRCore)
        {
            // Produces multi-line, indented JSON with one property per line.
            var options = new JsonSerializerOptions();
            options.WriteIndented = true;
            options.PropertyNameCaseInsensitive = true;

            return JsonSerializer.Serialize(configRCore, options);
        }

        /// <summary>
        /// Same contract as DeserializeConfigRCore, applied to the reduced form.
        /// </summary>
        public static ConfigRCore_RHMEX DeserializeConfigRCore_RHMEX(string configRCore)
        {
            return JsonSerializer.Deserialize<ConfigRCore_RHMEX>(configRCore);
        }

        public static string SerializeConfigRCore_RHMEX(ConfigRCore_RHMEX configRCore)
        {
            var options = new JsonSerializerOptions();
            options.WriteIndented = true;
            options.PropertyNameCaseInsensitive = true;

            return JsonSerializer.Serialize(configRCore, options);
        }

    }
}
