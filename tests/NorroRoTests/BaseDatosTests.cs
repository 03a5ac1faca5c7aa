/*
 * Runs the EF model and the portfolio importers against a real PostgreSQL server, each test in a
 * database of its own. The constructor builds a service provider with a context, Identity stores
 * and two configuration values. The static constructor sets process-wide switches before anything
 * touches Npgsql. Portafolio writes SQLite portfolio files into a temporary folder, and the import
 * tests feed those files to InsertActualizado or InsertRegulatorioHidro. They then count the
 * stored rows. Dispose drops the database, frees pooled SQLite handles and deletes the folder.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Identity;
using Microsoft.Data.Sqlite;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Database.Data;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using NorroRo.Database.Models.SeedingData;
using WELTEZO.WebAuth.Models.Entities;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// The EF model (023) on the PostgreSQL server named by NORRORO_PG: seeding, the InitialCreate
    /// migration and the portfolio import. The host's settings: the server type, and Npgsql's
    /// timestamps without time zone (the entities keep local times).
    /// </summary>
    public class BaseDatosTests : IDisposable
    {
        /// <summary>
        /// The default names host, port and user only; the constructor appends a Database part per
        /// test.
        /// </summary>
        private static readonly string Servidor = Environment.GetEnvironmentVariable("NORRORO_PG") ?? "Host=127.0.0.1;Port=55432;Username=postgres";
        /// <summary>
        /// Holds the SQLite files Portafolio writes; Dispose deletes it with everything in it.
        /// </summary>
        private readonly string dir = Directory.CreateTempSubdirectory("norroro-db").FullName;
        private readonly ServiceProvider servicios;

        /// <summary>
        /// This runs once per process before the first instance is built, so the switch is in place
        /// before Npgsql reads it. With legacy timestamps, DateTime.Now values such as
        /// FechaCreacion can be written to timestamp without time zone columns.
        /// </summary>
        static BaseDatosTests()
        {
            AppContext.SetSwitch("Npgsql.EnableLegacyTimestampBehavior", true);
            Environment.SetEnvironmentVariable("NORRORO_DB_SERVER", "POSTGRESQL");
        }

        /// <summary>
        /// xUnit builds a new instance for every test, so each test gets its own provider and its
        /// own database.
        /// </summary>
        public BaseDatosTests()
        {
            var services = new ServiceCollection();
            services.AddLogging();
            // These two keys are the only configuration the provider offers.
            services.AddSingleton<IConfiguration>(new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
            {
                ["ADMIN_PASSWORD"] = "Admin-2024",
                ["MANAGER_PASSWORD"] = "Manager-2024",
            }).Build());
            // Format "N" gives 32 hex digits without hyphens, which keeps the database name a
            // plain identifier. The fresh GUID keeps tests from sharing schema or rows.
            var baseDatos = $"{Servidor};Database=norroro_{Guid.NewGuid():N}";
            // The context is registered as scoped, so each CreateScope below gets its own instance
            // on the same database.
            services.AddDbContext<ApplicationDbContext>(o => o.UseNpgsql(baseDatos));
            // Identity with roles is stored through the same context, which is what lets
            // UserManager be resolved in the tests.
            services.AddIdentityCore<AppUser>().AddRoles<IdentityRole<Guid>>().AddEntityFrameworkStores<ApplicationDbContext>();
            servicios = services.BuildServiceProvider();
        }

        /// <summary>
        /// The order matters. The database is dropped through a fresh scope while the provider is
        /// still alive. Clearing the SQLite pools then closes the pooled connections that keep the
        /// portfolio files open; without it, deleting the folder can fail.
        /// </summary>
        public void Dispose()
        {
            // EnsureDeleted does nothing when no test step created the database.
            using (var scope = servicios.CreateScope())
                scope.ServiceProvider.GetRequiredService<ApplicationDbContext>().Database.EnsureDeleted();
            servicios.Dispose();
            SqliteConnection.ClearAllPools();
            Directory.Delete(dir, true);
        }

        [Fact]
        public void SeedingCreatesTheSchemaTheUsersAndTheRoles()
        {
            // ApplicationBuilder exposes the provider as its ApplicationServices, which is how
            // DbInitializer reaches the context and the Identity managers.
            DbInitializer.Initialize(new ApplicationBuilder(servicios));

            using var scope = servicios.CreateScope();
            var context = scope.ServiceProvider.GetRequiredService<ApplicationDbContext>();
            var usuarios = scope.ServiceProvider.GetRequiredService<UserManager<AppUser>>();
            // Seeding must leave six roles, each seeded user in exactly one role, and no
            // evaluations.
            Assert.Equal(6, context.Roles.Count());
            Assert.Equal(new[] { "NorroRo_Admin" }, usuarios.GetRolesAsync(usuarios.FindByNameAsync("norroro_admin").Result).Result);
            Assert.Equal(new[] { "NorroRo_Manager" }, usuarios.GetRolesAsync(usuarios.FindByNameAsync("norroro_manager").Result).Result);
            Assert.Equal(0, context.TB_Evaluacion.Count());
        }

        [Fact]
        public void ImportingIndividualAndCollectiveFilesStoresPoliciesLocationsAndLayers()
        {
            using var scope = servicios.CreateScope();
            var context = scope.ServiceProvider.GetRequiredService<ApplicationDbContext>();
            // Migrate builds the schema from the migrations instead of seeding, so no users or
            // roles exist beyond those the test adds.
            context.Database.Migrate();
            var usuario = new AppUser { UserName = "ana", Nombre = "Ana" };
            // The user is stored through UserManager before the portfolio refers to its Id.
            Assert.True(scope.ServiceProvider.GetRequiredService<UserManager<AppUser>>().CreateAsync(usuario, "Ana-2024").Result.Succeeded);
            var cartera = new TB_Cartera { Cartera = "Prueba", TipoCartera = TIPO_CARTERA.ACTUALIZADA, AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Moneda = TIPO_MONEDA.PESOS, Estatus = ESTATUS.ACTIVO };
            context.TB_Cartera.Add(cartera);
            // Saving gives the portfolio its key before the importer receives it.
            context.SaveChanges();

            // Individual file: one location per policy, the RAMO column decides the peril.
            var individual = Portafolio("individual.db", new Dictionary<string, string[][]>
            {
                ["TB_Incisos"] = new[]
                {
                    new[] { "NUM_POLIZA", "RAMO", "NUM_REGISTRO", "FECHA_INICIO", "FECHA_FIN", "INM_VALOR_ASEGURABLE", "CLAVE_PAIS" },
                    new[] { "P-1", "SISMO", "1", "2024-01-01", "2024-12-31", "1000", "52" },
                    new[] { "P-2", "SISMO", "2", "2024-01-01", "2024-12-31", "2000", "52" },
                    new[] { "P-3", "HIDRO", "3", "2024-01-01", "2024-12-31", "3000", "52" },
                },
            });
            // Ramo AMBOS lets both SISMO and HIDRO rows through. TotalIncisos matches the three
            // data rows of the file.
            var tipo = new TypeImportDB { TypeFile = TYPE_FILE.SQLITE, TipoCartera = TIPO_CARTERA.ACTUALIZADA, Ramo = RAMO.AMBOS, TB_Incisos = "TB_Incisos", TotalIncisos = 3 };
            // An empty CamposDinamicos list means no extra columns are read; InsertaFile takes the
            // path Portafolio returned.
            var respuesta = new InsertActualizado(NullLogger.Instance, cartera, tipo, context) { CamposDinamicos = new List<string>() }.InsertaFile(individual);
            Assert.True(respuesta.Success, respuesta.Mensaje);
            // Three distinct NUM_POLIZA values give three policies, one location each, and two of
            // them are earthquake.
            Assert.Equal(3, context.TB_Poliza.Count());
            Assert.Equal(3, context.TB_Inciso.Count());
            Assert.Equal(2, context.TB_Inciso.Count(i => i.RAMO == RAMO.SISMO));

            // Collective file: policies with their locations and layers.
            var colectiva = Portafolio("colectiva.db", new Dictionary<string, string[][]>
            {
                ["TB_DatosGenerales"] = new[]
                {
                    new[] { "NumeroPoliza", "TipoPoliza", "FechaInicio", "FechaFin", "RAMO" },
                    new[] { "C-1", "2", "2024-01-01", "2024-12-31", "SISMO" },
                    new[] { "C-2", "1", "2024-01-01", "2024-12-31", "HIDRO" },
                },
                ["TB_Incisos"] = new[]
                {
                    new[] { "NUM_POLIZA", "RAMO", "NUM_REGISTRO", "INM_VALOR_ASEGURABLE", "CLAVE_PAIS" },
                    new[] { "C-1", "SISMO", "1", "500", "52" },
                    new[] { "C-1", "SISMO", "2", "700", "52" },
                    new[] { "C-2", "HIDRO", "3", "900", "52" },
                },
                ["TB_Capas"] = new[]
                {
                    new[] { "NumeroPoliza", "NumeroCapa", "Retencion", "LimiteMaximo", "Coaseguro" },
                    new[] { "C-1", "1", "10", "1000", "0" },
                    new[] { "C-2", "1", "10", "500", "0" },
                    new[] { "C-2", "2", "", "2000", "0" },
                },
            });
            // Capas switches on the layer table. The totals match the file: two policies in
            // general data and three locations.
            tipo = new TypeImportDB { TypeFile = TYPE_FILE.SQLITE, TipoCartera = TIPO_CARTERA.ACTUALIZADA, Ramo = RAMO.AMBOS, Capas = true, TB_DatosGenerales = "TB_DatosGenerales", TB_Incisos = "TB_Incisos", TB_Capas = "TB_Capas", TotalDatosGenerales = 2, TotalIncisos = 3 };
            respuesta = new InsertActualizado(NullLogger.Instance, cartera, tipo, context) { CamposDinamicos = new List<string>() }.InsertaFile(colectiva);
            Assert.True(respuesta.Success, respuesta.Mensaje);
            // Detaches everything the importer left tracked, so later reads and the next import
            // start with an empty tracker.
            context.ChangeTracker.Clear();
            // Counts accumulate over both imports: 3 + 2 = 5 policies and 3 + 3 = 6 locations. All
            // 3 layers are stored, including C-2's second layer, whose empty Retencion was written
            // as NULL. C-1 holds 2 locations.
            Assert.Equal(5, context.TB_Poliza.Count());
            Assert.Equal(6, context.TB_Inciso.Count());
            Assert.Equal(3, context.TB_Capa.Count());
            Assert.Equal(2, context.TB_Inciso.Count(i => i.Poliza.NumPoliza == "C-1"));

            // A portfolio type the importer does not know is refused and stores nothing.
            tipo = new TypeImportDB { TypeFile = TYPE_FILE.SQLITE, TipoCartera = TIPO_CARTERA.NA, TB_Incisos = "TB_Incisos", TotalIncisos = 3 };
            // The individual file is reused, so any rows stored would raise the policy count above
            // 5.
            respuesta = new InsertActualizado(NullLogger.Instance, cartera, tipo, context) { CamposDinamicos = new List<string>() }.InsertaFile(individual);
            Assert.False(respuesta.Success);
            Assert.Equal(5, context.TB_Poliza.Count());
        }

        [Fact]
        public void ImportingARegulatoryFloodFileKeepsTheCoveragePeriodAndTakesAnEmptyRetainingWall()
        {
            using var scope = servicios.CreateScope();
            var context = scope.ServiceProvider.GetRequiredService<ApplicationDbContext>();
            context.Database.Migrate();
            var usuario = new AppUser { UserName = "ana", Nombre = "Ana" };
            Assert.True(scope.ServiceProvider.GetRequiredService<UserManager<AppUser>>().CreateAsync(usuario, "Ana-2024").Result.Succeeded);
            var cartera = new TB_Cartera { Cartera = "Regulatoria", TipoCartera = TIPO_CARTERA.REGULATORIA, AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Moneda = TIPO_MONEDA.PESOS, Estatus = ESTATUS.ACTIVO };
            context.TB_Cartera.Add(cartera);
            context.SaveChanges();

            // The flood location table of a regulatory file, laid out as 022's SQLite writer lays
            // it out: the coverage period goes to INM_LIMITE_MAXIMO; the retaining wall is empty text.
            var valores = new Dictionary<string, string> { ["NUM_POLIZA"] = "H-1", ["NUM_REGISTRO"] = "1", ["INM_VALOR_ASEGURABLE"] = "1000", ["CONT_VALOR_ASEGURABLE"] = "500", ["CONSEC_VALOR_ASEGURABLE"] = "0", ["CONVENIO_VALOR_ASEGURABLE"] = "0", ["CONSEC_PERIODO_COBERTURA"] = "30", ["USO_INMUEBLE"] = "1", ["NUM_PISOS"] = "2" };
            // The table is named rrc1 rather than TB_Incisos, so Portafolio creates only the
            // regulatory columns. Each column missing from valores gets "", which Portafolio
            // writes as NULL.
            var archivo = Portafolio("regulatoria.db", new Dictionary<string, string[][]>
            {
                ["rrc1"] = new[] { ColumnasRegulatoriaHidro, ColumnasRegulatoriaHidro.Select(c => valores.GetValueOrDefault(c, "")).ToArray() },
            });
            // Portafolio always turns "" into NULL, so the empty wall text has to be written
            // directly. The using closes this connection before the importer opens the same file.
            using (var conexion = new SqliteConnection($"Data Source={archivo}"))
            {
                conexion.Open();
                using var vacia = conexion.CreateCommand();
                vacia.CommandText = "UPDATE rrc1 SET MUROS_CONTENCION = ''";
                vacia.ExecuteNonQuery();
            }
            // One flood location in rrc1, matching the single data row.
            var tipo = new TypeImportDB { TypeFile = TYPE_FILE.SQLITE, TipoCartera = TIPO_CARTERA.REGULATORIA, Ramo = RAMO.HIDRO, TB_Incisos = "rrc1", TotalIncisos = 1 };
            var respuesta = new InsertRegulatorioHidro(NullLogger.Instance, cartera, tipo, context, null) { CamposDinamicos = new List<string>() }.InsertaFile(archivo);
            Assert.True(respuesta.Success, respuesta.Mensaje);
            // AsNoTracking reads the stored row, and Single fails unless exactly one location was
            // stored.
            var inciso = context.TB_Inciso.AsNoTracking().Single();
            // The coverage period of 30 ends up in INM_LIMITE_MAXIMO; the contents limit, left
            // NULL in the file, stays null. The empty wall text is stored as null.
            Assert.Equal(30, inciso.INM_LIMITE_MAXIMO);
            Assert.Null(inciso.CONT_LIMITE_MAXIMO);
            Assert.Null(inciso.MUROS_CONTENCION);
        }

        /// <summary>The columns of the flood location table (rrc1) of a regulatory portfolio.</summary>
        private static readonly string[] ColumnasRegulatoriaHidro =
        {
            "NUM_POLIZA", "NUM_REGISTRO", "FECHA_INICIO", "FECHA_FIN", "INM_VALOR_ASEGURABLE", "CONT_VALOR_ASEGURABLE",
            "CONSEC_VALOR_ASEGURABLE", "CONVENIO_VALOR_ASEGURABLE", "PORCENTAJE_RETENCION", "TIPO_PRIMER_RIESGO",
            "MONTO_PRIMER_RIESGO", "CONSEC_LIMITE_MAXIMO", "CONSEC_PERIODO_COBERTURA", "CONVENIO_LIMITE_MAXIMO",
            "INM_DEDUCIBLE", "CONT_DEDUCIBLE", "CONSEC_DEDUCIBLE", "CONVENIO_DEDUCIBLE", "INM_COASEGURO", "CONT_COASEGURO",
            "CONSEC_COASEGURO", "CONVENIO_COASEGURO", "CLAVE_ESTADO", "CODIGO_POSTAL", "LONGITUD", "LATITUD",
            "PRIMERA_LINEA_MAR", "PRIMERA_LINEA_LAGO", "SOBREELEVACION_DESPLANTE", "RUGOSIDAD", "USO_INMUEBLE", "NUM_PISOS",
            "PISO", "TIPO_CUBIERTA", "FORMA_CUBIERTA", "IRRE_PLANTA", "OBJETOS_CERCA", "AZOTEA", "TAMAÑO_CRISTAL",
            "TIPO_VENTANAS", "TIPO_DOMOS", "SOPORTE_VENTANA", "PORCENTAJE_CRISTAL_FACHADAS", "PORCENTAJE_DOMOS",
            "OTROS_FACHADA", "MUROS_CONTENCION", "IDENTIFICADOR"
        };

        /// <summary>The columns of a location table of an updated portfolio, as the importer reads them.</summary>
        private static readonly string[] ColumnasIncisos =
        {
            "1X",
            "2X",
            "AZOTEA",
            "AÑO_CONSTRUCCION",
            "AÑO_REFUERZO",
            "CLAVE_PAIS",
            "CODIGO_LOCALIZACION",
            "COLUMNAS_CORTAS",
            "COMB_COASEGURO",
            "COMB_DEDUCIBLE",
            "COMB_LIMITE_MAXIMO",
            "CONSEC_COASEGURO",
            "CONSEC_DEDUCIBLE",
            "CONSEC_LIMITE_MAXIMO",
            "CONSEC_VALOR_ASEGURABLE",
            "CONT_COASEGURO",
            "CONT_DEDUCIBLE",
            "CONT_LIMITE_MAXIMO",
            "CONT_VALOR_ASEGURABLE",
            "CONVENIO_COASEGURO",
            "CONVENIO_DEDUCIBLE",
            "CONVENIO_LIMITE_MAXIMO",
            "CONVENIO_VALOR_ASEGURABLE",
            "CP",
            "DANO_CONSECUENCIAL",
            "DAÑOS_PREVIOS",
            "DISASTER_CASH",
            "ESQUINA",
            "FAC",
            "FACHADA",
            "FECHA_FIN",
            "FECHA_INICIO",
            "FORMA_CUBIERTA",
            "FUE_REFORZADO",
            "FUE_REPARADO",
            "GOLPETEO",
            "HUNDIMIENTOS",
            "IDENTIFICADOR",
            "INM_COASEGURO",
            "INM_DEDUCIBLE",
            "INM_LIMITE_MAXIMO",
            "INM_VALOR_ASEGURABLE",
            "IRRE_ELEVACION",
            "IRRE_PLANTA",
            "LATITUD",
            "LONGITUD",
            "MUROS_CONTENCION",
            "NUM_PISOS",
            "NUM_POLIZA",
            "NUM_REGISTRO",
            "OBJETOS_CERCA",
            "OCUPANTES",
            "PISO",
            "PORCENTAJE_CRISTAL_FACHADAS",
            "PORCENTAJE_DOMOS",
            "PORCENTAJE_RETENCION",
            "PRIMERA_LINEA_LAGO",
            "PRIMERA_LINEA_MAR",
            "RAMO",
            "RESERVA",
            "RUGOSIDAD",
            "SOBREELEVACION_DESPLANTE",
            "SOBREPESO",
            "SOPORTE_VENTANA",
            "TAMAÑO_CRISTAL",
            "TIPO_CONSTRUCCION",
            "TIPO_CUBIERTA",
            "TIPO_DOMOS",
            "TIPO_PRIMER_RIESGO",
            "TIPO_VENTANAS",
            "USO_INMUEBLE",
            "X1",
            "X2"
        };

        /// <summary>
        /// Writes a SQLite portfolio: each table's first row names the columns given, the others
        /// hold their values (an empty text is NULL); a location table gets the other columns of
        /// its layout as NULL.
        /// </summary>
        private string Portafolio(string nombre, Dictionary<string, string[][]> tablas)
        {
            // Files live in the per-test folder, so Dispose removes them.
            var archivo = Path.Combine(dir, nombre);
            using var conexion = new SqliteConnection($"Data Source={archivo}");
            conexion.Open();
            // Each dictionary entry becomes one table: the first row holds the column names, the
            // others hold data rows.
            foreach (var (tabla, filas) in tablas)
            {
                var columnas = filas[0];
                // Only a table named TB_Incisos gets the full layout. Union keeps the given
                // columns first, in their order, then appends every ColumnasIncisos name not
                // already present. The individual file, for example, gets its 7 given columns
                // followed by the rest of the layout.
                var todas = tabla == "TB_Incisos" ? columnas.Union(ColumnasIncisos).ToArray() : columnas;
                using (var crea = conexion.CreateCommand())
                {
                    // Columns are declared without types, so SQLite keeps each value as written.
                    // Names are double-quoted because some begin with a digit, such as 1X, or
                    // contain Ñ.
                    crea.CommandText = $"CREATE TABLE {tabla} ({string.Join(", ", todas.Select(c => $"\"{c}\""))})";
                    crea.ExecuteNonQuery();
                }
                foreach (var fila in filas.Skip(1))
                {
                    using var inserta = conexion.CreateCommand();
                    // Only the given columns are inserted, so the rest of the layout stays NULL.
                    // Parameters are bound by position as $p0, $p1 and so on.
                    inserta.CommandText = $"INSERT INTO {tabla} ({string.Join(", ", columnas.Select(c => $"\"{c}\""))}) VALUES ({string.Join(", ", columnas.Select((_, i) => "$p" + i))})";
                    for (int i = 0; i < fila.Length; i++)
                        inserta.Parameters.AddWithValue("$p" + i, fila[i] == "" ? DBNull.Value : fila[i]);
                    inserta.ExecuteNonQuery();
                }
            }
            // The full path serves both as a SQLite Data Source and as the argument to
            // InsertaFile.
            return archivo;
        }
    }
}

