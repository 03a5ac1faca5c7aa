/*
 * Runs EvaluacionService on the PostgreSQL context, user, configuration and folder that the
 * ServiciosPg base provides. One test stores a portfolio, a policy and an evaluation, then sets
 * PATH to that folder alone so the engine process can't be launched. It checks that the failed
 * response left no queue row, no evaluating status and no lock file. The other exports two of
 * three policies and reads every cell of the zipped workbooks to confirm that only those two
 * appear. Both run in a collection with parallelization disabled, because PATH is shared by the
 * whole process.
 */
using System.IO.Compression;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.ViewsModels;
using NorroRo.Core.Services;
using NorroRo.Database.Models.Entity;
using Xunit;

namespace NorroRoTests
{
    /// <summary>The tests that take mono off the process's PATH run alone.</summary>
    [CollectionDefinition(nameof(SinMono), DisableParallelization = true)]
    public class SinMono { }

    /// <summary>
    /// EvaluacionService where the engine process does not start (no mono on the PATH), on the
    /// PostgreSQL server named by NORRORO_PG.
    /// </summary>
    [Collection(nameof(SinMono))]
    public class EvaluacionServiceTests : ServiciosPg
    {
        [Fact]
        public async Task EvaluationWhoseEngineDoesNotStartFailsAndQueuesNothing()
        {
            var cartera = new TB_Cartera { Cartera = "Cartera", TipoCartera = TIPO_CARTERA.REGULATORIA, AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Moneda = TIPO_MONEDA.PESOS, Estatus = ESTATUS.ACTIVO };
            contexto.TB_Cartera.Add(cartera);
            // Saving here gives the portfolio its CarteraId, which the policy and the evaluation
            // need.
            contexto.SaveChanges();
            contexto.TB_Poliza.Add(new TB_Poliza
            {
                NumPoliza = "P-1", TipoPoliza = TIPO_POLIZA.INDEPENDIENTE, Ramo = RAMO.SISMO, IsValid = true, AppUserId = usuario.Id, CarteraId = cartera.CarteraId,
                FechaInicio = new DateTime(2024, 1, 1), FechaFin = new DateTime(2024, 12, 31),
                Incisos = new List<TB_Inciso> { CoreServiciosTests.IncisoSismo() }
            });
            var evaluacion = new TB_Evaluacion { CarteraId = cartera.CarteraId, Identificador = "E-1", AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Scope = SCOPE_EVALUACION.CARTERA, TipoEvaluacion = TIPO_CALCULO.REGULATORIA };
            contexto.TB_Evaluacion.Add(evaluacion);
            contexto.SaveChanges();
            var pedido = new EvaluacionViewModel { FechaCorte = new DateTime(2024, 6, 30), Periodos = new List<Periodo>(), Temporalidades = new List<Temporalidad>() };

            // The old PATH is kept so the finally block restores it even if the call throws.
            string path = Environment.GetEnvironmentVariable("PATH");
            GenericResponse lanzada;
            try
            {
                Environment.SetEnvironmentVariable("PATH", dir);
                lanzada = await new EvaluacionService(configuracion, NullLogger.Instance, contexto).EjecutaEvaluacion(evaluacion.EvaluacionId, usuario, pedido);
            }
            finally
            {
                Environment.SetEnvironmentVariable("PATH", path);
            }

            Assert.False(lanzada.Success);
            Assert.Empty(contexto.TB_Queue);
            // Clearing the tracker makes Single read the evaluation's status from the database
            // instead of returning the tracked instance.
            contexto.ChangeTracker.Clear();
            Assert.NotEqual(ESTATUS_EVALUACION.EVALUANDO, contexto.TB_Evaluacion.Single().Estatus);
            // No lock file may remain under dir/PATM/1 once the launch has failed.
            Assert.False(File.Exists(Path.Combine(dir, "PATM", "1", PATM.ArchivoBloqueo)));
        }

        [Fact]
        public async Task ExportOfSelectedPoliciesOfBothLinesHoldsThoseAlone()
        {
            var cartera = new TB_Cartera
            {
                Cartera = "Cartera", TipoCartera = TIPO_CARTERA.REGULATORIA, AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Moneda = TIPO_MONEDA.PESOS, Estatus = ESTATUS.ACTIVO,
                Polizas = new[] { RAMO.SISMO, RAMO.HIDRO, RAMO.HIDRO }.Select((r, i) => new TB_Poliza { NumPoliza = "P-" + i, TipoPoliza = TIPO_POLIZA.INDEPENDIENTE, Ramo = r, AppUserId = usuario.Id,
                    FechaInicio = new DateTime(2024, 1, 1), FechaFin = new DateTime(2024, 12, 31), Incisos = new List<TB_Inciso> { new TB_Inciso { RAMO = r, IDENTIFICADOR = "I-" + i, TIPO_CONSTRUCCION = "C2" } } }).ToList()
            };
            contexto.TB_Cartera.Add(cartera);
            contexto.SaveChanges();

            // Take(2) picks P-0 and P-1, one policy of each line, so both workbooks are expected
            // and P-2 must be left out.
            GenericResponse exportada = await new EvaluacionService(configuracion, NullLogger.Instance, contexto).ExportaInformacion(cartera, cartera.Polizas.Take(2).Select(p => p.PolizaId).ToArray());

            using var zip = new ZipArchive((Stream)exportada.RawData);
            string celdas = string.Join("|", zip.Entries.Select(e =>
            {
                using var libro = new MemoryStream();
                // A zip entry's stream can't seek, so it is copied into a MemoryStream before the
                // Open XML package is opened over it.
                using (var entrada = e.Open()) entrada.CopyTo(libro);
                using var documento = SpreadsheetDocument.Open(libro, false);
                // InnerText is taken as is, with no shared-string lookup, and the cells of all
                // sheets are joined with '|'.
                return string.Join("|", documento.WorkbookPart.WorksheetParts.SelectMany(w => w.Worksheet.Descendants<Cell>()).Select(c => c.InnerText));
            }));
            // Each ramo's workbook, under a name of its own.
            Assert.Contains("P-0", celdas);
            Assert.Equal(2, zip.Entries.Select(e => e.FullName).Distinct().Count());
            Assert.Contains("P-1", celdas);
            Assert.DoesNotContain("P-2", celdas);
        }
    }
}
