using NorroRo.Common.Evaluacion;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;

namespace NorroRo.Common
{
    /// <summary>
    /// A key kept in the encrypted "StoreKeys" configuration.
    /// </summary>
    public class StoreKeys
    {
        public string Key { get; set; }
        public string Value { get; set; }

        public static string SerializeStoreKeys(List<StoreKeys> keys) => JsonSerializer.Serialize(keys);

        public static List<StoreKeys> DeserializeStoreKeys(string keys) =>
            string.IsNullOrEmpty(keys) ? new List<StoreKeys>() : JsonSerializer.Deserialize<List<StoreKeys>>(keys);
    }

    /// <summary>
    /// The special settings of one evaluation, stored under the key "E_&lt;EvaluacionId&gt;";
    /// pctRet asks for the results to be read with the retention percentage.
    /// </summary>
    public class ConfiguracionEspecial
    {
        public int ConfiguracionId { get; set; }
        public bool pctRet { get; set; }

        public static string Serialize(ConfiguracionEspecial configuracion) => JsonSerializer.Serialize(configuracion);

        public static ConfiguracionEspecial Deserialize(string configuracion) =>
            string.IsNullOrEmpty(configuracion) ? new ConfiguracionEspecial() : JsonSerializer.Deserialize<ConfiguracionEspecial>(configuracion);
    }

    public static class Periodos
    {
        /// <summary>
        /// The return periods (years) a new installation starts with: those the PML tools read.
        /// </summary>
        public static List<Periodo> GetPeriodosDefault() =>
            new[] { 50, 100, 200, 500, 1000, 1500, 2000, 2500 }.Select((anio, i) => new Periodo(i + 1, anio)).ToList();
    }

    /// <summary>
    /// The file found inside an uploaded zip, and its kind.
    /// </summary>
    public class InfoFileImportZip
    {
        public string pathFile { get; set; }
        public TYPE_FILE type { get; set; }
    }

    public class PMLRequest
    {
        public int EvaluacionId { get; set; }
        public int Periodo { get; set; }
        public RAMO Ramo { get; set; }
    }

    public class ResultPML
    {
        public double Total { get; set; }
        public double Retenida { get; set; }
        public double Grow { get; set; }
        public bool ExitoResult { get; set; }
        public string Mensaje { get; set; }
    }

    /// <summary>
    /// A bar chart: Labels[n] names the bar of height Datasets[n].
    /// </summary>
    public class GraficaBarra
    {
        public List<string> Labels { get; set; } = new List<string>();
        public List<double> Datasets { get; set; } = new List<double>();
    }

    /// <summary>
    /// One counted key of a chart, by text or by catalogue number.
    /// </summary>
    public class Item
    {
        public Item() { }
        public Item(string key, double value) { Key_String = key; Value = value; }
        public Item(int key, double value) { Key_Short = (short)key; Value = value; }

        public string Key_String { get; set; }
        public short Key_Short { get; set; }
        public double Value { get; set; }
    }

    /// <summary>
    /// The encrypted login sent by the browser.
    /// </summary>
    public class SecurityWrapperModel
    {
        public string EncryptedMessageJson { get; set; }
    }

    public class AnalyticsRegister
    {
    }

    /// <summary>
    /// RESERVA of a location: 1 keeps it in reserve (left out of the evaluation).
    /// </summary>
    public enum RESERVA_SINO
    {
        NO = 0,
        SI = 1,
        INVALIDO = 2
    }

    /// <summary>
    /// The value a map point is weighted by (ViewPortExtension.Type).
    /// </summary>
    public enum TIPO_COBERTURA
    {
        GLOBAL = 1,
        RETENIDA = 2,
        PML = 3
    }

    /// <summary>
    /// Country codes (ConfigNorroRo.REGION) whose insurers' files carry every column group.
    /// </summary>
    public enum TipoUsoRegion
    {
        ASEGURADORA = 52
    }
}
