/*
 * Builds the engine's command-line argument string from the inherited configuration values, adding
 * the optional paths only when they are set.
 */
using System;

namespace NorroRo.Calculo.CustomCalculo
{
    public class PlusConfig : ConfigCalculo
    {

        public override string BuildArguments()
        {
            string[] parametros = new string[]
            {
                               Ramo,
                               FechaCorte,
                               TipoCartera,
                               $@"""{RutaResultados}""",
                               $@"""{RutaBaseXML }""",
            };

            // RutaBaseXML2 and RutaEscenario are each added quoted only when non-empty, and Trim
            // drops the trailing space left when RutaEscenario is absent.
            return (String.Join(" ", parametros) + " " +
                    (string.IsNullOrEmpty(RutaBaseXML2) ? "" : $@"""{RutaBaseXML2}"" ") +
                    (string.IsNullOrEmpty(RutaEscenario) ? "" : $@"""{RutaEscenario}""")).Trim();
        }
    }
}
