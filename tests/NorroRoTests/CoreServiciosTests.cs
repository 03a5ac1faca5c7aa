/*
 * Drives the service layer as the web host joins it. It imports SQLite and zipped portfolio files
 * through CarteraService and starts an evaluation through EvaluacionService, following its engine
 * copy and queue row. It writes portfolio files in three formats and steps the evaluation core
 * through its load, chunk and join stages. The context, user, configuration and working folder
 * come from the base class ServiciosPg; engine copies and per-user input files sit under that
 * folder. Taking a copy writes a lock file, and a second take fails until the copy is given back.
 * Tests that start a process wait for it before reading its effects.
 */
using System.Diagnostics;
using System.Text.Json;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Calculo;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.ViewsModels;
using NorroRo.Core.Services;
using NorroRo.Database.Models.Entity;
using NorroRo.Locale;
using Sistema_R_Core.Common;
using WELTEZO.WebAuth.Models.Entities;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// The service layer (022) as the web host joins it, on the PostgreSQL server named by
    /// NORRORO_PG: a portfolio file imported through CarteraService, an evaluation started through
    /// EvaluacionService (input files, an engine copy taken under PATM, the engine process, the
    /// queue row), and the evaluation core's settings files through PATM and EvaluacionRCoreService.
    /// The engine copies are files named as the engines; the process started is mono on them.
    /// </summary>
    public class CoreServiciosTests : ServiciosPg
    {
        /// <summary>
        /// Saves an active portfolio in pesos, owned by the test user. SaveChanges runs here so
        /// CarteraId is set before callers use it. The current row count in the name keeps each new
        /// portfolio's name distinct within a test.
        /// </summary>
        private TB_Cartera NuevaCartera(TIPO_CARTERA tipo)
        {
            var cartera = new TB_Cartera { Cartera = "Cartera " + tipo + " " + contexto.TB_Cartera.Count(), TipoCartera = tipo, AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Moneda = TIPO_MONEDA.PESOS, Estatus = ESTATUS.ACTIVO };
            contexto.TB_Cartera.Add(cartera);
            contexto.SaveChanges();
            return cartera;
        }

        /// <summary>An engine copy under PATM: a folder holding a file named as the engine.</summary>
        private string CopiaMotor(string carpeta, string exe)
        {
            // Copies go under dir/PATM/<folder>. BlockPATM and the evaluation service are expected
            // to find them there: the tests compare the folder they take with this path.
            string copia = Path.Combine(dir, "PATM", carpeta);
            Directory.CreateDirectory(copia);
            File.WriteAllText(Path.Combine(copia, exe), "");
            return copia;
        }

        private static void EsperaProceso(int pid)
        {
            // Waits up to 30 seconds so the process's effects are in place before the asserts.
            // GetProcessById throws ArgumentException when the process has already exited, and
            // that case counts as finished.
            try { using var proceso = Process.GetProcessById(pid); proceso.WaitForExit(30000); } catch (ArgumentException) { }
        }

        /// <summary>A non-valued-risk portfolio file (SQLite, TB_RNV) at archivo, with its bytes.</summary>
        internal static byte[] CarteraRNV(string archivo, params object[][] filas)
        {
            using (var conexion = new SqliteConnection($"Data Source={archivo}"))
            {
                conexion.Open();
                var crea = conexion.CreateCommand();
                // The columns declare no types, so SQLite stores each value with the type it was
                // bound as. That lets a test put text into a numeric column such as TIPO_RIESGO.
                crea.CommandText = "CREATE TABLE TB_RNV (NUM_REGISTRO, NUM_POLIZA, TIPO_RIESGO, DESCRIPCION, FECHA_INICIO, FECHA_FIN, SUMA_ASEGURADA, PRIMA_EMITIDA, FACTOR_RETENCION)";
                crea.ExecuteNonQuery();
                foreach (var fila in filas)
                {
                    var inserta = conexion.CreateCommand();
                    // Values bind to $a, $b, … in column order. A row must therefore list its
                    // values in the table's order, nine at most, one per column.
                    inserta.CommandText = "INSERT INTO TB_RNV VALUES ($a, $b, $c, $d, $e, $f, $g, $h, $i)";
                    for (int i = 0; i < fila.Length; i++)
                        inserta.Parameters.AddWithValue("$" + (char)('a' + i), fila[i]);
                    inserta.ExecuteNonQuery();
                }
            }
            // Clearing the pools releases the file before its bytes are read and before the file
            // is used again elsewhere.
            SqliteConnection.ClearAllPools();
            return File.ReadAllBytes(archivo);
        }

        [Fact]
        public async Task PortfolioFileIsImportedIntoItsPortfolioOrRefused()
        {
            var cartera = NuevaCartera(TIPO_CARTERA.RNV);
            byte[] archivo = CarteraRNV(Path.Combine(dir, Guid.NewGuid() + ".db"),
                new object[] { 1, "R-1", 3, 12, "2024-01-01", "2025-01-01", 500_000, 1_200, 100 },
                new object[] { 2, "R-2", 4, 7, "2024-01-01", "2025-01-01", 300_000, 600, 50 });
            var servicio = new CarteraService(NullLogger.Instance, contexto);

            // On success RawData carries the portfolio id. Both policies and their two locations
            // are stored under that id.
            DataBaseResponse importada = await servicio.ImportaCartera(cartera, usuario.Id, archivo, TYPE_FILE.SQLITE);
            Assert.Equal(DataBaseState.OK, importada.dataBaseState);
            Assert.Equal(cartera.CarteraId, (int)importada.RawData);
            Assert.Equal(new[] { "R-1", "R-2" }, contexto.TB_Poliza.Where(i => i.CarteraId == cartera.CarteraId).Select(i => i.NumPoliza).OrderBy(i => i).ToArray());
            Assert.Equal(2, contexto.TB_Inciso.Count(i => i.Poliza.CarteraId == cartera.CarteraId));

            // The same file into a portfolio of another type is refused, and nothing is stored.
            var otra = NuevaCartera(TIPO_CARTERA.CUMULOS);
            // A CUMULOS portfolio gives ERROR for an RNV file.
            DataBaseResponse rechazada = await servicio.ImportaCartera(otra, usuario.Id, archivo, TYPE_FILE.SQLITE);
            Assert.Equal(DataBaseState.ERROR, rechazada.dataBaseState);
            Assert.Equal(0, contexto.TB_Poliza.Count(i => i.CarteraId == otra.CarteraId));

            // A file with a bad row gives the validation errors as a file, named in Base64.
            byte[] malo = CarteraRNV(Path.Combine(dir, Guid.NewGuid() + ".db"), new object[] { 1, "R-9", "x", 12, "2024-06-01", "2024-01-01", 800_000, 900, 130 });
            // The bad row has text in TIPO_RIESGO and an end date before its start date. The
            // assignment inside the call makes otra the new RNV portfolio, so the count below
            // checks that portfolio.
            DataBaseResponse invalida = await servicio.ImportaCartera(otra = NuevaCartera(TIPO_CARTERA.RNV), usuario.Id, malo, TYPE_FILE.SQLITE);
            Assert.Equal(DataBaseState.VALIDATION_ERROR, invalida.dataBaseState);
            // RawData holds the UTF-8 file name as Base64, which is resolved against the system
            // temp folder. The test deletes the file after reading it.
            string errores = Path.Combine(Path.GetTempPath(), System.Text.Encoding.UTF8.GetString(Convert.FromBase64String((string)invalida.RawData)));
            Assert.Contains("TIPO_RIESGO", File.ReadAllText(errores));
            File.Delete(errores);
            Assert.Equal(0, contexto.TB_Poliza.Count(i => i.CarteraId == otra.CarteraId));
        }

        [Fact]
        public async Task ImportIntoANewOrAnExistingPortfolioLeavesNoTemporaryFile()
        {
            // The file's policy number is held as is by the file, by the unzipped copy and by the
            // zip stored without compression: no temporary file may hold it after the imports.
            string marca = "R-" + Guid.NewGuid().ToString("N")[..12];
            byte[] archivo = CarteraRNV(Path.Combine(dir, Guid.NewGuid() + ".db"), new object[] { 1, marca, 3, 12, "2024-01-01", "2025-01-01", 500_000, 1_200, 100 });
            // The zip is built in memory.
            using var zip = new MemoryStream();
            // leaveOpen true keeps the MemoryStream usable after the archive is disposed.
            // Disposing the archive first writes the zip's end records, so ToArray below returns a
            // complete zip. NoCompression keeps the marker as plain bytes inside it.
            using (var archivoZip = new System.IO.Compression.ZipArchive(zip, System.IO.Compression.ZipArchiveMode.Create, true))
            using (var entrada = archivoZip.CreateEntry("cartera.db", System.IO.Compression.CompressionLevel.NoCompression).Open())
                entrada.Write(archivo);
            var servicio = new CarteraService(NullLogger.Instance, contexto);

            Assert.Equal(DataBaseState.OK, (await servicio.ImportaCartera(NuevaCartera(TIPO_CARTERA.RNV), usuario.Id, zip.ToArray(), TYPE_FILE.ZIP)).dataBaseState);
            // This second import uses the view-model overload, which creates a new portfolio named
            // after the marker instead of using an existing one.
            Assert.Equal(DataBaseState.OK, (await servicio.ImportaCartera(new CarteraCreateViewModel { Cartera = "Nueva " + marca, Moneda = TIPO_MONEDA.PESOS }, usuario.Id, archivo, TYPE_FILE.SQLITE)).dataBaseState);
            byte[] bytes = System.Text.Encoding.ASCII.GetBytes(marca);
            // Scans temp files named tmp*.tmp, the pattern of Path.GetTempFileName, for the
            // marker's ASCII bytes. A file that cannot be read, for example one still open, counts
            // as not holding the marker.
            Assert.DoesNotContain(Directory.GetFiles(Path.GetTempPath(), "tmp*.tmp"), f =>
            {
                try { return File.ReadAllBytes(f).AsSpan().IndexOf(bytes) >= 0; } catch (Exception) { return false; }
            });
        }

        /// <summary>An independent earthquake location of a regulatory portfolio, with its financial fields.</summary>
        internal static TB_Inciso IncisoSismo() => new TB_Inciso
        {
            RAMO = RAMO.SISMO, IDENTIFICADOR = "I-1", CLAVE_PAIS = 52, INM_VALOR_ASEGURABLE = 1_000_000, CONT_VALOR_ASEGURABLE = 100_000,
            PORCENTAJE_RETENCION = 100, TIPO_PRIMER_RIESGO = "0000", INM_LIMITE_MAXIMO = 1_000_000, CONT_LIMITE_MAXIMO = 100_000, CONSEC_LIMITE_MAXIMO = 0, CONVENIO_LIMITE_MAXIMO = 0,
            INM_DEDUCIBLE = 2, CONT_DEDUCIBLE = 2, CONSEC_DEDUCIBLE = 0, CONVENIO_DEDUCIBLE = 0, INM_COASEGURO = 10, CONT_COASEGURO = 10, CONSEC_COASEGURO = 0, CONVENIO_COASEGURO = 0,
            TIPO_CONSTRUCCION = "C2", NUM_PISOS = 3,
        };

        [Fact]
        public async Task RegulatoryEarthquakeEvaluationStartsTheEngineInATakenCopy()
        {
            // Sets up a regulatory portfolio with one valid independent earthquake policy, its
            // single location, and an evaluation record. SaveChanges gives them ids before the
            // service runs.
            var cartera = NuevaCartera(TIPO_CARTERA.REGULATORIA);
            var poliza = new TB_Poliza
            {
                NumPoliza = "P-1", TipoPoliza = TIPO_POLIZA.INDEPENDIENTE, Ramo = RAMO.SISMO, IsValid = true, AppUserId = usuario.Id, CarteraId = cartera.CarteraId,
                FechaInicio = new DateTime(2024, 1, 1), FechaFin = new DateTime(2024, 12, 31),
                Incisos = new List<TB_Inciso> { IncisoSismo() }
            };
            contexto.TB_Poliza.Add(poliza);
            var evaluacion = new TB_Evaluacion { CarteraId = cartera.CarteraId, Identificador = "E-1", AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Scope = SCOPE_EVALUACION.CARTERA, TipoEvaluacion = TIPO_CALCULO.REGULATORIA };
            contexto.TB_Evaluacion.Add(evaluacion);
            contexto.SaveChanges();
            // The only copy is folder "1" holding "Sistema R.exe". The queue row below is expected
            // to name this folder as its PATM.
            string copia = CopiaMotor("1", "Sistema R.exe");
            var pedido = new EvaluacionViewModel { FechaCorte = new DateTime(2024, 6, 30), Periodos = new List<Periodo>(), Temporalidades = new List<Temporalidad>() };

            // EjecutaEvaluacion writes the input files, takes a copy, starts the process and adds
            // the queue row. On failure, Mensaje becomes the assertion message.
            GenericResponse lanzada = await new EvaluacionService(configuracion, NullLogger.Instance, contexto).EjecutaEvaluacion(evaluacion.EvaluacionId, usuario, pedido);
            Assert.True(lanzada.Success, lanzada.Mensaje);

            // The engine's input: the earthquake location of the independent policy.
            string xml = File.ReadAllText(Path.Combine(dir, "tmp", usuario.Id.ToString(), "SISMO", Constants.File_Independiente));
            Assert.Contains("<NUM_POLIZA>P-1</NUM_POLIZA>", xml);
            Assert.Contains("<TIPO_PRIMER_RIESGO>0000</TIPO_PRIMER_RIESGO>", xml);
            // The copy is taken, the process queued, the evaluation being run.
            Assert.True(File.Exists(Path.Combine(copia, PATM.ArchivoBloqueo)));
            TB_Queue cola = Assert.Single(contexto.TB_Queue);
            // The row joins the copy, the line, type CALCULO, core PATM and the evaluation id in
            // one tuple comparison.
            Assert.Equal((copia, RAMO.SISMO, TIPO_QUEUE.CALCULO, CORE_EVALUACION.PATM, evaluacion.EvaluacionId), (cola.PATM, cola.Ramo, cola.Tipo, cola.Core, cola.ReferenceId));
            Assert.True(cola.ProcesoPID > 0);
            EsperaProceso(cola.ProcesoPID);
            // Clearing the tracker makes the status come from the database and not from the
            // tracked entity.
            contexto.ChangeTracker.Clear();
            Assert.Equal(ESTATUS_EVALUACION.EVALUANDO, contexto.TB_Evaluacion.Single().Estatus);

            // With the only copy taken, a second run does not start and queues nothing.
            GenericResponse segunda = await new EvaluacionService(configuracion, NullLogger.Instance, contexto).EjecutaEvaluacion(evaluacion.EvaluacionId, usuario, pedido);
            Assert.False(segunda.Success);
            Assert.Equal(CultureHelper.GetValue("ERROR_CALCULO_NO_EJECUTADO"), segunda.Mensaje);
            Assert.Single(contexto.TB_Queue);

            // Given back, the copy is taken again.
            new EvaluacionService(configuracion, NullLogger.Instance, contexto).LiberaPATM(copia);
            Assert.False(File.Exists(Path.Combine(copia, PATM.ArchivoBloqueo)));

            // The evaluated policies exported as the import workbooks, in a zip.
            GenericResponse exportada = await new EvaluacionService(configuracion, NullLogger.Instance, contexto).ExportaInformacion(cartera.CarteraId, evaluacion.EvaluacionId);
            Assert.True(exportada.Success, exportada.Mensaje);
            using var zip = new System.IO.Compression.ZipArchive((Stream)exportada.RawData);
            var libro = Assert.Single(zip.Entries);
            Assert.Equal(Constants.File_Independiente_XLSX, libro.Name);
            using var copiaLibro = new MemoryStream();
            // The entry is copied to a MemoryStream, so SpreadsheetDocument gets a stream it can
            // read at any position.
            using (var entrada = libro.Open()) entrada.CopyTo(copiaLibro);
            using var documento = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(copiaLibro, false);
            var hoja = documento.WorkbookPart.Workbook.Descendants<DocumentFormat.OpenXml.Spreadsheet.Sheet>().Single();
            Assert.Equal("TB_Incisos", hoja.Name.Value);
            // The sheet's part is found through its relationship id. Every cell's text is joined
            // with "|" so that one Contains checks them all.
            string celdas = string.Join("|", ((DocumentFormat.OpenXml.Packaging.WorksheetPart)documento.WorkbookPart.GetPartById(hoja.Id)).Worksheet.Descendants<DocumentFormat.OpenXml.Spreadsheet.Cell>().Select(c => c.InnerText));
            Assert.Contains("P-1", celdas);
        }

        [Fact]
        public async Task BothLinesPolicyIsExportedWithEachLocation()
        {
            var cartera = NuevaCartera(TIPO_CARTERA.REGULATORIA);
            // One policy of both lines holds a flood location and an earthquake location, so each
            // writer must split or filter by line.
            contexto.TB_Poliza.Add(new TB_Poliza
            {
                NumPoliza = "M-1", TipoPoliza = TIPO_POLIZA.INDEPENDIENTE, Ramo = RAMO.AMBOS, AppUserId = usuario.Id, CarteraId = cartera.CarteraId,
                FechaInicio = new DateTime(2024, 1, 1), FechaFin = new DateTime(2024, 12, 31),
                Incisos = new List<TB_Inciso> { new TB_Inciso { RAMO = RAMO.HIDRO, TIPO_CONSTRUCCION = "C2", INM_VALOR_ASEGURABLE = 2000 }, new TB_Inciso { RAMO = RAMO.SISMO, TIPO_CONSTRUCCION = "C2", INM_VALOR_ASEGURABLE = 1000 } }
            });
            contexto.SaveChanges();
            // The template the writer copies, as the stand-in provider (stubs/OleDb) reads an Access file.
            string plantilla = Path.Combine(AppContext.BaseDirectory, "Layout", "Independiente_RH-Mex_R.mdb");
            Directory.CreateDirectory(Path.GetDirectoryName(plantilla));
            File.Delete(plantilla);
            using (var conexion = new SqliteConnection($"Data Source={plantilla}"))
            {
                conexion.Open();
                var crea = conexion.CreateCommand();
                crea.CommandText = "CREATE TABLE rrc1 (NUM_REGISTRO, IDENTIFICADOR, NUM_POLIZA, FECHA_INICIO, FECHA_FIN, INM_VALOR_ASEGURABLE, CONT_VALOR_ASEGURABLE, CONSEC_VALOR_ASEGURABLE, CONVENIO_VALOR_ASEGURABLE)";
                crea.ExecuteNonQuery();
            }
            // Pools are cleared so the template file is closed before the writer copies it.
            SqliteConnection.ClearAllPools();

            // The template is deleted right after the write, so it does not remain in the build
            // folder for other tests.
            var archivos = await new NorroRo.Core.Access.AccessService(NullLogger.Instance, contexto).WriteCartera(cartera, dir, RAMO.AMBOS);
            File.Delete(plantilla);
            Assert.NotNull(archivos);
            using (var conexion = new SqliteConnection($"Data Source={archivos.Path_Independiente}"))
            {
                conexion.Open();
                var lee = conexion.CreateCommand();
                // Sorting before group_concat makes the result order fixed. Each location appears
                // once, with its policy number suffixed _H or _S by line.
                lee.CommandText = "SELECT group_concat(NUM_POLIZA) FROM (SELECT NUM_POLIZA FROM rrc1 ORDER BY NUM_POLIZA)";
                Assert.Equal("M-1_H,M-1_S", lee.ExecuteScalar());
            }
            // The flood file of the evaluation core (SQLite) holds the flood location alone.
            archivos = await new NorroRo.Core.SQLite.SQLiteService(NullLogger.Instance, contexto).WriteCartera(cartera, dir, RAMO.HIDRO);
            Assert.NotNull(archivos);
            using (var conexion = new SqliteConnection($"Data Source={archivos.Path_Independiente}"))
            {
                conexion.Open();
                var lee = conexion.CreateCommand();
                lee.CommandText = "SELECT group_concat(NUM_POLIZA) FROM rrc1";
                Assert.Equal("M-1_H", lee.ExecuteScalar());
            }
            SqliteConnection.ClearAllPools();
            // The flood workbook holds the values themselves.
            archivos = await new NorroRo.Core.OpenXML.XLSXService(NullLogger.Instance, contexto).WriteCartera(cartera, dir, RAMO.HIDRO);
            using (var libro = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(archivos.Path_Independiente, false))
                Assert.Contains("M-1_H", libro.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants<DocumentFormat.OpenXml.Spreadsheet.Cell>().Select(c => c.InnerText));
        }

        [Fact]
        public async Task EvaluationCoreRunsLoadThenChunksThenJoinBySettingsFile()
        {
            var cartera = NuevaCartera(TIPO_CARTERA.ACTUALIZADA);
            string copia = CopiaMotor("rcore", "R_Core.exe");
            string usuarioDir = Path.Combine(dir, "tmp", usuario.Id.ToString());
            Directory.CreateDirectory(usuarioDir);
            // Paths for this run: the user folder under dir/tmp, the settings in that folder, and
            // the engine copies under dir/PATM.
            var rutas = new RutasPATM
            {
                User = usuarioDir, Resultados = Path.Combine(usuarioDir, "Resultados"), FileConfig = Path.Combine(usuarioDir, Constants.File_Config),
                PathSystem = Path.Combine(dir, "PATM"), FechaCorte = "2024-06-30", Tr = new[] { 100, 500 },
            };
            var archivos = new ArchivosProceso { Path_Independiente = Path.Combine(usuarioDir, Constants.File_Independiente) };
            var patm = new PATM(NullLogger.Instance, archivos, rutas);
            patm.configCalculo = new ConfigFactory().GetConfigCalculo(CORE_EVALUACION.RCORE, RAMO.SISMO, TIPO_CARTERA.ACTUALIZADA, TIPO_CALCULO.ACTUALIZADA, rutas, archivos);

            // Load step: the copy is taken, the settings written with the portfolio file, R_Core started.
            Assert.Equal(copia, rutas.WorkingPATM = patm.BlockPATM());
            Assert.Null(patm.BlockPATM());
            // The engine is started from the config's working directory, so it must point at the
            // taken copy before Calcula runs.
            patm.configCalculo.WorkingDirectory = rutas.WorkingPATM;
            // Calcula writes the load settings beside FileConfig and starts the process, returning
            // its pid.
            int pid = patm.Calcula();
            Assert.True(pid > 0);
            EsperaProceso(pid);
            var carga = JsonSerializer.Deserialize<Assessment>(File.ReadAllText(Path.Combine(usuarioDir, "config_1.json")));
            Assert.Equal(("L", "S", new DateTime(2024, 6, 30), "100,500"), (carga.ProcessType, carga.Perils, carga.CutOffDate, carga.Tr));
            Assert.Equal(archivos.Path_Independiente, Assert.Single(carga.Portfolios).FileName);

            // Chunks: one settings file and process per chunk; then the join step.
            var cola = new TB_Queue { AppUserId = usuario.Id, CarteraId = cartera.CarteraId, FechaInicio = DateTime.Now, PATM = copia, ProcesoPID = pid, Tipo = TIPO_QUEUE.CALCULO, Ramo = RAMO.SISMO, TipoCartera = TIPO_CARTERA.ACTUALIZADA, Core = CORE_EVALUACION.RCORE };
            contexto.TB_Queue.Add(cola);
            contexto.SaveChanges();
            var servicio = new EvaluacionRCoreService(configuracion, NullLogger.Instance, contexto);
            // EjecutaCalculoRCore writes config_N.json for each chunk N from 1 to pTot, each with
            // process type LC and pIni N. It then moves the row to INTEGRACION.
            Assert.True((await servicio.EjecutaCalculoRCore(cola)).Success);
            for (int chunk = 1; chunk <= carga.pTot; chunk++)
            {
                var parte = JsonSerializer.Deserialize<Assessment>(File.ReadAllText(Path.Combine(usuarioDir, $"config_{chunk}.json")));
                Assert.Equal(("LC", chunk, carga.pTot), (parte.ProcessType, parte.pIni, parte.pTot));
            }
            Assert.Equal(TIPO_QUEUE.INTEGRACION, contexto.TB_Queue.Single().Tipo);
            // Waits on the pid the row holds after the chunk step.
            EsperaProceso(cola.ProcesoPID);

            // The join step rewrites config_1.json with process type LS and moves the row to
            // ANALISIS.
            Assert.True((await servicio.EjecutaIntegracionRCore(cola)).Success);
            Assert.Equal("LS", JsonSerializer.Deserialize<Assessment>(File.ReadAllText(Path.Combine(usuarioDir, "config_1.json"))).ProcessType);
            Assert.Equal(TIPO_QUEUE.ANALISIS, contexto.TB_Queue.Single().Tipo);
            EsperaProceso(cola.ProcesoPID);
            // Gives the copy back so no lock file stays in it.
            patm.UnblockPATM(copia);
        }
    }
}
