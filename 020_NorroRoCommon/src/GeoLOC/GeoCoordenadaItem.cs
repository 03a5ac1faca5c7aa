/*
 * CsvHelper row mapping the Id header to an int and the COORDENADA header to a string.
 */
using CsvHelper.Configuration.Attributes;

namespace NorroRo.Common.GeoLOC
{
    public class GeoCoordenadaItem
    {
        [Name("Id")]
        public int Id { get; set; }
        [Name("COORDENADA")]
        public string COORDENADA { get; set; }
    }
}
