/*
 * Holds one PML row: a period, a float probability, and total, gross and retained double amounts.
 */
namespace NorroRo.Common.Evaluacion
{
    public class PML_Info
    {
        public int Periodo { get; set; }
        public float Probabilidad { get; set; }
        public double PML_Total { get; set; }
        public double PML_Bruto { get; set; }
        public double PML_Retenido { get; set; }
    }
}
