/*
 * Holds what ImportaAccessSqlite records about an import: TipoCartera, the upper-cased Ramo and
 * the SQLite file path.
 */
namespace NorroRo.Core.SQLite
{
    public class InfoCartera
    {
        public int TipoCartera { get; internal set; }
        public string Ramo { get; internal set; }
        public string Ruta_Cartera_Sqlite { get; internal set; }
    }
}
