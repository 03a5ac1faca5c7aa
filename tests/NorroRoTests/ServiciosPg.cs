/*
 * A base class for tests that run services against a database. Its constructor creates and
 * migrates a PostgreSQL database with a unique name, saves one user, and builds a configuration
 * whose TMP_SISTEMA and PATM point inside a temporary directory. It also places an empty file with
 * the engine's executable name under PATM/1. Dispose waits for any process a queue row recorded,
 * then drops the database, clears SQLite pools and removes the directory. Derived classes use the
 * protected fields.
 */
using System.Diagnostics;
using Microsoft.Data.Sqlite;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;
using NorroRo.Database.Models;
using WELTEZO.WebAuth.Models.Entities;

namespace NorroRoTests
{
    /// <summary>
    /// A database of its own on the PostgreSQL server named by NORRORO_PG, a user, the settings a
    /// host gives the services (TMP_SISTEMA, PATM) and an engine copy under PATM.
    /// </summary>
    public abstract class ServiciosPg : IDisposable
    {
        /// <summary>
        /// Falls back to a local server on port 55432; each instance adds its own database name.
        /// </summary>
        private static readonly string Servidor = Environment.GetEnvironmentVariable("NORRORO_PG") ?? "Host=127.0.0.1;Port=55432;Username=postgres";
        protected readonly string dir = Directory.CreateTempSubdirectory("norroro-cotiza").FullName;
        protected readonly ApplicationDbContext contexto;
        protected readonly IConfiguration configuracion;
        protected readonly AppUser usuario = new AppUser { UserName = "luis", Nombre = "Luis" };

        static ServiciosPg()
        {
            AppContext.SetSwitch("Npgsql.EnableLegacyTimestampBehavior", true);
            Environment.SetEnvironmentVariable("NORRORO_DB_SERVER", "POSTGRESQL");
        }

        protected ServiciosPg()
        {
            // The GUID keeps every instance's database separate.
            contexto = new ApplicationDbContext(new DbContextOptionsBuilder<ApplicationDbContext>().UseNpgsql($"{Servidor};Database=norroro_{Guid.NewGuid():N}").Options);
            contexto.Database.Migrate();
            contexto.Users.Add(usuario);
            contexto.SaveChanges();
            configuracion = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
            {
                ["TMP_SISTEMA"] = Path.Combine(dir, "tmp"),
                ["PATM"] = Path.Combine(dir, "PATM"),
            }).Build();
            // The executable file is empty: only its name and place under PATM/1 are provided, not
            // a runnable program.
            Directory.CreateDirectory(Path.Combine(dir, "PATM", "1"));
            File.WriteAllText(Path.Combine(dir, "PATM", "1", "Sistema R.exe"), "");
        }

        public void Dispose()
        {
            // Waits up to 30 seconds for the process of each queue row's ProcesoPID, so it has
            // ended before its files are deleted. GetProcessById throws ArgumentException when no
            // such process is running, and that case is skipped.
            foreach (var cola in contexto.TB_Queue.AsNoTracking().ToList())
                try { using var proceso = Process.GetProcessById(cola.ProcesoPID); proceso.WaitForExit(30000); } catch (ArgumentException) { }
            contexto.Database.EnsureDeleted();
            contexto.Dispose();
            SqliteConnection.ClearAllPools();
            Directory.Delete(dir, true);
        }
    }
}
