/*
 * CsvHelper row mapping the Id header to an int and the DIRECCION header to a string.
 */
using CsvHelper.Configuration.Attributes;

namespace NorroRo.Common.GeoLOC
{
    public class GeoDireccionItem
    {
        [Name("Id")]
        public int Id { get; set; }
        [Name("DIRECCION")]
        public string DIRECCION { get; set; }
    }
}
