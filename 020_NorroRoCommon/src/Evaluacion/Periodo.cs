/*
 * Holds a period number and year together with six result amounts that are filled in after
 * construction.
 */
namespace NorroRo.Common.Evaluacion
{
    public class Periodo
    {
        /// <summary>
        /// Leaves every property at zero; the second constructor sets only Numero and Anio.
        /// </summary>
        public Periodo()
        {

        }
        public Periodo(int numero, int anio)
        {
            Numero = numero;
            Anio = anio;
        }
        public int Numero { get; set; }
        public int Anio { get; set; }
        #region "Resultados Data"
        public double Total { get; set; }
        public double Retenido { get; set; }
        public double GroundUp { get; set; }
        /// <summary>
        /// The ALL_ amounts are a second set of totals, separate from Total, Retenido and GroundUp
        /// above.
        /// </summary>
        public double ALL_Total { get; set; }
        public double ALL_Retenido { get; set; }
        public double ALL_GroundUp { get; set; }
        #endregion "Resultados Data"
    }
}
