/*
 * Reads and writes GeoJSON FeatureCollection text. Geometry coordinates are nested three lists
 * deep, which is the shape of Polygon rings. Serialization omits indentation and null properties.
 */
namespace NorroRo.Common
{
    using System.Collections.Generic;
    using System.Text.Json;

    public class GeoJsonClass
    {
        public string type { get; set; }
        public List<Feature> features { get; set; }

        public static GeoJsonClass DeserializeGeoJson(string geoJson)
        {
            return JsonSerializer.Deserialize<GeoJsonClass>(geoJson);
        }

        public static string SerializeGeoJson(GeoJsonClass geoJson)
        {
            var options = new JsonSerializerOptions();
            options.WriteIndented = false;
            options.IgnoreNullValues = true;

            return JsonSerializer.Serialize(geoJson, options);
        }
    }

    public class Geometry
    {
        public string type { get; set; }
        /// <summary>
        /// Because the elements are typed as object, System.Text.Json fills them with JsonElement
        /// values rather than doubles. Values in the properties dictionary behave the same way.
        /// </summary>
        public List<List<List<object>>> coordinates { get; set; }
    }

    public class Feature
    {
        public string type { get; set; }
        public Geometry geometry { get; set; }
        public Dictionary<string, object> properties { get; set; }
    }
}
