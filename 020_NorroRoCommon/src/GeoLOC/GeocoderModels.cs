/*
 * Plain response classes for a geocoding exchange. Three wrap their payload in a property named
 * resp: a list of ID holders, a delete result string, or a list of result items. One holds a
 * Status string. Each result item has int datCP and datID, string address fields from datCatalle
 * to datPais plus datFormattedAddress, datFuente and datExactitud, and latitude and longitude as
 * doubles.
 */
using System.Collections.Generic;

namespace NorroRo.Common.GeoLOC
{
    public class ResponseGeoDir
    {
        public int ID { get; set; }
    }
    public class ResponseGeoDirFile
    {
        public List<ResponseGeoDir> resp { get; set; }
    }
    public class ResponseGeoStatus
    {
        public string Status { get; set; }
    }
    public class ResponseDeleteGeo
    {
        public string resp { get; set; }
    }
    public class ResponseGeoResult
    {
        public List<ResponseItemGeoResult> resp { get; set; }
    }
    public class ResponseItemGeoResult
    {
        public int datCP { get; set; }
        public string datCatalle { get; set; }
        public string datColonia { get; set; }
        public string datEstado { get; set; }
        public string datExactitud { get; set; }
        public string datFormattedAddress { get; set; }
        public string datFuente { get; set; }
        public string datMunicipio { get; set; }
        public string datNumero { get; set; }
        public string datPais { get; set; }
        public int datID { get; set; }
        public double datLatitude { get; set; }
        public double datLongitude { get; set; }
    }
}
