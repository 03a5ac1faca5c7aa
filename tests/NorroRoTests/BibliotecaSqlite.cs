using System.Runtime.CompilerServices;

namespace NorroRoTests
{
    /// <summary>
    /// The tests' process takes SQLite as the web host (047) takes it, Debian's libsqlite3, from
    /// its start: the one SQLite library in the process for every test.
    /// </summary>
    internal static class BibliotecaSqlite
    {
        [ModuleInitializer]
        internal static void Inicia() => SQLitePCL.raw.SetProvider(new SQLitePCL.SQLite3Provider_sqlite3());
    }
}
