// Stand-in for ShapefileDataReader of the package NetTopologySuite.IO.ShapeFile, which is not served
// here. Only the members that part 022 calls; the shapefile is read by
// NetTopologySuite.IO.Esri.Shapefile. Linked as source into the projects that use it. As in the
// package, ordinal 0 is the shape and the attribute fields follow from 1.
using NetTopologySuite.Geometries;
using NetTopologySuite.IO.Esri;
using NetTopologySuite.IO.Esri.Shapefiles.Readers;

namespace NetTopologySuite.IO
{
    public class ShapefileDataReader : System.IDisposable
    {
        private readonly string _archivo;
        private readonly GeometryFactory _factory;
        private ShapefileReader _reader;

        public ShapefileDataReader(string filename, GeometryFactory geometryFactory)
        {
            _archivo = filename;
            _factory = geometryFactory;
            _reader = Shapefile.OpenRead(filename);
        }

        public Geometry Geometry { get; private set; }

        public bool Read()
        {
            while (_reader.Read(out bool deleted))
            {
                if (deleted) continue;
                Geometry = _factory == null ? _reader.Geometry : _factory.CreateGeometry(_reader.Geometry);
                return true;
            }
            Geometry = null;
            return false;
        }

        /// <summary>
        /// Goes back before the first record.
        /// </summary>
        public void Reset()
        {
            _reader.Dispose();
            _reader = Shapefile.OpenRead(_archivo);
            Geometry = null;
        }

        public string GetString(int i) => i == 0 ? Geometry?.AsText() : _reader.Fields[i - 1].Value?.ToString();

        public void Dispose() => _reader.Dispose();
    }
}
