/*
 * Report section data: a list of SumasAsegurables rows and a totals row, a results total as text,
 * and a filter name. It also holds two filter values, each with its own double total and
 * percentage, a record percentage, and a name and label.
 */
using System.Collections.Generic;

namespace NorroRo.Common.PDF
{
    public class Conceptos
    {
        public List<SumasAsegurables> SumasAsegurables { get; set; }
        public SumasAsegurables Totales { get; set; }
        public string Total_Resultados { get; set; }
        public double Total_Filtro_1 { get; set; }
        public double Total_Filtro_2 { get; set; }
        public string Filtro { get; set; }
        public double Porcentaje { get; set; }
        public double Porcentaje_2 { get; set; }
        public double Porcentaje_Registros { get; set; }
        public string Value_Filtro { get; set; }
        public string Value_Filtro_2 { get; set; }
        public string Name { get; set; }
        public string Label { get; set; }
    }
}
