/*
 * Builds the engine's positional argument string, derives four fixed output file paths inside
 * RutaResultados, and quotes every path that is non-empty.
 */
using System;
using System.IO;

namespace NorroRo.Calculo.CustomCalculo
{
    public class RHMexConfig : ConfigCalculo
    {
        /// <summary>
        /// Each name is recomputed from RutaResultados on every access, so changing that folder
        /// moves all four files.
        /// </summary>
        public string Nombre_Resultados => Path.Combine(RutaResultados, "Resultados001.xml"); 
        public string Nombre_Error01 => Path.Combine(RutaResultados, "2Error001.txt");
        public string Nombre_Error02 => Path.Combine(RutaResultados, "Error001.txt");
        public string Nombre_Error03 => Path.Combine(RutaResultados, "indicadorError001.txt");

        public override string BuildArguments()
        {
            // Positional order for the engine; the error files go in as 02, 01, 03, not by name
            // order. Paths are quoted, so a path with spaces stays one argument.
            string[] parametros = new string[]
            {

                               FechaCorte,
                               TipoCartera,
                               Entrecomilla(Nombre_Resultados),
                               Entrecomilla(Nombre_Error02),
                               Entrecomilla(Nombre_Error01),
                               Entrecomilla(Nombre_Error03),
                               Entrecomilla(RutaBaseXML) ,
                               Entrecomilla(RutaBaseXML2)
                };

            // Join turns a null RutaBaseXML2 into an empty last slot, which leaves a trailing
            // space that Trim removes.
            return String.Join(" ", parametros).Trim();
        }

        /// <summary>
        /// Wraps a path in double quotes, so C:\a b becomes "C:\a b"; null or empty input comes
        /// back unchanged, so no empty quoted argument is produced.
        /// </summary>
        private static string Entrecomilla(string ruta)
        {
            return string.IsNullOrEmpty(ruta) ? ruta : $"\"{ruta}\"";
        }
    }
}
