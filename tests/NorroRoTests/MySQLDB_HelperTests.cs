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
    /// 023's MySQL inserts (MySQLDB_Helper) on the MariaDB server named by NORRORO_MYSQL, with
    /// MYSQL named as the platform's database server, as MariaDbTests runs them.
    /// </summary>
    [Collection(nameof(ServidorMariaDb))]
    public class MySQLDB_HelperTests : IDisposable
    {
        private static readonly string Servidor = Environment.GetEnvironmentVariable("NORRORO_MYSQL") ?? "Server=127.0.0.1;Port=53306;User=norroro";
        private readonly string servidorAntes = Environment.GetEnvironmentVariable("NORRORO_DB_SERVER");
        private readonly CultureInfo culturaAntes = CultureInfo.CurrentCulture;
        private readonly string archivo = Path.Combine(Path.GetTempPath(), $"norroro_{Guid.NewGuid():N}.db");
        private readonly ApplicationDbContext contexto;

        public MySQLDB_HelperTests()
        {
            Environment.SetEnvironmentVariable("NORRORO_DB_SERVER", "MYSQL");
            contexto = new ApplicationDbContext(new DbContextOptionsBuilder<ApplicationDbContext>().UseMySQL($"{Servidor};Database=norroro_{Guid.NewGuid():N}").Options);
            contexto.Database.EnsureCreated();
        }

        public void Dispose()
        {
            CultureInfo.CurrentCulture = culturaAntes;
            contexto.Database.EnsureDeleted();
            contexto.Dispose();
            SqliteConnection.ClearAllPools();
            File.Delete(archivo);
            Environment.SetEnvironmentVariable("NORRORO_DB_SERVER", servidorAntes);
        }

        [Fact]
        public async Task AmountsWithDecimalsAreStoredUnderACommaDecimalCulture()
        {
            CultureInfo.CurrentCulture = new CultureInfo("es-ES");
            var usuario = new AppUser { UserName = "eva", Nombre = "Eva" };
            contexto.Users.Add(usuario);
            var cartera = new TB_Cartera { Cartera = "Cartera RNV", TipoCartera = TIPO_CARTERA.RNV, AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Moneda = TIPO_MONEDA.PESOS, Estatus = ESTATUS.ACTIVO };
            contexto.TB_Cartera.Add(cartera);
            contexto.SaveChanges();
            byte[] datos = CoreServiciosTests.CarteraRNV(archivo, new object[] { 1, "R-1", 3, 12, "2024-01-01", "2025-01-01", 500_000.5, 1_200.25, 0.5 });

            DataBaseResponse importada = await new CarteraService(NullLogger.Instance, contexto).ImportaCartera(cartera, usuario.Id, datos, TYPE_FILE.SQLITE);

            Assert.Equal(DataBaseState.OK, importada.dataBaseState);
            contexto.ChangeTracker.Clear();
            var inciso = contexto.TB_Inciso.Single(i => i.Poliza.CarteraId == cartera.CarteraId);
            Assert.Equal((500_000.5, 1_200.25, 0.5), (inciso.INM_VALOR_ASEGURABLE, inciso.CONT_VALOR_ASEGURABLE, inciso.PORCENTAJE_RETENCION));
        }
    }
}
