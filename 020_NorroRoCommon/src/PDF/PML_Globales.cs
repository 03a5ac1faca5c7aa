/*
 * Per-year PML figures for total and retained amounts, each kept as a display string, a _Real
 * double and a _P double.
 */
namespace NorroRo.Common.PDF
{
    public class PML_Globales
    {
        public int Anio { get; set; }

        public string PML_Total { get; set; }
        public double PML_Total_Real { get; set; }
        public double PML_Total_P { get; set; }

        public string PML_Retenida { get; set; }

        public double PML_Retenida_Real { get; set; }
        public double PML_Retenida_P { get; set; }
    }
}
