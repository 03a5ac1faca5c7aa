/*
 * Mirrors a GeoJSON FeatureCollection whose feature properties are AnalisisRegistroViewModel
 * records. Each geometry holds one flat coordinate list, the shape of a single position.
 */
namespace NorroRo.Common
{
    using NorroRo.Common.ViewsModels;
    using System;
    using System.Collections.Generic;

    public class FeaturesResponse
    {
        public String type { get; set; }
        public List<FeatureQuery> features { get; set; }

    }

    public class FeatureQuery
    {
        public String type { get; set; }
        public AnalisisRegistroViewModel properties { get; set; }
        public GeometryQuery geometry { get; set; }
    }

    public class GeometryQuery
    {
        public String type { get; set; }
        public List<double> coordinates { get; set; }
    }
}
