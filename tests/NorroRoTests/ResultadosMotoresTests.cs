/*
 * Each test gets its own migrated PostgreSQL database with one saved user, and a temporary
 * directory that the configuration passes to the service as TMP_SISTEMA. Evaluacion saves a
 * regulatory portfolio and evaluation for a line. It copies the sample engine output from the
 * Motores folder beside the test assembly into that user's results folder, and builds an unsaved
 * queue entry that points at the evaluation. A test then runs ProcesaResultados or ProcesaAnalisis
 * and reloads the evaluation through Guardada to check its status and deserialized results.
 * Registro keeps the service's error messages so that a failing status assert prints them.
 */
using Microsoft.Data.Sqlite;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.Resultados;
using NorroRo.Core.Services;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using WELTEZO.WebAuth.Models.Entities;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// The results steps of ResultadoService (022) on what the engines wrote for a regulatory
    /// evaluation, on the PostgreSQL server named by NORRORO_PG. Motores/SISMO is the output of
    /// R_Core.exe L 1 2, LC 1 2, LC 2 2, LS 1 2 (Perils SR, the shipped individual and collective
    /// SQLite samples of 029); Motores/HIDRO that of SistemaR.exe L, LC, LS (the SQLite samples of
    /// 028); both run behind the licence check as tests/RCoreTests and tests/EnginesTests run them.
    /// </summary>
    public class ResultadosMotoresTests : IDisposable
    {
        /// <summary>
        /// A local server on port 55432 is used when NORRORO_PG is unset; the constructor appends
        /// the database name.
        /// </summary>
        private static readonly string Servidor = Environment.GetEnvironmentVariable("NORRORO_PG") ?? "Host=127.0.0.1;Port=55432;Username=postgres";
        private readonly string dir = Directory.CreateTempSubdirectory("norroro-motores").FullName;
        private readonly ApplicationDbContext contexto;
        private readonly IConfiguration configuracion;
        /// <summary>
        /// The user's Id is only assigned when the constructor saves it, and every entity and the
        /// results path use that Id.
        /// </summary>
        private readonly AppUser usuario = new AppUser { UserName = "eva", Nombre = "Eva" };
        private readonly Registro registro = new Registro();

        /// <summary>
        /// Runs once, before any instance, so the switch and the variable are in place before the
        /// first context is built.
        /// </summary>
        static ResultadosMotoresTests()
        {
            // Lets Npgsql write local DateTime.Now values, such as FechaCreacion, into timestamp
            // columns.
            AppContext.SetSwitch("Npgsql.EnableLegacyTimestampBehavior", true);
            Environment.SetEnvironmentVariable("NORRORO_DB_SERVER", "POSTGRESQL");
        }

        public ResultadosMotoresTests()
        {
            // A GUID in the database name keeps instances apart. Migrate then creates that
            // database and applies the migrations.
            var opciones = new DbContextOptionsBuilder<ApplicationDbContext>().UseNpgsql($"{Servidor};Database=norroro_{Guid.NewGuid():N}").Options;
            contexto = new ApplicationDbContext(opciones);
            contexto.Database.Migrate();
            contexto.Users.Add(usuario);
            contexto.SaveChanges();
            // Only TMP_SISTEMA is configured; the service finds the engine output below it.
            configuracion = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string> { ["TMP_SISTEMA"] = dir }).Build();
        }

        public void Dispose()
        {
            // The database is dropped first, then the SQLite pools are cleared so pooled
            // connections let go of the copied sample files before the directory is deleted.
            contexto.Database.EnsureDeleted();
            contexto.Dispose();
            SqliteConnection.ClearAllPools();
            Directory.Delete(dir, true);
        }

        /// <summary>The service's errors, shown when a step ends in ERROR.</summary>
        private sealed class Registro : ILogger
        {
            /// <summary>
            /// Only entries at Error level or above are kept.
            /// </summary>
            public readonly List<string> Errores = new List<string>();
            public IDisposable BeginScope<TState>(TState state) => null;
            public bool IsEnabled(LogLevel logLevel) => true;
            public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception exception, Func<TState, Exception, string> formatter)
            {
                // The formatted message is followed by the exception's text; with no exception
                // only a trailing space is added.
                if (logLevel >= LogLevel.Error) Errores.Add(formatter(state, exception) + " " + exception);
            }
        }

        /// <summary>A regulatory evaluation of one line whose engine output lies where the engine copy leaves it.</summary>
        private (TB_Evaluacion, TB_Queue) Evaluacion(RAMO ramo, TIPO_QUEUE tipo)
        {
            // Saved on its own first, because the evaluation needs the generated CarteraId.
            var cartera = new TB_Cartera { Cartera = "Cartera " + ramo, TipoCartera = TIPO_CARTERA.REGULATORIA, AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Moneda = TIPO_MONEDA.PESOS, Estatus = ESTATUS.ACTIVO };
            contexto.TB_Cartera.Add(cartera);
            contexto.SaveChanges();
            // Starts as EVALUANDO; the tests check that the service moves it to EVALUADO,
            // ANALIZADO or ERROR.
            var evaluacion = new TB_Evaluacion { CarteraId = cartera.CarteraId, Identificador = "E-" + ramo, AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Scope = SCOPE_EVALUACION.CARTERA, TipoEvaluacion = TIPO_CALCULO.REGULATORIA, Ramos = ramo, Estatus = ESTATUS_EVALUACION.EVALUANDO };
            contexto.TB_Evaluacion.Add(evaluacion);
            contexto.SaveChanges();

            // The layout is TMP_SISTEMA/userId/line/Resultados, the same path that the delete and
            // write steps of later tests rebuild.
            string resultados = Path.Combine(dir, usuario.Id.ToString(), ramo.ToString(), "Resultados");
            Directory.CreateDirectory(resultados);
            // Copies every file of Motores/<line> as it is. A missing sample folder makes GetFiles
            // throw here, before the service runs.
            foreach (string archivo in Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "Motores", ramo.ToString())))
                File.Copy(archivo, Path.Combine(resultados, Path.GetFileName(archivo)));
            // The queue entry is never added to the context; the service gets it as an argument,
            // linked to the evaluation through ReferenceId.
            var cola = new TB_Queue { AppUserId = usuario.Id, CarteraId = cartera.CarteraId, ReferenceId = evaluacion.EvaluacionId, FechaInicio = DateTime.Now, Tipo = tipo, Ramo = ramo, TipoCartera = TIPO_CARTERA.REGULATORIA, Core = CORE_EVALUACION.RCORE };
            return (evaluacion, cola);
        }

        /// <summary>The evaluation as stored, and its results.</summary>
        private (TB_Evaluacion, Resultado) Guardada(int evaluacionId)
        {
            // Clearing the tracker makes Single read the stored row instead of handing back the
            // instance the service changed in memory.
            contexto.ChangeTracker.Clear();
            var evaluacion = contexto.TB_Evaluacion.Single(e => e.EvaluacionId == evaluacionId);
            // Returns a null result when the service stored no Resultados.
            return (evaluacion, evaluacion.Resultados == null ? null : ResultadoTools.DeserializeResultados(evaluacion.Resultados));
        }

        [Fact]
        public async Task EarthquakeResultsStoreWhatREngineWrote()
        {
            var (evaluacion, cola) = Evaluacion(RAMO.SISMO, TIPO_QUEUE.CALCULO);

            await new ResultadoService(configuracion, registro, contexto).ProcesaResultados(cola, evaluacion);

            var (guardada, resultado) = Guardada(evaluacion.EvaluacionId);
            // Any logged errors become the failure message.
            Assert.True(guardada.Estatus == ESTATUS_EVALUACION.EVALUADO, string.Join("\n", registro.Errores));
            // The cells of the sheet "Resultados Generales" that R_Core wrote (D15:F17, D25).
            var sismo = resultado.SISMO;
            // The summary values are rounded to cents: the 1500-year PML of 2,084,264.60954077
            // checked below appears here as 2,084,264.61.
            Assert.Equal((16_381.21, 8_834.80), (sismo.Prima_Total, sismo.Prima_Retenida));
            Assert.Equal((2_084_264.61, 1_225_320.50), (sismo.PML_Total, sismo.PML_Retenido));
            Assert.Equal((4_700_000.0, 2_900_000.0, 5_200_000.0), (sismo.ValorAsegurado, sismo.ValorRetenido, sismo.ValorAsegurable));
            // The regulatory configuration keeps the 1500-year PML of DatosEvaluacion_SISMO.xml.
            var pml = Assert.Single(sismo.Periodos);
            Assert.Equal((1500, 2_084_264.60954077, 1_225_320.49983633), (pml.Anio, pml.Total, pml.Retenido));
            // The premiums of Premiums_Reserve_S.xml, one row of each kind.
            Assert.Equal(new[] { TipoReserva.TOTAL, TipoReserva.DEVENGADA, TipoReserva.NODEVENGADA }, sismo.Reservas.Select(r => r.TipoReserva));
            Assert.Equal((17_987.30815939853, 10_440.901184070131), (sismo.Reservas[0].Tot, sismo.Reservas[0].Ret));
            // Once results are processed, the service can find a results path for the evaluation.
            Assert.NotNull(new ResultadoService(configuracion, registro, contexto).GetPathResultados(evaluacion.EvaluacionId));
        }

        [Fact]
        public async Task RegulatoryRunThatLeftItsResultsFolderEmptyEndsInError()
        {
            var (evaluacion, cola) = Evaluacion(RAMO.SISMO, TIPO_QUEUE.CALCULO);
            // The folder as PATM.RebootCarpetaResultados leaves it, and the engine stopped before writing.
            foreach (string archivo in Directory.GetFiles(Path.Combine(dir, usuario.Id.ToString(), "SISMO", "Resultados"))) File.Delete(archivo);

            await new ResultadoService(configuracion, registro, contexto).ProcesaResultados(cola, evaluacion);

            // With no engine output the calculation still finishes, but the status saved is ERROR.
            Assert.Equal(ESTATUS_EVALUACION.ERROR, Guardada(evaluacion.EvaluacionId).Item1.Estatus);
        }

        [Fact]
        public async Task FloodResultsStoreWhatSistemaRWrote()
        {
            var (evaluacion, cola) = Evaluacion(RAMO.HIDRO, TIPO_QUEUE.CALCULO);

            await new ResultadoService(configuracion, registro, contexto).ProcesaResultados(cola, evaluacion);

            var (guardada, resultado) = Guardada(evaluacion.EvaluacionId);
            Assert.True(guardada.Estatus == ESTATUS_EVALUACION.EVALUADO, string.Join("\n", registro.Errores));
            var hidro = resultado.HIDRO;
            // The premiums of the sheet "RESULTADOS GENERALES" (D23, D32), the values of Valores.xml,
            // the PML curve of PML.xml with its 1500-year PML as the evaluation's.
            Assert.Equal((1_615_393.90508581, 1_525_101.69769603), (hidro.Prima_Total, hidro.Prima_Retenida));
            // ValorAsegurable comes first in this tuple, unlike the earthquake check.
            Assert.Equal((45_900_000.0, 39_664_002.129699707, 28_664_000.129699707), (hidro.ValorAsegurable, hidro.ValorAsegurado, hidro.ValorRetenido));
            // Flood keeps seven return periods, where earthquake keeps one.
            Assert.Equal(new[] { 50, 100, 200, 500, 1000, 1500, 2500 }, hidro.Periodos.Select(p => p.Anio));
            Assert.Equal((13_961_962.36264007, 13_588_997.918607993), (hidro.PML_Total, hidro.PML_Retenido));
        }

        [Theory]
        [InlineData(TIPO_QUEUE.ANALISIS)]
        [InlineData(TIPO_QUEUE.CALCULO)]
        public async Task FloodPassOfARunOfBothLinesStoresWhatItRead(TIPO_QUEUE tipo)
        {
            // Only the side effect matters: the earthquake folder is filled, so both lines'
            // outputs exist. The returned evaluation and queue are dropped.
            Evaluacion(RAMO.SISMO, tipo);
            var (evaluacion, cola) = Evaluacion(RAMO.HIDRO, tipo);
            // Set in memory only, just before the service runs, so the service sees a run of both
            // lines while processing the flood queue entry.
            evaluacion.Ramos = RAMO.AMBOS;
            var servicio = new ResultadoService(configuracion, registro, contexto);

            await (tipo == TIPO_QUEUE.ANALISIS ? servicio.ProcesaAnalisis(cola, evaluacion) : servicio.ProcesaResultados(cola, evaluacion));

            var resultado = Guardada(evaluacion.EvaluacionId).Item2;
            Assert.True(resultado != null, string.Join("\n", registro.Errores));
            // An analysis stores no flood premium (a null HIDRO and a zero both count as 0), while
            // a calculation stores the same premium as the flood-only test.
            Assert.Equal(tipo == TIPO_QUEUE.ANALISIS ? 0 : 1_615_393.90508581, resultado.HIDRO?.Prima_Total ?? 0);
        }

        [Fact]
        public async Task AnalysisOfARegulatoryRunIsFoundAsItsArchive()
        {
            var (evaluacion, cola) = Evaluacion(RAMO.SISMO, TIPO_QUEUE.ANALISIS);
            var servicio = new ResultadoService(configuracion, registro, contexto);

            await servicio.ProcesaAnalisis(cola, evaluacion);

            Assert.Equal(ESTATUS_EVALUACION.ANALIZADO, Guardada(evaluacion.EvaluacionId).Item1.Estatus);
            // The analysis output is found as a zip archive that holds the engine's general
            // results sheet.
            string archivo = servicio.GetPathResultadosAnalisis(evaluacion.EvaluacionId);
            Assert.NotNull(archivo);
            using var zip = System.IO.Compression.ZipFile.OpenRead(archivo);
            Assert.Contains(zip.Entries, e => e.Name == "Resultados Generales_SISMO.xls");
        }

        [Theory]
        [InlineData(RAMO.SISMO, "PortfolioErrors.txt")]
        [InlineData(RAMO.HIDRO, "Archivo de Errores.txt")]
        public async Task AnalysisOfARunThatLeftNoErrorFileEndsAnalysed(RAMO ramo, string errores)
        {
            // R_Core.exe writes PortfolioErrors.txt only for a run with reserve.
            var (evaluacion, cola) = Evaluacion(ramo, TIPO_QUEUE.ANALISIS);
            // Only this line's error file is removed; the rest of the copied output stays.
            File.Delete(Path.Combine(dir, usuario.Id.ToString(), ramo.ToString(), "Resultados", errores));

            await new ResultadoService(configuracion, registro, contexto).ProcesaAnalisis(cola, evaluacion);

            Assert.True(Guardada(evaluacion.EvaluacionId).Item1.Estatus == ESTATUS_EVALUACION.ANALIZADO, string.Join("\n", registro.Errores));
        }

        /// <summary>
        /// SistemaR.exe's Archivo de Errores.txt as it lays it out: the summary, each record's
        /// heading and codes, then the warnings' section (here with at most one warning, of record 20).
        /// </summary>
        private static List<string> Reporte(int registros, int codigos, string advertencia)
        {
            // raya is the 107-dash rule, and cabecera the column heading shared by both sections.
            string raya = new string('-', 107), cabecera = "Clave   Descripción del error   Número de póliza   No. registro   Nombre de la tabla";
            // The summary's count of locations not evaluated is set to registros, so it matches
            // the records written below.
            var lineas = new List<string> { "Reporte de errores", "Con fecha de evaluación: domingo, 30 de junio de 2024", "", "Número de registros:20", "Ubicaciones evaluadas:14",
                $"Ubicaciones no evaluadas por errores:{registros}", "Ubicaciones evaluadas con advertencias:0", "", "", "E R R O R E S", raya, cabecera, raya };
            // For each record r: a heading with the code count, the policy POL-r padded to three
            // digits, then one line per code 33c. With registros 1 and codigos 1 that gives "   1
            // error   POL-001   1   RRC1" and one code line, 331.
            for (int r = 1; r <= registros; r++)
            {
                lineas.Add($"   {codigos} error   POL-{r:000}   {r}   RRC1");
                for (int c = 1; c <= codigos; c++) lineas.Add($"  33{c}  El valor {c} está fuera de límites");
                lineas.AddRange(new[] { "", raya });
            }
            // The warnings section is always written; a warning record is added only when
            // advertencia is given.
            lineas.AddRange(new[] { "", "", "A D V E R T E N C I A S", raya, cabecera, raya });
            if (advertencia != null) lineas.AddRange(new[] { "   1 advertencia   POL-020   20   RRC1", advertencia, "", raya });
            return lineas;
        }

        [Theory]
        [InlineData(1, 1, null, 1)]
        // Ten errors and the notice that there are more; the warning after them is still read.
        [InlineData(6, 2, "  245  El código postal pertenece a un estado diferente al especificado", 11)]
        public async Task FloodAnalysisReadsSistemaRsErrorReport(int registros, int codigos, string advertencia, int errores)
        {
            var (evaluacion, cola) = Evaluacion(RAMO.HIDRO, TIPO_QUEUE.ANALISIS);
            // Replaces the copied error file with the generated report.
            File.WriteAllLines(Path.Combine(dir, usuario.Id.ToString(), "HIDRO", "Resultados", "Archivo de Errores.txt"), Reporte(registros, codigos, advertencia));

            await new ResultadoService(configuracion, registro, contexto).ProcesaAnalisis(cola, evaluacion);

            var (guardada, resultado) = Guardada(evaluacion.EvaluacionId);
            Assert.True(guardada.Estatus == ESTATUS_EVALUACION.ANALIZADO, string.Join("\n", registro.Errores));
            // Six records of two codes give 12 code lines. They are read as ten errors plus the
            // notice, which is 11; one record of one code gives 1.
            Assert.Equal(errores, resultado.MensajesAnalisis.Count(m => m.Nivel == TIPO_MENSAJE.ERROR));
            // Each warning is stored as "Registro: 20 - " followed by the line exactly as written,
            // leading spaces included.
            Assert.Equal(advertencia == null ? new string[0] : new[] { "Registro: 20 - " + advertencia },
                resultado.MensajesAnalisis.Where(m => m.Nivel == TIPO_MENSAJE.ADVERTENCIA).Select(m => m.Mensaje));
        }
    }
}
