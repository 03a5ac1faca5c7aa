/*
 * Reads every feature of a shapefile with the NetTopologySuite Esri reader and splits each
 * geometry into its parts. Each polygon part is written as GeoJSON [x, y] rings, exterior first,
 * through GeoJsonClass serialization. A missing file or any failure gives a false GenericResponse
 * instead of an exception.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Extensions.Logging;
using NetTopologySuite.IO.Esri;

namespace NorroRo.Common
{
    /// <summary>
    /// Turns a zone-grouping shapefile into GeoJSON (GeoJsonClass): one Polygon feature per
    /// polygon, with the shape's attributes as its properties.
    /// </summary>
    public class ShapeToGeoJson
    {
        private readonly ILogger logger;

        public ShapeToGeoJson(ILogger logger)
        {
            this.logger = logger;
        }

        /// <summary>
        /// Writes the GeoJSON to outPath when one is given; the text is also returned in RawData.
        /// </summary>
        public GenericResponse GeneraGeoJSON(string shapeFile, RAMO ramo, string outPath)
        {
            try
            {
                // A missing file returns a failure response without throwing, so nothing is logged
                // for it.
                if (!File.Exists(shapeFile))
                    return new GenericResponse(false, $"No existe el archivo {shapeFile}.");

                var geoJson = new GeoJsonClass { type = "FeatureCollection", features = new List<Feature>() };
                foreach (var shape in Shapefile.ReadAllFeatures(shapeFile))
                {
                    // The attribute dictionary is built once per shape and shared by every feature
                    // made from its parts. A multipolygon with three parts gives three features
                    // that refer to the same dictionary.
                    var properties = shape.Attributes.GetNames().ToDictionary(n => n, n => shape.Attributes[n]);
                    var geometry = shape.Geometry;
                    // NumGeometries is 1 for a simple polygon and the part count for a
                    // multipolygon. Parts that are not polygons are skipped, so a shapefile of
                    // lines or points gives an empty FeatureCollection.
                    for (int g = 0; g < geometry.NumGeometries; g++)
                    {
                        if (geometry.GetGeometryN(g) is not NetTopologySuite.Geometries.Polygon polygon) continue;
                        // GeoJSON polygon coordinates list the exterior ring first and then each
                        // hole in order.
                        var rings = new List<List<List<object>>> { Ring(polygon.ExteriorRing) };
                        rings.AddRange(polygon.InteriorRings.Select(Ring));
                        geoJson.features.Add(new Feature
                        {
                            type = "Feature",
                            geometry = new Geometry { type = "Polygon", coordinates = rings },
                            properties = properties
                        });
                    }
                }

                var json = GeoJsonClass.SerializeGeoJson(geoJson);
                // With a null or empty outPath nothing is written to disk, but the JSON is still
                // returned.
                if (!string.IsNullOrEmpty(outPath))
                    File.WriteAllText(outPath, json);

                return new GenericResponse(true, "Se generó el GeoJSON de la zona.") { RawData = json };
            }
            catch (Exception ex)
            {
                // The logger may be null; the null-conditional call then skips logging.
                logger?.LogError(ex, "GeneraGeoJSON");
                return new GenericResponse(false, "No se pudo convertir el Shape a GeoJSON.");
            }
        }

        private static List<List<object>> Ring(NetTopologySuite.Geometries.LineString ring)
        {
            // Only X and Y are kept, so any Z or M value of a coordinate is dropped.
            return ring.Coordinates.Select(c => new List<object> { c.X, c.Y }).ToList();
        }
    }
}
