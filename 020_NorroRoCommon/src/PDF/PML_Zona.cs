/*
 * PML values for one state and integer ZAGR, stored as a list of year and string value pairs.
 */
using System.Collections.Generic;

namespace NorroRo.Common.PDF
{
    public class PML_Zona
    {
        public string Estado { get; set; }
        public int ZAGR { get; set; }
        public List<ItemPML> Valores { get; set; }
    }

    public class ItemPML
    {
        public int Anio { get; set; }
        public string Value { get; set; }
    }
}
