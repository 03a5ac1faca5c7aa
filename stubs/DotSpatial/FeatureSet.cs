// Stand-in for DotSpatial.Data and GeoAPI.Geometries (not served here): only the members that
// part 019's result readers and part 025's maps call. The shapefile is read by
// NetTopologySuite.IO.Esri.Shapefile, and a feature's geometry is NetTopologySuite's own.
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using GeoAPI.Geometries;
using NetTopologySuite.IO.Esri;
using NtsGeometry = NetTopologySuite.Geometries.Geometry;

namespace DotSpatial.Data
{
    public interface IFeature
    {
        /// <summary>The feature's row of the attribute table (loaded on first read).</summary>
        DataRow DataRow { get; }
        NtsGeometry Geometry { get; }
        /// <summary>The feature's parts (rings, lines or points) as the shapefile stores them.</summary>
        ShapeRange ShapeIndex { get; }
    }

    public interface IFeatureSet
    {
        DataTable DataTable { get; }
        List<IFeature> Features { get; }
        /// <summary>The extent of all the features.</summary>
        Extent Extent { get; }
        /// <summary>One shape range a feature, in the order of Features.</summary>
        List<ShapeRange> ShapeIndices { get; }
        void FillAttributes();
    }

    /// <summary>
    /// The shapes and the attribute (.dbf) table of one shapefile.
    /// </summary>
    public class FeatureSet : IFeatureSet
    {
        private readonly List<object[]> valores = new List<object[]>();
        private readonly List<string> campos = new List<string>();
        private DataTable tabla;

        public DataTable DataTable
        {
            get
            {
                FillAttributes();
                return tabla;
            }
        }
        public List<IFeature> Features { get; } = new List<IFeature>();
        public Extent Extent { get; private set; }
        public List<ShapeRange> ShapeIndices { get; } = new List<ShapeRange>();

        public static IFeatureSet OpenFile(string fileName)
        {
            var featureSet = new FeatureSet();
            var envelope = new NetTopologySuite.Geometries.Envelope();
            using (var reader = Shapefile.OpenRead(fileName))
            {
                foreach (var field in reader.Fields)
                    featureSet.campos.Add(field.Name);
                while (reader.Read(out bool deleted))
                {
                    if (deleted) continue;
                    var row = new object[featureSet.campos.Count];
                    for (int i = 0; i < row.Length; i++)
                        row[i] = reader.Fields[i].Value;
                    featureSet.valores.Add(row);
                    var feature = new Feature(featureSet, featureSet.Features.Count, reader.Geometry);
                    featureSet.Features.Add(feature);
                    featureSet.ShapeIndices.Add(feature.ShapeIndex);
                    envelope.ExpandToInclude(reader.Geometry.EnvelopeInternal);
                }
            }
            featureSet.Extent = new Extent(envelope);
            return featureSet;
        }

        /// <summary>
        /// Loads the attribute table: one column per field, one row per feature (null values as
        /// DBNull).
        /// </summary>
        public void FillAttributes()
        {
            if (tabla != null) return;
            tabla = new DataTable();
            foreach (var campo in campos)
                tabla.Columns.Add(campo, typeof(object));
            foreach (var row in valores)
                tabla.Rows.Add(System.Array.ConvertAll(row, v => v ?? System.DBNull.Value));
        }

        private class Feature : IFeature
        {
            private readonly FeatureSet set;
            private readonly int index;

            public Feature(FeatureSet set, int index, NtsGeometry geometry)
            {
                this.set = set;
                this.index = index;
                Geometry = geometry;
                ShapeIndex = new ShapeRange(geometry);
            }

            public DataRow DataRow => set.DataTable.Rows[index];
            public NtsGeometry Geometry { get; }
            public ShapeRange ShapeIndex { get; }
        }
    }

    /// <summary>A bounding box.</summary>
    public class Extent
    {
        public Extent(NetTopologySuite.Geometries.Envelope envelope)
        {
            MinX = envelope.MinX;
            MinY = envelope.MinY;
            MaxX = envelope.MaxX;
            MaxY = envelope.MaxY;
        }

        public double MinX { get; }
        public double MinY { get; }
        public double MaxX { get; }
        public double MaxY { get; }
        public Coordinate Center => new Coordinate((MinX + MaxX) / 2, (MinY + MaxY) / 2);
    }

    /// <summary>One feature's shape: its extent and its parts.</summary>
    public class ShapeRange
    {
        public ShapeRange(NtsGeometry geometry)
        {
            Extent = new Extent(geometry.EnvelopeInternal);
            // A polygon's parts are its outer ring followed by its holes, polygon by polygon.
            for (int i = 0; i < geometry.NumGeometries; i++)
            {
                var parte = geometry.GetGeometryN(i);
                if (parte is NetTopologySuite.Geometries.Polygon poligono)
                {
                    Parts.Add(new PartRange(poligono.ExteriorRing.Coordinates));
                    foreach (var hueco in poligono.InteriorRings)
                        Parts.Add(new PartRange(hueco.Coordinates));
                }
                else
                    Parts.Add(new PartRange(parte.Coordinates));
            }
        }

        public Extent Extent { get; }
        public List<PartRange> Parts { get; } = new List<PartRange>();
    }

    /// <summary>The vertices of one part.</summary>
    public class PartRange : IEnumerable<Vertex>
    {
        private readonly List<Vertex> vertices;

        public PartRange(NetTopologySuite.Geometries.Coordinate[] coordinates)
        {
            vertices = coordinates.Select(c => new Vertex(c.X, c.Y)).ToList();
        }

        public int NumVertices => vertices.Count;
        public IEnumerator<Vertex> GetEnumerator() => vertices.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public struct Vertex
    {
        public Vertex(double x, double y)
        {
            X = x;
            Y = y;
        }

        public double X { get; }
        public double Y { get; }
    }

    public static class EnvelopeExtensions
    {
        /// <summary>The lower-left and upper-right corners of an envelope.</summary>
        extension(NetTopologySuite.Geometries.Envelope envelope)
        {
            public Coordinate Minimum => new Coordinate(envelope.MinX, envelope.MinY);
            public Coordinate Maximum => new Coordinate(envelope.MaxX, envelope.MaxY);
        }
    }
}

namespace GeoAPI.Geometries
{
    /// <summary>A point's X and Y, usable wherever NetTopologySuite takes a coordinate.</summary>
    public class Coordinate : NetTopologySuite.Geometries.Coordinate
    {
        public Coordinate(double x, double y) : base(x, y)
        {
        }
    }
}
