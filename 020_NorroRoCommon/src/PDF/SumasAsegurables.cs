/*
 * Report row for one filter value, key or state. It keeps most figures twice: once as a display
 * string, and once as a double suffixed _Real for arithmetic, or as an int for the record count.
 * It covers the record count, the insurable, insured and retained sums with their averages, and
 * the PR_T and PR_R pairs.
 */
namespace NorroRo.Common.PDF
{
    public class SumasAsegurables
    {
        public int Numero_Registros_Real { get; set; }
        public string Numero_Registros { get; set; }
        public string Value_Filtro { get; set; }
        public string Filtro { get; set; }
        public string Clave { get; set; }


        public string CVE { get; set; }
        public string Estado { get; set; }
        public double SumaAsegurable_Real { get; set; }
        public string SumaAsegurable { get; set; }
        public string AVGSumaAsegurabe { get; set; }
        public double AVGSumaAsegurabe_Real { get; set; }

        /// <summary>
        /// Nothing ties a string to its _Real twin, so whoever fills the row has to set both.
        /// </summary>
        public string SumaAsegurada { get; set; }
        public double SumaAsegurada_Real { get; set; }
        public string AVGSumaAsegurada { get; set; }
        public double AVGSumaAsegurada_Real { get; set; }

        public string SumaRetenida { get; set; }
        public double SumaRetenida_Real { get; set; }
        public string AVGSumaRetenida { get; set; }
        public double AVGSumaRetenida_Real { get; set; }

        public string PR_T { get; set; }
        public double PR_T_Real { get; set; }
        public string PR_R { get; set; }
        public double PR_R_Real { get; set; }
    }
}
