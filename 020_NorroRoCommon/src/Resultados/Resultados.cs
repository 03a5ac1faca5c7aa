/*
 * Defines the result payload and its JSON round-trip. Resultado gathers one ResultadoEvaluacion
 * per branch and variant, a scenario result and two message lists. ResultadoTools turns it to and
 * from a JSON string with System.Text.Json. ResultadoEscenario keeps its amounts as strings and
 * exposes currency-formatted copies of them.
 */
using NorroRo.Common.ViewsModels;
using System.Collections.Generic;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace NorroRo.Common.Resultados
{
    /// <summary>
    /// Mensaje para la caja de herramientas de resultados.
    /// </summary>
    public class MensajePATM
    {
        /// <summary>
        /// Mensaje plano que se muestra en caja de herramientas resultados.
        /// </summary>
        public string Mensaje { get; set; }
        /// <summary>
        /// Nivel de alerta que indica el color del mensaje.
        /// </summary>
        public TIPO_MENSAJE Nivel { get; set; }
        /// <summary>
        /// Ramo asociado a la advertencia o error que se obtuvo en los logs.
        /// </summary>
        public RAMO Ramo { get; set; }
    }

    /// <summary>
    /// Both counts default to 0 when they are not set or not present in the source.
    /// </summary>
    public class TotalIncisos
    {
        public int TotalSismo { get; set; }
        public int TotalHidro { get; set; }
    }

    /// <summary>
    /// Default System.Text.Json matching is case-sensitive and has no naming policy, so these
    /// property names must equal the stored JSON keys exactly. Renaming one silently leaves it null
    /// after reading.
    /// </summary>
    public class Resultado
    {
        public ResultadoEvaluacion SISMO { get; set; }
        public ResultadoEvaluacion HIDRO { get; set; }
        public ResultadoEvaluacion RNV { get; set; }
        public ResultadoEscenario ESCENARIO { get; set; }
        public ResultadoEvaluacion CP_SISMO { get; set; }
        public ResultadoEvaluacion FAC_SISMO { get; set; }
        public ResultadoEvaluacion X1_SISMO { get; set; }
        public ResultadoEvaluacion X2_SISMO { get; set; }
        public ResultadoEvaluacion CP_HIDRO { get; set; }
        public ResultadoEvaluacion FAC_HIDRO { get; set; }
        public ResultadoEvaluacion X1_HIDRO { get; set; }
        public ResultadoEvaluacion X2_HIDRO { get; set; }

        public List<MensajePATM> Mensajes { get; set; }
        public List<MensajePATM> MensajesAnalisis { get; set; }

    }

    public class ResultadoTools
    {
        /// <summary>
        /// Uses default options. A JSON null literal returns null, malformed text throws
        /// JsonException, and a null string throws ArgumentNullException.
        /// </summary>
        public static Resultado DeserializeResultados(string info)
        {
            return JsonSerializer.Deserialize<Resultado>(info);
        }

        public static string SerializeResultados(Resultado resultado)
        {
            // Writes compact single-line output. The other options keep their defaults, so unset
            // properties are written as null and getter-only properties are included.
            var options = new JsonSerializerOptions { WriteIndented = false };
            return JsonSerializer.Serialize(resultado, options);
        }
    }

    public class ResultadoEscenario
    {
        /// <summary>
        /// This is true only when all four amount strings are non-empty. It does not check that
        /// they parse, so "abc" counts as a result while the C getters show it as 0.
        /// </summary>
        public bool HasResults =>
            !string.IsNullOrEmpty(ValorAsegurable) && !string.IsNullOrEmpty(ValorRetenido) &&
            !string.IsNullOrEmpty(PerdidaTotal) && !string.IsNullOrEmpty(PerdidaRetenida);

        public string Peligro { get; set; }
        public string Escenario { get; set; }
        public string ValorAsegurable { get; set; }
        public string ValorRetenido { get; set; }
        public string PerdidaTotal { get; set; }
        public string PerdidaRetenida { get; set; }

        public string ValorAsegurableC
        {
            get
            {
                // The TryParse result is ignored. On failure resultado stays 0, so a null or
                // unparsable value shows as zero currency. Parsing and "C2" formatting both follow
                // the current culture; under en-US, "1234.5" becomes "$1,234.50".
                double.TryParse(ValorAsegurable, out double resultado);
                return resultado.ToString("C2");
            }
        }

        public string ValorRetenidoC
        {
            get
            {
                double.TryParse(ValorRetenido, out double resultado);
                return resultado.ToString("C2");
            }
        }

        public string PerdidaTotalC
        {
            get
            {
                double.TryParse(PerdidaTotal, out double resultado);
                return resultado.ToString("C2");
            }
        }

        public string PerdidaRetenidaC
        {
            get
            {
                double.TryParse(PerdidaRetenida, out double resultado);
                return resultado.ToString("C2");
            }
        }
    }
}
