/*
 * Holds nine integer periods in separately named properties, Periodo_1 to Periodo_9, so code reads
 * them by name, not by index; each defaults to zero.
 */
namespace NorroRo.Common.Evaluacion
{
    public class PeriodoRetorno_RQ
    {
        public int Periodo_1 { get; set; }
        public int Periodo_2 { get; set; }
        public int Periodo_3 { get; set; }
        public int Periodo_4 { get; set; }
        public int Periodo_5 { get; set; }
        public int Periodo_6 { get; set; }
        public int Periodo_7 { get; set; }
        public int Periodo_8 { get; set; }
        public int Periodo_9 { get; set; }
    }
}
