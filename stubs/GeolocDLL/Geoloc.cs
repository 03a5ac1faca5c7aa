// Stand-in for GeolocDLL.Geoloc: the outside geocoding service (address to coordinates and back,
// with a key and a daily quota) is not reachable here. It calls nothing outside: it looks the
// places up in the gazetteer Localidades.csv shipped beside it (places of Mexico). An address gets
// the most specific place it names (postal code, then municipality or city, then state) and the
// reliability says which level matched (CP, MUNICIPIO, ESTADO); an address that names no known
// place keeps the marker "*" (not found). Coordinates get the nearest place of the gazetteer.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace GeolocDLL
{
    public class Geoloc
    {
        private int _resultados;
        private int _nulos;
        private int _peticiones;

        /// <summary>
        /// A place of the gazetteer; Nombres holds its names in the form Normaliza gives.
        /// </summary>
        private sealed class Lugar
        {
            public string Nivel, CP, Colonia, Localidad, Estado;
            public double Latitud, Longitud;
            public string[] Nombres;
        }

        private static readonly Lazy<List<Lugar>> Lugares = new Lazy<List<Lugar>>(LeeLugares);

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
                Lugar lugar = Busca(informacion[i, 1] ?? "");
                if (lugar == null)
                {
                    tabla.Rows.Add(informacion[i, 0], informacion[i, 1], "*", "*", "", "", "", "", "", "", mexico ? "México" : "", "0");
                    _nulos++;
                }
                else
                {
                    tabla.Rows.Add(informacion[i, 0], Direccion(lugar), Texto(lugar.Latitud), Texto(lugar.Longitud), "", "", lugar.Colonia, lugar.CP, lugar.Localidad, lugar.Estado, "México", lugar.Nivel);
                    _resultados++;
                }
                _peticiones++;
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
                if (coordenadas.Length == 2
                    && double.TryParse(coordenadas[0], NumberStyles.Float, CultureInfo.InvariantCulture, out double latitud)
                    && double.TryParse(coordenadas[1], NumberStyles.Float, CultureInfo.InvariantCulture, out double longitud))
                {
                    Lugar lugar = Cercano(latitud, longitud);
                    tabla.Rows.Add(informacion[i, 0], Direccion(lugar), coordenadas[0].Trim(), coordenadas[1].Trim(), "", "", lugar.Colonia, lugar.CP, lugar.Localidad, lugar.Estado, "México", lugar.Nivel);
                    _resultados++;
                }
                else
                {
                    tabla.Rows.Add(informacion[i, 0], "", "*", "*", "", "", "", "", "", "", mexico ? "México" : "", "0");
                    _nulos++;
                }
                _peticiones++;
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

        /// <summary>
        /// The most specific place the address names: a postal code of the gazetteer, else the
        /// municipality named last (one whose state is named too first), else the state named last.
        /// </summary>
        private static Lugar Busca(string direccion)
        {
            foreach (Match cp in Regex.Matches(direccion, @"\b\d{5}\b"))
            {
                Lugar lugar = Lugares.Value.FirstOrDefault(l => l.Nivel == "CP" && l.CP == cp.Value);
                if (lugar != null)
                    return lugar;
            }

            string texto = Normaliza(direccion);
            var estados = Lugares.Value.Where(l => l.Nivel == "ESTADO")
                .Select(l => (lugar: l, posicion: Posicion(texto, l)))
                .Where(e => e.posicion >= 0).ToList();
            Lugar municipio = Lugares.Value.Where(l => l.Nivel == "MUNICIPIO")
                .Select(l => (lugar: l, posicion: Posicion(texto, l)))
                .Where(m => m.posicion >= 0)
                .OrderByDescending(m => estados.Any(e => e.lugar.Estado == m.lugar.Estado))
                .ThenByDescending(m => m.posicion)
                .Select(m => m.lugar).FirstOrDefault();
            return municipio ?? estados.OrderByDescending(e => e.posicion).Select(e => e.lugar).FirstOrDefault();
        }

        /// <summary>
        /// Where the last of the place's names stands in the normalised address, or -1.
        /// </summary>
        private static int Posicion(string texto, Lugar lugar) => lugar.Nombres.Max(n => texto.LastIndexOf(" " + n + " ", StringComparison.Ordinal));

        /// <summary>
        /// The nearest place; of places at one point (a state at its capital) the most specific.
        /// </summary>
        private static Lugar Cercano(double latitud, double longitud)
        {
            double coseno = Math.Cos(latitud * Math.PI / 180);
            return Lugares.Value.OrderBy(l => Math.Pow(l.Latitud - latitud, 2) + Math.Pow((l.Longitud - longitud) * coseno, 2))
                .ThenBy(l => Array.IndexOf(new[] { "CP", "MUNICIPIO", "ESTADO" }, l.Nivel)).First();
        }

        private static string Direccion(Lugar lugar) =>
            string.Join(", ", new[] { lugar.Colonia, (lugar.CP + " " + lugar.Localidad).Trim(), lugar.Estado, "México" }.Where(p => p != ""));

        private static string Texto(double valor) => valor.ToString(CultureInfo.InvariantCulture);

        /// <summary>
        /// Lower case without accents or dots, every other mark a space, words one space apart,
        /// with a space at each end.
        /// </summary>
        private static string Normaliza(string texto)
        {
            StringBuilder sb = new StringBuilder(" ");
            foreach (char c in texto.Normalize(NormalizationForm.FormD).ToLowerInvariant())
            {
                if (char.IsLetterOrDigit(c))
                    sb.Append(c);
                else if (c != '.' && CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark && sb[sb.Length - 1] != ' ')
                    sb.Append(' ');
            }
            if (sb[sb.Length - 1] != ' ')
                sb.Append(' ');
            return sb.ToString();
        }

        /// <summary>
        /// Localidades.csv: lines starting with # are notes; then a header and one place a line
        /// (Nivel, CP, Colonia, Localidad, Estado, Latitud, Longitud, Otros nombres).
        /// </summary>
        private static List<Lugar> LeeLugares()
        {
            string archivo = Path.Combine(Path.GetDirectoryName(typeof(Geoloc).Assembly.Location), "Localidades.csv");
            return File.ReadLines(archivo, Encoding.UTF8)
                .Where(linea => linea.Trim() != "" && !linea.StartsWith("#"))
                .Skip(1)
                .Select(linea => linea.Split(','))
                .Select(c => new Lugar
                {
                    Nivel = c[0],
                    CP = c[1],
                    Colonia = c[2],
                    Localidad = c[3],
                    Estado = c[4],
                    Latitud = double.Parse(c[5], CultureInfo.InvariantCulture),
                    Longitud = double.Parse(c[6], CultureInfo.InvariantCulture),
                    Nombres = new[] { c[0] == "ESTADO" ? c[4] : c[3] }.Concat(c[7].Split('|', StringSplitOptions.RemoveEmptyEntries))
                        .Select(n => Normaliza(n).Trim()).ToArray(),
                })
                .ToList();
        }
    }
}
