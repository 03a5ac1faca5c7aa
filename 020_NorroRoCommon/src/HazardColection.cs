/*
 * Groups hazard display settings into two lists, Sismo and Hidro, and converts the group to and
 * from compact JSON. Each Hazard pairs a configuration id with a maximum value, a label and a
 * color scale.
 */
namespace NorroRo.Common
{
    using System.Collections.Generic;
    using System.Text.Json;

    public class HazardColection
    {
        public List<Hazard> Sismo { get; set; }
        public List<Hazard> Hidro { get; set; }

        /// <summary>
        /// Uses default options, so the JSON must name Sismo and Hidro with exactly this casing.
        /// </summary>
        public static HazardColection DeserializeHazards(string hazards)
        {
            return JsonSerializer.Deserialize<HazardColection>(hazards);
        }

        public static string SerializeHazards(HazardColection hazards)
        {
            var options = new JsonSerializerOptions();
            options.WriteIndented = false;

            return JsonSerializer.Serialize(hazards, options);
        }


    }
    public class Hazard
    {
        public string IdConf { get; set; }
        public double MaxValue { get; set; }
        public string Label { get; set; }
        public string ColorScale { get; set; }
    }
}
