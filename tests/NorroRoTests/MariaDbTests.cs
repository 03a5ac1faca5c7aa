/*
 * Imports a non-valued-risk SQLite portfolio into MariaDB through CarteraService and checks the
 * stored policies, items and decimal amounts. The constructor sets NORRORO_DB_SERVER to MYSQL and
 * creates a uniquely named database with EnsureCreated. Dispose drops that database and restores
 * the culture and variable saved in the fields. Because the variable holds for the whole process,
 * the collection turns parallel runs off.
 */
using System.Globalization;
using Microsoft.Data.Sqlite;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Core.Services;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using WELTEZO.WebAuth.Models.Entities;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// Runs alone: it names the platform's database server (NORRORO_DB_SERVER=MYSQL) for the whole process.
    /// </summary>
    [CollectionDefinition(nameof(ServidorMariaDb), DisableParallelization = true)]
    public class ServidorMariaDb { }

    /// <summary>
    /// The platform's database on the MariaDB server named by NORRORO_MYSQL, through the provider
    /// the web host (047) registers for MYSQL: a portfolio file imported as on PostgreSQL, by
    /// 023's MySQL inserts.
    /// </summary>
    [Collection(nameof(ServidorMariaDb))]
    public class MariaDbTests : IDisposable
    {
        /// <summary>
        /// NORRORO_MYSQL, when set, replaces the built-in connection string; a database name is
        /// appended for each test.
        /// </summary>
        private static readonly string Servidor = Environment.GetEnvironmentVariable("NORRORO_MYSQL") ?? "Server=127.0.0.1;Port=53306;User=norroro";
        /// <summary>
        /// Saved so Dispose can put back the previous value; a null leaves the variable unset
        /// again.
        /// </summary>
        private readonly string servidorAntes = Environment.GetEnvironmentVariable("NORRORO_DB_SERVER");
        private readonly CultureInfo culturaAntes = CultureInfo.CurrentCulture;
        /// <summary>
        /// A GUID in the name keeps the SQLite files of different runs apart.
        /// </summary>
        private readonly string archivo = Path.Combine(Path.GetTempPath(), $"norroro_{Guid.NewGuid():N}.db");
        private readonly ApplicationDbContext contexto;

        public MariaDbTests()
        {
            Environment.SetEnvironmentVariable("NORRORO_DB_SERVER", "MYSQL");
            // A new GUID per instance gives each test its own database, which Dispose drops with
            // EnsureDeleted.
            contexto = new ApplicationDbContext(new DbContextOptionsBuilder<ApplicationDbContext>().UseMySQL($"{Servidor};Database=norroro_{Guid.NewGuid():N}").Options);
            // The schema as the host's start makes it (DbInitializer: EnsureCreated).
            contexto.Database.EnsureCreated();
        }

        public void Dispose()
        {
            CultureInfo.CurrentCulture = culturaAntes;
            contexto.Database.EnsureDeleted();
            contexto.Dispose();
            // Clearing the pools releases the SQLite file so File.Delete can remove it.
            SqliteConnection.ClearAllPools();
            File.Delete(archivo);
            Environment.SetEnvironmentVariable("NORRORO_DB_SERVER", servidorAntes);
        }

        [Fact]
        public async Task PortfolioFileIsImportedWithItsPoliciesAndLocations()
        {
            // Under a culture whose decimal separator is a comma, the amounts keep their decimals.
            CultureInfo.CurrentCulture = new CultureInfo("es-ES");
            var usuario = new AppUser { UserName = "eva", Nombre = "Eva" };
            contexto.Users.Add(usuario);
            // The portfolio is saved first, owned by the new user, so the import can attach
            // policies to its CarteraId.
            var cartera = new TB_Cartera { Cartera = "Cartera RNV", TipoCartera = TIPO_CARTERA.RNV, AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Moneda = TIPO_MONEDA.PESOS, Estatus = ESTATUS.ACTIVO };
            contexto.TB_Cartera.Add(cartera);
            contexto.SaveChanges();
            // The seventh to ninth values of each row carry the amounts checked at the end, with
            // fractions such as 500,000.5 and 0.5.
            byte[] datos = CoreServiciosTests.CarteraRNV(archivo,
                new object[] { 1, "R-1", 3, 12, "2024-01-01", "2025-01-01", 500_000.5, 1_200.25, 0.5 },
                new object[] { 2, "R-2", 4, 7, "2024-01-01", "2025-01-01", 300_000, 600, 50 });

            DataBaseResponse importada = await new CarteraService(NullLogger.Instance, contexto).ImportaCartera(cartera, usuario.Id, datos, TYPE_FILE.SQLITE);

            Assert.Equal(DataBaseState.OK, importada.dataBaseState);
            // Clearing the tracker makes the queries read what the database stored instead of
            // entities already in memory.
            contexto.ChangeTracker.Clear();
            Assert.Equal(new[] { "R-1", "R-2" }, contexto.TB_Poliza.Where(i => i.CarteraId == cartera.CarteraId).Select(i => i.NumPoliza).OrderBy(i => i).ToArray());
            Assert.Equal(2, contexto.TB_Inciso.Count(i => i.Poliza.CarteraId == cartera.CarteraId));
            var inciso = contexto.TB_Inciso.Single(i => i.Poliza.NumPoliza == "R-1" && i.Poliza.CarteraId == cartera.CarteraId);
            // Row R-1's 500,000.5, 1,200.25 and 0.5 come back unrounded in these three columns
            // despite the comma-decimal culture.
            Assert.Equal((500_000.5, 1_200.25, 0.5), (inciso.INM_VALOR_ASEGURABLE, inciso.CONT_VALOR_ASEGURABLE, inciso.PORCENTAJE_RETENCION));
        }
    }
}
