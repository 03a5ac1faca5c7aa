using System.Globalization;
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
    /// The dates of an R_Core run as 019's regulatory reader takes them from "Resultados Generales"
    /// (Motores/SISMO), and the cut-off date and location numbers of the executive report
    /// (ReporteService) on the platform's database in SQLite, as in ReportesTests.
    /// </summary>
    [Collection(nameof(ServidorSqlite))]
    public class ReporteEjecutivoFechasTests : IDisposable
    {
        private readonly string archivo = Path.Combine(Path.GetTempPath(), $"norroro_{Guid.NewGuid():N}.db");
        private readonly string servidorAntes = Environment.GetEnvironmentVariable("NORRORO_DB_SERVER");
        private readonly (CultureInfo, CultureInfo) culturaAntes = (CultureInfo.CurrentCulture, CultureInfo.CurrentUICulture);
        private readonly ApplicationDbContext contexto;

        public ReporteEjecutivoFechasTests()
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
            var linea = new ResultadoEvaluacion
            {
                ValorAsegurable = 2_000_000, ValorAsegurado = 2_000_000, ValorRetenido = 1_600_000, Prima_Total = 4_000, Prima_Retenida = 3_200, SP_Total = 1_000, SP_Retenido = 800,
                Periodos = Periodos.GetPeriodosDefault().Select(p => { p.Total = 100 * p.Anio; p.Retenido = p.Total / 2; return p; }).ToList(),
            };
            var evaluacion = new TB_Evaluacion
            {
                Cartera = cartera, Identificador = "Evaluación", AppUser = usuario, FechaCreacion = DateTime.Now, FechaCorte = new DateTime(2025, 3, 31), Ramos = RAMO.SISMO,
                TipoEvaluacion = TIPO_CALCULO.REGULATORIA, Resultados = ResultadoTools.SerializeResultados(new Resultado { SISMO = linea }),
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
