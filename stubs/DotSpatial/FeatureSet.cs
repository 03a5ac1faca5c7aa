// Stand-in for DotSpatial.Data and GeoAPI.Geometries (not served here): only the members that part
// 019's result readers call. The shapefile is read by NetTopologySuite.IO.Esri.Shapefile.
using System.Collections.Generic;
using System.Data;
using GeoAPI.Geometries;
using NetTopologySuite.IO.Esri;

namespace DotSpatial.Data
{
    public interface IFeature
    {
        /// <summary>The feature's row of the attribute table, once FillAttributes has run.</summary>
        DataRow DataRow { get; }
        IGeometry Geometry { get; }
    }

    public interface IFeatureSet
    {
        DataTable DataTable { get; }
        List<IFeature> Features { get; }
        void FillAttributes();
    }

    /// <summary>
    /// The shapes and the attribute (.dbf) table of one shapefile.
    /// </summary>
    public class FeatureSet : IFeatureSet
    {
        private readonly List<object[]> valores = new List<object[]>();
        private readonly List<string> campos = new List<string>();

        public DataTable DataTable { get; } = new DataTable();
        public List<IFeature> Features { get; } = new List<IFeature>();

        public static IFeatureSet OpenFile(string fileName)
        {
            var featureSet = new FeatureSet();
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
                    featureSet.Features.Add(new Feature(featureSet, featureSet.Features.Count, new Geometry(reader.Geometry)));
                }
            }
            return featureSet;
        }

        /// <summary>
        /// Loads the attribute table: one column per field, one row per feature (null values as
        /// DBNull).
        /// </summary>
        public void FillAttributes()
        {
            if (DataTable.Columns.Count > 0) return;
            foreach (var campo in campos)
                DataTable.Columns.Add(campo, typeof(object));
            foreach (var row in valores)
                DataTable.Rows.Add(System.Array.ConvertAll(row, v => v ?? System.DBNull.Value));
        }

        private class Feature : IFeature
        {
            private readonly FeatureSet set;
            private readonly int index;

            public Feature(FeatureSet set, int index, IGeometry geometry)
            {
                this.set = set;
                this.index = index;
                Geometry = geometry;
            }

            public DataRow DataRow => set.DataTable.Rows.Count > index ? set.DataTable.Rows[index] : null;
            public IGeometry Geometry { get; }
        }
    }
}

namespace GeoAPI.Geometries
{
    public interface IGeometry
    {
        NetTopologySuite.Geometries.Point Centroid { get; }
    }

    internal class Geometry : IGeometry
    {
        private readonly NetTopologySuite.Geometries.Geometry geometry;

        public Geometry(NetTopologySuite.Geometries.Geometry geometry)
        {
            this.geometry = geometry;
        }

        public NetTopologySuite.Geometries.Point Centroid => geometry.Centroid;
    }
}
