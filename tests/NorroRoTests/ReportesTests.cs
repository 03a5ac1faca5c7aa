using System.Globalization;
using System.IO.Compression;
using Microsoft.Data.Sqlite;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.Resultados;
using NorroRo.Core.Services;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using UglyToad.PdfPig;
using WELTEZO.WebAuth.Models.Entities;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// Runs alone: it names the platform's database server (NORRORO_DB_SERVER) for the whole process.
    /// </summary>
    [CollectionDefinition(nameof(ServidorSqlite), DisableParallelization = true)]
    public class ServidorSqlite { }

    /// <summary>
    /// The executive report (ReporteService), whose SQL runs as written, on the platform's database
    /// in SQLite (NORRORO_DB_SERVER=SQLITE; the database made by 023's migrations): an evaluation's
    /// stored results of both lines, read by the report's queries, give one PDF per line in a zip; its
    /// cut-off date and location numbers; and the dates of an R_Core run as 019's regulatory reader takes them.
    /// </summary>
    [Collection(nameof(ServidorSqlite))]
    public class ReportesTests : IDisposable
    {
        private readonly string archivo = Path.Combine(Path.GetTempPath(), $"norroro_{Guid.NewGuid():N}.db");
        private readonly string servidorAntes = Environment.GetEnvironmentVariable("NORRORO_DB_SERVER");
        private readonly (CultureInfo, CultureInfo) culturaAntes = (CultureInfo.CurrentCulture, CultureInfo.CurrentUICulture);
        private readonly ApplicationDbContext contexto;

        public ReportesTests()
        {
            Environment.SetEnvironmentVariable("NORRORO_DB_SERVER", "SQLITE");
            CultureInfo.CurrentCulture = CultureInfo.CurrentUICulture = new CultureInfo("es-MX");
            contexto = new ApplicationDbContext(new DbContextOptionsBuilder<ApplicationDbContext>().UseSqlite($"Data Source={archivo}").Options);
            contexto.Database.Migrate();
        }

        public void Dispose()
        {
            contexto.Dispose();
            SqliteConnection.ClearAllPools();
            File.Delete(archivo);
            Environment.SetEnvironmentVariable("NORRORO_DB_SERVER", servidorAntes);
            (CultureInfo.CurrentCulture, CultureInfo.CurrentUICulture) = culturaAntes;
        }

        private static ResultadoEvaluacion Linea(double asegurable, double pml) => new ResultadoEvaluacion
        {
            ValorAsegurable = asegurable, ValorAsegurado = asegurable, ValorRetenido = asegurable * 0.8,
            Prima_Total = asegurable * 0.002, Prima_Retenida = asegurable * 0.0016, SP_Total = 1_000, SP_Retenido = 800,
            // The default return periods, the loss growing with the period up to pml at 2,500 years.
            Periodos = Periodos.GetPeriodosDefault().Select(p => { p.Total = pml * p.Anio / 2_500; p.Retenido = p.Total / 2; return p; }).ToList(),
        };

        [Fact]
        public async Task ExecutiveReportOfBothLinesFromTheStoredResults()
        {
            var usuario = new AppUser { UserName = "eva", Nombre = "Eva" };
            var cartera = new TB_Cartera { Cartera = "Cartera ejecutiva", Cliente = "Aseguradora del Norte", TipoCartera = TIPO_CARTERA.REGULATORIA, AppUser = usuario, FechaCreacion = DateTime.Now, Moneda = TIPO_MONEDA.PESOS, Estatus = ESTATUS.ACTIVO };
            var incisos = new List<TB_Inciso>
            {
                new TB_Inciso { RAMO = RAMO.SISMO, IDENTIFICADOR = "1", TIPO_CONSTRUCCION = "C2", USO_INMUEBLE = 1, NUM_PISOS = 3 },
                new TB_Inciso { RAMO = RAMO.SISMO, IDENTIFICADOR = "2", TIPO_CONSTRUCCION = "M1", USO_INMUEBLE = 2, NUM_PISOS = 1 },
                new TB_Inciso { RAMO = RAMO.HIDRO, IDENTIFICADOR = "3", TIPO_CONSTRUCCION = "HMex_Casa_Hab", USO_INMUEBLE = 1, NUM_PISOS = 2 },
                new TB_Inciso { RAMO = RAMO.HIDRO, IDENTIFICADOR = "4", TIPO_CONSTRUCCION = "HMex_Casa_Hab", USO_INMUEBLE = 1, NUM_PISOS = 1 },
            };
            contexto.TB_Poliza.Add(new TB_Poliza { NumPoliza = "POL-EJ-1", TipoPoliza = TIPO_POLIZA.INDEPENDIENTE, Ramo = RAMO.AMBOS, AppUser = usuario, Cartera = cartera, Incisos = incisos });
            var evaluacion = new TB_Evaluacion
            {
                Cartera = cartera, Identificador = "Evaluación 2024", AppUser = usuario, FechaCreacion = DateTime.Now, Ramos = RAMO.AMBOS, TipoEvaluacion = TIPO_CALCULO.REGULATORIA,
                Resultados = ResultadoTools.SerializeResultados(new Resultado { SISMO = Linea(3_000_000, 400_000), HIDRO = Linea(1_000_000, 90_000) }),
            };
            contexto.TB_Evaluacion.Add(evaluacion);
            contexto.SaveChanges();
            // The locations' results as the results step stores them: earthquake zones 12 and 17
            // (Mexico City, Guanajuato), flood zone 1 (Aguascalientes) and the Alfa 1 zone of the
            // Yucatán peninsula, which is no state's and ranks first.
            (TB_Inciso Inciso, string Zagr, double Valor)[] filas = { (incisos[0], "Z_12", 2_000_000), (incisos[1], "Z_17", 1_000_000), (incisos[2], "1", 1_000_000), (incisos[3], "A1 Pen Yuc", 1_500_000) };
            foreach (var (inciso, zagr, valor) in filas)
                contexto.TB_Resultado.Add(new TB_Resultado
                {
                    EvaluacionId = evaluacion.EvaluacionId, Ramo = inciso.RAMO, NUMREG = inciso.Id, ZAGR = zagr, NUM_POLIZA = "POL-EJ-1",
                    Asegurable = valor, Asegurada = valor, Retenida = valor * 0.8, PR_T = valor * 0.002, PR_R = valor * 0.0016, LATITUD = 19.4, LONGITUD = -99.1,
                });
            contexto.SaveChanges();

            DataBaseResponse reporte = await new ReporteService(NullLogger.Instance, contexto).GeneraReporteRamos(evaluacion.EvaluacionId, cartera.CarteraId, RAMO.AMBOS);

            Assert.Equal((DataBaseState.OK, "application/octet-stream"), (reporte.dataBaseState, reporte.Mensaje));
            using var zip = new ZipArchive(new MemoryStream((byte[])reporte.RawData));
            Assert.Equal(new[] { "reporte_sismo.pdf", "reporte_hidro.pdf" }, zip.Entries.Select(e => e.Name));
            string Texto(string nombre)
            {
                using var copia = new MemoryStream();
                using (var entrada = zip.GetEntry(nombre).Open()) entrada.CopyTo(copia);
                using var pdf = PdfDocument.Open(copia.ToArray());
                return string.Concat(pdf.GetPages().Select(p => p.Text));
            }
            string sismo = Texto("reporte_sismo.pdf"), hidro = Texto("reporte_hidro.pdf");
            Assert.Contains("ASEGURADORA DEL NORTE", sismo);
            // What the report's queries read from the results: the earthquake zones by state
            // (Mexico City first, 1 record, $2,000,000), by structure type, the largest policies; the
            // flood zone's state, though a zone of no state ranks before it, and its largest locations.
            Assert.Contains("09CDMX1$2,000,000", sismo);
            Assert.Contains("C21$2,000,000", sismo);
            Assert.Contains("POL-EJ-1Z_123C21$4,000.00$3,200.00", sismo);
            Assert.Contains("01Aguascalientes1$1,000,000", hidro);
            Assert.Contains("HMex_Casa_Hab1$2,000.00$1,600.00", hidro);
        }

        [Fact]
        public void RCoreRunGivesTheCutOffFromD5AndTheRunDateFromD4()
        {
            var lector = new NorroRo.Calculo.Resultados.Regulatorio.ResultadosSismo(NullLogger.Instance) { DirResultados = Path.Combine(AppContext.BaseDirectory, "Motores", "SISMO") };
            var resultado = new Resultado();
            lector.RecuperaResultados(lector.ValidaArchivosResultados(RAMO.SISMO), ref resultado);

            // R_Core ran on 15/12/2026 with the cut-off 30/06/2026 (027 writes the cut-off with its time).
            Assert.Equal(("30/06/2026 01:33:31 a. m.", "15/12/2026"), (resultado.SISMO.FechaCorte, resultado.SISMO.FechaEvaluacion));
        }

        /// <summary>The text of the earthquake report of an evaluation cut off on 31/03/2025, with its one location.</summary>
        private async Task<(string Texto, int Inciso)> Reporte()
        {
            var usuario = new AppUser { UserName = "eva", Nombre = "Eva" };
            var cartera = new TB_Cartera { Cartera = "Cartera", TipoCartera = TIPO_CARTERA.REGULATORIA, AppUser = usuario, FechaCreacion = DateTime.Now, Moneda = TIPO_MONEDA.PESOS, Estatus = ESTATUS.ACTIVO };
            var inciso = new TB_Inciso { RAMO = RAMO.SISMO, IDENTIFICADOR = "1", TIPO_CONSTRUCCION = "C2", USO_INMUEBLE = 1, NUM_PISOS = 3 };
            contexto.TB_Poliza.Add(new TB_Poliza { NumPoliza = "POL-A", TipoPoliza = TIPO_POLIZA.INDEPENDIENTE, Ramo = RAMO.SISMO, AppUser = usuario, Cartera = cartera, Incisos = new List<TB_Inciso> { inciso } });
            var evaluacion = new TB_Evaluacion
            {
                Cartera = cartera, Identificador = "Evaluación", AppUser = usuario, FechaCreacion = DateTime.Now, FechaCorte = new DateTime(2025, 3, 31), Ramos = RAMO.SISMO,
                TipoEvaluacion = TIPO_CALCULO.REGULATORIA, Resultados = ResultadoTools.SerializeResultados(new Resultado { SISMO = Linea(2_000_000, 250_000) }),
            };
            contexto.TB_Evaluacion.Add(evaluacion);
            contexto.SaveChanges();
            contexto.TB_Resultado.Add(new TB_Resultado
            {
                EvaluacionId = evaluacion.EvaluacionId, Ramo = RAMO.SISMO, NUMREG = inciso.Id, ZAGR = "Z_12", NUM_POLIZA = "POL-A",
                Asegurable = 2_000_000, Asegurada = 2_000_000, Retenida = 1_600_000, PR_T = 4_000, PR_R = 3_200, LATITUD = 19.4, LONGITUD = -99.1,
            });
            contexto.SaveChanges();

            DataBaseResponse reporte = await new ReporteService(NullLogger.Instance, contexto).GeneraReporteEjecutivoEvaluacion(evaluacion.EvaluacionId, cartera.CarteraId, RAMO.SISMO);
            using var pdf = PdfDocument.Open((byte[])reporte.RawData);
            return (string.Concat(pdf.GetPages().Select(p => p.Text)), inciso.Id);
        }

        [Fact]
        public async Task ExecutiveReportPrintsTheEvaluationsCutOffDate()
        {
            var (texto, _) = await Reporte();
            Assert.Contains("31/03/2025", texto);
        }

        [Fact]
        public async Task ExecutiveReportRanksLocationsWithTheirNumbers()
        {
            var (texto, inciso) = await Reporte();
            // Número de registro, zone, floors, structure type, use, premiums.
            Assert.Contains($"Prima Retenida{inciso}Z_123C21$4,000.00$3,200.00", texto);
        }
    }
}
