using System;
using System.IO;

namespace NorroRo.Calculo.CustomCalculo
{
    public class RHMexConfig : ConfigCalculo
    {
        /// <summary>
        /// The four file names sit in the result folder, so a null RutaResultados makes
        /// Path.Combine throw.
        /// </summary>
        public string Nombre_Resultados => Path.Combine(RutaResultados, "Resultados001.xml"); 
        public string Nombre_Error01 => Path.Combine(RutaResultados, "2Error001.txt");
        public string Nombre_Error02 => Path.Combine(RutaResultados, "Error001.txt");
        public string Nombre_Error03 => Path.Combine(RutaResultados, "indicadorError001.txt");

        public override string BuildArguments()
        {
            // Positional order for the engine; the error files go in as 02, 01, 03, not by name
            // order.
            string[] parametros = new string[]
            {

                               FechaCorte,
                               TipoCartera,
                               Nombre_Resultados,
                               Nombre_Error02,
                               Nombre_Error01,
                               Nombre_Error03,
                               RutaBaseXML ,
                               RutaBaseXML2
                };

            // Paths are not quoted here, so a path containing spaces splits into extra arguments.
            return String.Join(" ", parametros).Trim();
        }
    }
}
