using System.Net.Http.Headers;
using System.Reflection;
using Microsoft.Data.Sqlite;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.GeoLOC;
using NorroRo.Core.GeoLOC;
using NorroRo.Core.Services;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using WELTEZO.WebAuth.Models.Entities;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// 022's geocoding (GeoLocService on the GeolocDLL stand-in), on the PostgreSQL server named by
    /// NORRORO_PG.
    /// </summary>
    public class GeoLocResultadoTests : IDisposable
    {
        private static readonly string Servidor = Environment.GetEnvironmentVariable("NORRORO_PG") ?? "Host=127.0.0.1;Port=55432;Username=postgres";
        private const string Monterrey = "Av. Constitución 100, 64000 Monterrey, N.L.";
        private readonly string dir = Directory.CreateTempSubdirectory("norroro-geores").FullName;
        private readonly ApplicationDbContext contexto;

        static GeoLocResultadoTests()
        {
            AppContext.SetSwitch("Npgsql.EnableLegacyTimestampBehavior", true);
            Environment.SetEnvironmentVariable("NORRORO_DB_SERVER", "POSTGRESQL");
        }

        public GeoLocResultadoTests()
        {
            contexto = new ApplicationDbContext(new DbContextOptionsBuilder<ApplicationDbContext>().UseNpgsql($"{Servidor};Database=norroro_{Guid.NewGuid():N}").Options);
            contexto.Database.Migrate();
        }

        public void Dispose()
        {
            contexto.Database.EnsureDeleted();
            contexto.Dispose();
            Directory.Delete(dir, true);
        }

        [Fact]
        public async Task EachLocationIsSavedUnderItsOwnAddressAndFoundAgain()
        {
            var servicio = new GeoLocService(NullLogger<BaseService>.Instance, contexto);
            await servicio.ProcesoResultado(new RequestGeoLoc { Direccion = true, Mexico = true, Informacion = new string[,] { { "1", "Jalisco, México" }, { "2", Monterrey } } }, "ana");

            var otraVez = await servicio.ProcesoResultado(new RequestGeoLoc { Direccion = true, Mexico = true, Informacion = new string[,] { { "1", Monterrey } } }, "ana", true);

            Assert.Equal("Nuevo León", Assert.Single(otraVez.Resultados).Estado);
            Assert.Equal(2, contexto.TB_Localizacion.Count());
            Assert.Equal(2, (await new ConfigurationService(NullLogger<BaseService>.Instance, contexto).GetTotalInfoGeoloc()).ActualItems);
        }

        [Fact]
        public async Task AWorkbookWithAnEmptyAddressSendsOnlyTheFilledRows()
        {
            // A workbook as the OleDb stand-in reads one: a sheet Hoja1 with its DIRECCION column.
            string libro = Path.Combine(dir, "direcciones.xlsx");
            using (var conexion = new SqliteConnection($"Data Source={libro};Pooling=False"))
            {
                conexion.Open();
                using var comando = conexion.CreateCommand();
                comando.CommandText = $"CREATE TABLE Hoja1 (DIRECCION TEXT); INSERT INTO Hoja1 VALUES ('Jalisco, México'), (NULL), ('{Monterrey}');";
                comando.ExecuteNonQuery();
            }

            var respuesta = await new GeoLocService(NullLogger<BaseService>.Instance, contexto).ProcessFile(new MemoryStream(File.ReadAllBytes(libro)), "ana");

            Assert.True(respuesta.Success, respuesta.Mensaje);
            string archivo = Path.Combine(Path.GetTempPath(), System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(respuesta.Mensaje)));
            string[] lineas = File.ReadAllLines(archivo);
            File.Delete(archivo);
            Assert.Equal(new[] { "\"1\"", "\"2\"" }, lineas.Skip(1).Select(l => l.Split(',')[0]));
            Assert.Equal(2, contexto.TB_Localizacion.Count());
        }
    }

    /// <summary>ApiGeoLocService's client is static: its tests run apart from each other.</summary>
    [CollectionDefinition(nameof(ClienteGeoloc), DisableParallelization = true)]
    public class ClienteGeoloc { }

    /// <summary>
    /// 022's ApiGeoLocService against the GEOLOC stand-in that ApiGeoLocServiceTests starts,
    /// behind the MODULO_GEOLOC licence check as that test begins.
    /// </summary>
    [Collection(nameof(ClienteGeoloc))]
    public class GeoDirTests
    {
        [Fact]
        public async Task AnAddressWithAHashAndAnAmpersandReachesTheServiceWhole()
        {
            using var geoloc = new ApiGeoLocServiceTests();
            var servicio = new ApiGeoLocService(new ConfigurationBuilder().Build(), NullLogger<BaseService>.Instance);
            var cliente = (HttpClient)typeof(ApiGeoLocService).GetField("client", BindingFlags.Static | BindingFlags.NonPublic).GetValue(null);
            cliente.BaseAddress = new Uri(geoloc.uri);
            cliente.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

            int id = (int)(await servicio.GeoDir("Calle Morelos #120 & Hidalgo, Col. Centro, 64000 Monterrey, N.L.", 2)).RawData;

            var lugar = Assert.Single((List<ResponseItemGeoResult>)(await servicio.GetResultGeoDir(2, id)).RawData);
            Assert.Equal(("Monterrey", "Nuevo León"), (lugar.datMunicipio, lugar.datEstado));
        }
    }
}
