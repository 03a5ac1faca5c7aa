/*
 * Tests geocoding in two ways. GeoLocServiceTests gives each test its own PostgreSQL database,
 * migrated in the constructor and dropped in Dispose. It checks that addresses and coordinates are
 * resolved, written to a CSV whose name comes back Base64-encoded in Mensaje, and stored as
 * TB_Localizacion rows that later requests find again. ApiGeoLocServiceTests starts GeolocApi as a
 * child process on a free loopback port and waits until it accepts connections. It then drives
 * ApiGeoLocService through submitting, polling, fetching, downloading and deleting jobs, and
 * Dispose kills the process. Result files are read and then deleted so the temp folder keeps none.
 */
using System.Diagnostics;
using System.Globalization;
using System.Net;
using System.Net.Http.Headers;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using Microsoft.Data.Sqlite;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Common.GeoLOC;
using NorroRo.Core.GeoLOC;
using NorroRo.Core.Services;
using NorroRo.Database.Models;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// Geocoding through 022's GeoLocService on the GeolocDLL stand-in (its gazetteer of Mexico), on
    /// the PostgreSQL server named by NORRORO_PG.
    /// </summary>
    public class GeoLocServiceTests : IDisposable
    {
        /// <summary>
        /// NORRORO_PG supplies the server part of the connection string, defaulting to a local
        /// server on port 55432; each test appends a database name of its own.
        /// </summary>
        private static readonly string Servidor = Environment.GetEnvironmentVariable("NORRORO_PG") ?? "Host=127.0.0.1;Port=55432;Username=postgres";
        private readonly ApplicationDbContext contexto;
        /// <summary>
        /// Each instance gets its own temporary folder, removed recursively in Dispose.
        /// </summary>
        private readonly string dir = Directory.CreateTempSubdirectory("norroro-geores").FullName;

        /// <summary>
        /// Runs once before any instance. The Npgsql switch keeps the legacy timestamp mapping so
        /// DateTime values of local kind can be stored, and NORRORO_DB_SERVER is set process-wide
        /// before any context is built.
        /// </summary>
        static GeoLocServiceTests()
        {
            AppContext.SetSwitch("Npgsql.EnableLegacyTimestampBehavior", true);
            Environment.SetEnvironmentVariable("NORRORO_DB_SERVER", "POSTGRESQL");
        }

        public GeoLocServiceTests()
        {
            // A GUID-named database per test keeps each test's rows apart; Migrate creates it and
            // applies the schema.
            var opciones = new DbContextOptionsBuilder<ApplicationDbContext>().UseNpgsql($"{Servidor};Database=norroro_{Guid.NewGuid():N}").Options;
            contexto = new ApplicationDbContext(opciones);
            contexto.Database.Migrate();
        }

        public void Dispose()
        {
            // EnsureDeleted drops the per-test database before the context is disposed.
            contexto.Database.EnsureDeleted();
            contexto.Dispose();
            Directory.Delete(dir, true);
        }

        /// <summary>The rows of the CSV that WriteResultado names (Base64 of its name in the temp folder).</summary>
        private static List<string[]> Filas(GenericResponse respuesta)
        {
            // The assertion message is Mensaje, so a failed call shows the service's text.
            Assert.True(respuesta.Success, respuesta.Mensaje);
            string archivo = Path.Combine(Path.GetTempPath(), Encoding.UTF8.GetString(Convert.FromBase64String(respuesta.Mensaje)));
            // Skip(1) drops the header. Each line is quoted fields joined by quote-comma-quote, so
            // trimming the outer quotes and splitting on that separator keeps commas inside a
            // field: the line "1","Jalisco, México" gives 1 and Jalisco, México.
            var filas = File.ReadAllLines(archivo).Skip(1).Select(l => l.Trim('"').Split("\",\"")).ToList();
            File.Delete(archivo);
            return filas;
        }

        [Fact]
        public async Task AddressesGetTheMostSpecificPlaceTheyNameAndCoordinatesTheNearest()
        {
            var servicio = new GeoLocService(NullLogger<BaseService>.Instance, contexto);

            // Three inputs: a full street address, a state alone, and an address the geocoder
            // can't place.
            var direcciones = await servicio.WriteResultado(new RequestGeoLoc
            {
                Direccion = true,
                Mexico = true,
                Informacion = new string[,]
                {
                    { "1", "Av. Constitución 100, Col. Centro, 64000 Monterrey, N.L." },
                    { "2", "Jalisco, México" },
                    { "3", "Calle Falsa 123, Springfield" },
                },
            }, "ana");
            var filas = Filas(direcciones);
            // ID, Direccion, Latitud, Longitud, Calle, Numero, Colonia, CP, Localidad, Estado, Pais, Confiabilidad
            Assert.Equal(3, filas.Count);
            // Precision 1 rounds both values to one decimal, so the expected 25.67 becomes 25.7
            // and any latitude from 25.65 up to 25.75 passes.
            Assert.Equal(25.67, double.Parse(filas[0][2], CultureInfo.InvariantCulture), 1);
            Assert.Equal(-100.31, double.Parse(filas[0][3], CultureInfo.InvariantCulture), 1);
            // Indexes follow the column list above: 7 is CP, 8 Localidad, 9 Estado and 11
            // Confiabilidad. A postal code match reports CP, while the state-only address reports
            // ESTADO.
            Assert.Equal(new[] { "64000", "Monterrey", "Nuevo León", "CP" }, new[] { filas[0][7], filas[0][8], filas[0][9], filas[0][11] });
            Assert.Equal(20.67, double.Parse(filas[1][2], CultureInfo.InvariantCulture), 1);
            Assert.Equal(-103.35, double.Parse(filas[1][3], CultureInfo.InvariantCulture), 1);
            Assert.Equal(new[] { "Jalisco", "ESTADO" }, new[] { filas[1][9], filas[1][11] });
            // Not found: the geocoder's "*" is written as 0.
            Assert.Equal(new[] { "Calle Falsa 123, Springfield", "0", "0", "0" }, new[] { filas[2][1], filas[2][2], filas[2][3], filas[2][11] });
            // Every input, the unfound one included, leaves one TB_Localizacion row, so there are
            // three in all.
            Assert.Equal(3, contexto.TB_Localizacion.Count());

            // With Direccion false, each Informacion value is a latitude,longitude pair that is
            // resolved to the nearest place.
            var coordenadas = await servicio.WriteResultado(new RequestGeoLoc
            {
                Direccion = false,
                Mexico = true,
                Informacion = new string[,] { { "1", "25.745,-100.28" } },
            }, "ana");
            var fila = Assert.Single(Filas(coordenadas));
            Assert.Equal(new[] { "San Nicolás de los Garza", "Nuevo León" }, fila[8..10]);
        }

        [Fact]
        public async Task EachLocationIsSavedUnderItsOwnAddressAndFoundAgain()
        {
            var servicio = new GeoLocService(NullLogger<BaseService>.Instance, contexto);
            await servicio.ProcesoResultado(new RequestGeoLoc { Direccion = true, Mexico = true, Informacion = new string[,] { { "1", "Jalisco, México" }, { "2", "Av. Constitución 100, 64000 Monterrey, N.L." } } }, "ana");

            // Resubmitting an address stored by the first call must reuse its saved location: the
            // table still holds two rows, and GetTotalInfoGeoloc counts the same two.
            var otraVez = await servicio.ProcesoResultado(new RequestGeoLoc { Direccion = true, Mexico = true, Informacion = new string[,] { { "1", "Av. Constitución 100, 64000 Monterrey, N.L." } } }, "ana", true);

            Assert.Equal("Nuevo León", Assert.Single(otraVez.Resultados).Estado);
            Assert.Equal(2, contexto.TB_Localizacion.Count());
            Assert.Equal(2, (await new ConfigurationService(NullLogger<BaseService>.Instance, contexto).GetTotalInfoGeoloc()).ActualItems);
        }

        [Fact]
        public async Task AWorkbookWithAnEmptyAddressSendsOnlyTheFilledRows()
        {
            // A workbook as the OleDb stand-in reads one: a sheet Hoja1 with its DIRECCION column.
            string libro = Path.Combine(dir, "direcciones.xlsx");
            // Pooling=False makes disposing the connection release the file, so it can be read
            // back whole right after.
            using (var conexion = new SqliteConnection($"Data Source={libro};Pooling=False"))
            {
                conexion.Open();
                using var comando = conexion.CreateCommand();
                // The NULL middle row is the empty address.
                comando.CommandText = "CREATE TABLE Hoja1 (DIRECCION TEXT); INSERT INTO Hoja1 VALUES ('Jalisco, México'), (NULL), ('Av. Constitución 100, 64000 Monterrey, N.L.');";
                comando.ExecuteNonQuery();
            }

            // Existing tmp*.tmp files are recorded so that only files made during ProcessFile are
            // compared with the workbook's bytes.
            var antes = Directory.GetFiles(Path.GetTempPath(), "tmp*.tmp");
            var respuesta = await new GeoLocService(NullLogger<BaseService>.Instance, contexto).ProcessFile(new MemoryStream(File.ReadAllBytes(libro)), "ana");

            Assert.True(respuesta.Success, respuesta.Mensaje);
            // No copy of the workbook stays in the temp folder.
            Assert.DoesNotContain(Directory.GetFiles(Path.GetTempPath(), "tmp*.tmp").Except(antes), f => File.ReadAllBytes(f).SequenceEqual(File.ReadAllBytes(libro)));
            string archivo = Path.Combine(Path.GetTempPath(), System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(respuesta.Mensaje)));
            string[] lineas = File.ReadAllLines(archivo);
            File.Delete(archivo);
            // IDs count the rows sent: the third workbook row comes back as "2", so the NULL row
            // got no ID.
            Assert.Equal(new[] { "\"1\"", "\"2\"" }, lineas.Skip(1).Select(l => l.Split(',')[0]));
            Assert.Equal(2, contexto.TB_Localizacion.Count());
        }
    }

    /// <summary>
    /// 022's ApiGeoLocService against the GEOLOC service stand-in (stubs/GeolocApi), started here on
    /// a free local port. This installation's licence leaves the GEOLOC module out, so ConfigGeoloc
    /// refuses and the calls begin behind it, on the client it would have set up. They run alone, as
    /// one of them moves the temp folder.
    /// </summary>
    [CollectionDefinition(nameof(ApiGeoLocServiceTests), DisableParallelization = true)]
    [Collection(nameof(ApiGeoLocServiceTests))]
    public class ApiGeoLocServiceTests : IDisposable
    {
        private readonly string dir = Directory.CreateTempSubdirectory("norroro-geoloc").FullName;
        private readonly Process geoloc;
        private readonly string uri;

        public ApiGeoLocServiceTests()
        {
            // Port 0 lets the system choose a free port; the listener stops at once so GeolocApi
            // can bind that port.
            var libre = new TcpListener(IPAddress.Loopback, 0);
            libre.Start();
            int puerto = ((IPEndPoint)libre.LocalEndpoint).Port;
            libre.Stop();
            uri = $"http://127.0.0.1:{puerto}/";
            // GeolocApi.dll runs from the test output folder in its own dotnet process and is
            // given the port through --Puerto.
            geoloc = Process.Start(new ProcessStartInfo("dotnet", $"\"{Path.Combine(AppContext.BaseDirectory, "GeolocApi.dll")}\" --Puerto {puerto}")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
            });
            // Standard output is redirected and drained with an empty handler so a full pipe can't
            // stall the child process.
            geoloc.OutputDataReceived += (_, _) => { };
            geoloc.BeginOutputReadLine();
            var reloj = Stopwatch.StartNew();
            // Tries to connect every 200 ms until the port accepts. Once 30 seconds pass or the
            // process exits, the filter no longer matches and the SocketException leaves the
            // constructor, failing the test.
            while (true)
            {
                try { using var prueba = new TcpClient("127.0.0.1", puerto); break; }
                catch (SocketException) when (reloj.Elapsed < TimeSpan.FromSeconds(30) && !geoloc.HasExited) { Thread.Sleep(200); }
            }
        }

        public void Dispose()
        {
            // Kill and WaitForExit make sure the process is gone before its handle is released and
            // the folder deleted.
            geoloc.Kill();
            geoloc.WaitForExit();
            geoloc.Dispose();
            Directory.Delete(dir, true);
        }

        [Fact]
        public async Task JobsOfTheGeolocServiceAreSubmittedFollowedFetchedAndDeleted()
        {
            // In-memory settings hold the service URI and the credentials under GEOLOC.
            var configuracion = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
            {
                ["GEOLOC:URI"] = uri,
                ["GEOLOC:USER"] = "norroro",
                ["GEOLOC:PASSWORD"] = "norroro",
            }).Build();
            var servicio = new ApiGeoLocService(configuracion, NullLogger<BaseService>.Instance);
            // With ConfigGeoloc failing, the private field client is read by reflection and given
            // the base address and the JSON Accept header.
            Assert.False(servicio.ConfigGeoloc().Success);
            var cliente = (HttpClient)typeof(ApiGeoLocService).GetField("client", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(servicio);
            cliente.BaseAddress = new Uri(configuracion["GEOLOC:URI"]);
            cliente.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

            // One address, as ProcesoResultado sends it.
            var enviada = await servicio.GeoDir("Av. Constitución 100, 64000 Monterrey, N.L.", 2);
            Assert.True(enviada.Success);
            int id = (int)enviada.RawData;
            // Status is asked once, without polling, so the job must already be finished.
            Assert.Equal("finished", (await servicio.GetStatusGeoDir(2, id)).RawData);
            var lugar = Assert.Single((List<ResponseItemGeoResult>)(await servicio.GetResultGeoDir(2, id)).RawData);
            Assert.Equal((64000, "Monterrey", "Nuevo León", "CP"), (lugar.datCP, lugar.datMunicipio, lugar.datEstado, lugar.datExactitud));
            Assert.Equal(25.67, lugar.datLatitude, 1);
            Assert.Equal(-100.31, lugar.datLongitude, 1);
            // Deleting the job removes it for user 2, so the three calls below fail.
            Assert.True((await servicio.DeleteResultGeoDir(2, id)).Success);
            // A job id the user no longer holds: each call answers as failed.
            Assert.False((await servicio.GetStatusGeoDir(2, id)).Success);
            Assert.False((await servicio.GetResultGeoDir(2, id)).Success);
            Assert.False((await servicio.DeleteResultGeoDir(2, id)).Success);

            // Files, as ProcessFile uploads them, and another user's job.
            int otro = (int)(await servicio.GeoDir("Jalisco", 3)).RawData;
            string direcciones = Path.Combine(dir, "direcciones.csv");
            // Three addresses with IDs; the third is unknown to the service.
            File.WriteAllText(direcciones, "ID,DIRECCION\n1,\"Av. Juárez 5, Guadalajara, Jal.\"\n2,Jalisco\n3,\"Calle Falsa 123, Springfield\"\n");
            string coordenadas = Path.Combine(dir, "coordenadas.csv");
            File.WriteAllText(coordenadas, "COORDENADAS\n\"25.745,-100.28\"\n");
            var trabajos = new List<int>();
            // Each file is uploaded with its type. The answer is a list holding one job, whose ID
            // is kept and checked as finished.
            foreach (var (archivo, tipo) in new[] { (direcciones, API_FILE_GEOLOC_TYPE.DIRECCION), (coordenadas, API_FILE_GEOLOC_TYPE.COORDENADAS) })
            {
                var subida = await servicio.UpFileGeoDir(2, archivo, tipo);
                Assert.True(subida.Success);
                trabajos.Add(Assert.Single((List<ResponseGeoDir>)subida.RawData).ID);
                Assert.Equal("finished", (await servicio.GetStatusGeoDir(2, trabajos[^1])).RawData);
            }
            var encontrados = (List<ResponseItemGeoResult>)(await servicio.GetResultGeoDir(2, trabajos[0])).RawData;
            // Only the two found addresses come back, Guadalajara's to municipality and Jalisco's
            // to state; the unknown third is absent.
            Assert.Equal(new[] { (1, "MUNICIPIO"), (2, "ESTADO") }, encontrados.Select(e => (e.datID, e.datExactitud)));

            var descarga = await servicio.DownloadFileGeoDir(2);
            Assert.True(descarga.Success);
            string resultado = Path.Combine(Path.GetTempPath(), Encoding.UTF8.GetString(Convert.FromBase64String(descarga.Mensaje)));
            string[] lineas = File.ReadAllLines(resultado);
            File.Delete(resultado);
            // Five lines: a header, the three address rows of the first job and the coordinate row
            // of the second, in that order.
            Assert.Equal(5, lineas.Length);
            Assert.Contains("\"Guadalajara\",\"Jalisco\"", lineas[1]);
            // In the raw download the unfound address keeps * in its coordinate fields, where
            // WriteResultado writes 0.
            Assert.Contains("\"Calle Falsa 123, Springfield\",\"*\",\"*\"", lineas[3]);
            Assert.Contains("\"San Nicolás de los Garza\",\"Nuevo León\"", lineas[4]);
            // The download cleared the user's jobs, and only theirs.
            Assert.False((await servicio.GetStatusGeoDir(2, trabajos[0])).Success);
            Assert.Equal("finished", (await servicio.GetStatusGeoDir(3, otro)).RawData);
            // DeleteAllResultGeoDir(3) clears the job left for user 3 and answers "1" in RawData.
            Assert.Equal("1", (await servicio.DeleteAllResultGeoDir(3)).RawData);
        }

        [Fact]
        public async Task AnUploadedFileLeavesNoTemporaryFileBehind()
        {
            // Path.GetTempPath reads TMPDIR on Unix, so pointing it at dir puts the service's
            // temporary file there; the folder must end empty.
            string temporal = Environment.GetEnvironmentVariable("TMPDIR");
            Environment.SetEnvironmentVariable("TMPDIR", dir);
            // The empty configuration leaves the client unset; only the leftover files are
            // checked, not the call's result.
            try { await new ApiGeoLocService(new ConfigurationBuilder().Build(), NullLogger<BaseService>.Instance).ProcessFile(new MemoryStream(Encoding.UTF8.GetBytes("ID,DIRECCION\n1,Jalisco\n")), "ana"); }
            finally { Environment.SetEnvironmentVariable("TMPDIR", temporal); }
            Assert.Empty(Directory.GetFiles(dir));
        }

        [Fact]
        public async Task AnAddressWithAHashAndAnAmpersandReachesTheServiceWhole()
        {
            // The client is set up by reflection as in the first test, here on an empty
            // configuration.
            var servicio = new ApiGeoLocService(new ConfigurationBuilder().Build(), NullLogger<BaseService>.Instance);
            var cliente = (HttpClient)typeof(ApiGeoLocService).GetField("client", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(servicio);
            cliente.BaseAddress = new Uri(uri);
            cliente.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            // Another service made meanwhile leaves this one's client as it was.
            _ = new ApiGeoLocService(new ConfigurationBuilder().Build(), NullLogger<BaseService>.Instance);

            // Unescaped in a URL, '#' would start a fragment and '&' a new query parameter,
            // cutting the address short; finding Monterrey, Nuevo León shows the whole text
            // arrived.
            int id = (int)(await servicio.GeoDir("Calle Morelos #120 & Hidalgo, Col. Centro, 64000 Monterrey, N.L.", 2)).RawData;

            var lugar = Assert.Single((List<ResponseItemGeoResult>)(await servicio.GetResultGeoDir(2, id)).RawData);
            Assert.Equal(("Monterrey", "Nuevo León"), (lugar.datMunicipio, lugar.datEstado));
        }
    }
}
