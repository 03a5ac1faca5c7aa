// Stand-in for GeolocDLL.Geoloc: the outside geocoding service (address to coordinates and back,
// with a key and a daily quota) is not reachable here. It answers every request without calling
// anything: each entry comes back in the result table with what the request itself gives and the
// marker "*" (not found) where the service would have filled a coordinate.
using System.Data;

namespace GeolocDLL
{
    public class Geoloc
    {
        private int _resultados;
        private int _nulos;
        private int _peticiones;

        /// <summary>
        /// Whether the service still takes requests today; the stand-in has no quota.
        /// </summary>
        public bool ObtenerStatusAPI() => true;

        /// <summary>
        /// Addresses to coordinates. informacion is n rows of {ID, address}.
        /// </summary>
        public DataTable FuncObtenerCoordenadasGoogle(string[,] informacion, bool mexico, string key)
        {
            DataTable tabla = NuevaTabla();
            for (int i = 0; i < informacion.GetLength(0); i++)
            {
                tabla.Rows.Add(informacion[i, 0], informacion[i, 1], "*", "*", "", "", "", "", "", "", mexico ? "México" : "", "0");
                _peticiones++;
                _nulos++;
            }
            return tabla;
        }

        /// <summary>
        /// Coordinates to addresses. informacion is n rows of {ID, "latitude,longitude"}.
        /// </summary>
        public DataTable FuncObtenerDireccionGoogle(string[,] informacion, string key, bool mexico)
        {
            DataTable tabla = NuevaTabla();
            for (int i = 0; i < informacion.GetLength(0); i++)
            {
                string[] coordenadas = (informacion[i, 1] ?? "").Split(',');
                string latitud = coordenadas.Length == 2 ? coordenadas[0].Trim() : "*";
                string longitud = coordenadas.Length == 2 ? coordenadas[1].Trim() : "*";
                tabla.Rows.Add(informacion[i, 0], "", latitud, longitud, "", "", "", "", "", "", mexico ? "México" : "", "0");
                _peticiones++;
                if (coordenadas.Length == 2) _resultados++; else _nulos++;
            }
            return tabla;
        }

        /// <summary>
        /// Counts of the last requests: results, not found, requests, requests sent to the service.
        /// </summary>
        public string[] ObtenerDatos() => new[] { _resultados.ToString(), _nulos.ToString(), _peticiones.ToString(), "0" };

        private static DataTable NuevaTabla()
        {
            DataTable tabla = new DataTable("Resultados");
            foreach (string columna in new[] { "ID", "Direccion", "Latitud", "Longitud", "Calle", "Numero", "Colonia", "CP", "Localidad", "Estado", "Pais", "Confiabilidad" })
                tabla.Columns.Add(columna, typeof(string));
            return tabla;
        }
    }
}
