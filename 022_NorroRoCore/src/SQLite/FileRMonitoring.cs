namespace NorroRo.Core.SQLite
{
    /// <summary>
    /// Archivo que se enviara para crear la cartera al sqlite
    /// </summary>
    public class FileRMonitoring
    {
        /// <summary>
        /// Temporary Access file that ImportaAccessSqlite deletes after use.
        /// </summary>
        public string Path_temp_file { get; internal set; }
    }
}
