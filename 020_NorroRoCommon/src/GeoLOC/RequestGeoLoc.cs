namespace NorroRo.Common.GeoLOC
{
    /// <summary>
    /// Describes a geolocation request: two flags, a search key, a two-dimensional table of
    /// strings, and Min and Max bounds.
    /// </summary>
    public class RequestGeoLoc
    {
        public bool Mexico { get; set; }
        public bool Direccion { get; set; }
        public string Key_Search { get; set; }
        public string[,] Informacion { get; set; }
        public int Min { get; set; }
        public int Max { get; set; }
    }
}
