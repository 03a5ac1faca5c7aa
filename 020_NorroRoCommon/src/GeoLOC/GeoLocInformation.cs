/*
 * Reports a geolocation job's progress: total and current item counts, a key and a status message.
 */
namespace NorroRo.Common.GeoLOC
{
    public class GeoLocInformation
    {
        public int TotalItems { get; set; }
        public int ActualItems { get; set; }
        public string KeyValue { get; set; }
        public string StatusMessage { get; set; }
    }
}
