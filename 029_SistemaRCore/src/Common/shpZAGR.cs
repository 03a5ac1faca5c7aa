/*
 * Links a country code and a peril to a shapefile name, as listed in Assessment.shapefiles.
 */
using System;

namespace Sistema_R_Core.Common
{
    class shpZAGR
    {
        public int countryCode { get; set; }
        public String peril { get; set; }
        public String shapefile { get; set; }
    }
}
