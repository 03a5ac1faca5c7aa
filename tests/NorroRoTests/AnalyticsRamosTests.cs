/*
 * Checks that AnalyticsService builds its charts from the locations stored under one portfolio.
 * One policy carries two earthquake locations with the same location code and one flood location
 * with none. The chart by line of business must then count 2 and 1 under the localized line names,
 * and the earthquake chart by location must show a single code.
 */
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Core.Services;
using NorroRo.Database.Models.Entity;
using NorroRo.Locale;
using Xunit;

namespace NorroRoTests
{
    /// <summary>The analytics charts of a portfolio (AnalyticsService) read from its stored locations.</summary>
    public class AnalyticsRamosTests : ServiciosPg
    {
        [Fact]
        public async Task LocationsByLineOfBusinessAreLabelledByName()
        {
            // The portfolio is not added on its own; it is reached through the policy's
            // navigation, so adding the policy inserts both.
            var cartera = new TB_Cartera { Cartera = "Analítica", TipoCartera = TIPO_CARTERA.ACTUALIZADA, AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Moneda = TIPO_MONEDA.PESOS, Estatus = ESTATUS.ACTIVO };
            // Identifier "2" appears under both perils, so the expected counts of 2 and 1 come
            // from rows per peril, not from distinct identifiers.
            contexto.TB_Poliza.Add(new TB_Poliza
            {
                NumPoliza = "P-1", TipoPoliza = TIPO_POLIZA.INDEPENDIENTE, Ramo = RAMO.AMBOS, AppUserId = usuario.Id, Cartera = cartera,
                Incisos = new List<TB_Inciso>
                {
                    new TB_Inciso { RAMO = RAMO.SISMO, IDENTIFICADOR = "1", TIPO_CONSTRUCCION = "C2", CODIGO_LOCALIZACION = 64000 },
                    new TB_Inciso { RAMO = RAMO.SISMO, IDENTIFICADOR = "2", TIPO_CONSTRUCCION = "C2", CODIGO_LOCALIZACION = 64000 },
                    new TB_Inciso { RAMO = RAMO.HIDRO, IDENTIFICADOR = "2", TIPO_CONSTRUCCION = "HMex_Casa_Hab" },
                },
            });
            // Saving assigns cartera.CarteraId, which the chart queries below filter on.
            contexto.SaveChanges();

            GraficaBarra grafica = await new AnalyticsService(NullLogger.Instance, contexto).GetIncisosPorRamo(cartera.CarteraId);
            Assert.Equal(new[] { CultureHelper.GetValue("Sismo"), CultureHelper.GetValue("Hidro") }, grafica.Labels);
            // The order matters: earthquake first, then flood, with the counts given as doubles.
            Assert.Equal(new[] { 2.0, 1.0 }, grafica.Datasets);
            // Items per location: by location code, not by construction.
            Assert.Equal(new[] { "64000" }, (await new AnalyticsService(NullLogger.Instance, contexto).GetIncisosPorUbicacion(cartera.CarteraId, RAMO.SISMO)).Labels);
        }
    }
}
