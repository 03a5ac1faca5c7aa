/*
 * Holds a list of ItemTop records with their overall total and retained sums, each as a string and
 * a double, plus a percentage. Each ItemTop describes one record by state, ZAGR, record and policy
 * number, construction type, floors and use, all as strings, with total and retained as doubles.
 */
using System.Collections.Generic;

namespace NorroRo.Common.PDF
{
    public class Top
    {
        public string Total { get; set; }
        public double Total_Real { get; set; }

        public string Retenida { get; set; }
        public double Retenida_Real { get; set; }

        public List<ItemTop> items { get; set; }
        public double Porcentaje { get; set; }
    }

    public class ItemTop
    {
        public string Estado { get; set; }
        public string ZAGR { get; set; }
        public string Num_Reg { get; set; }
        public string Num_Poliza { get; set; }
        public string Tipo_Construc { get; set; }
        public string Num_Pisos { get; set; }
        public string Uso_Inmueb { get; set; }
        public double Total { get; set; }

        public double Retenida { get; set; }
    }
}
