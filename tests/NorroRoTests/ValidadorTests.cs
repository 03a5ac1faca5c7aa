/*
 * Tests validators directly against the database that ServiciosPg sets up, and through
 * ValidacionService. One test seeds a postal code and checks that two validators copy its
 * coordinates onto an earthquake item. Another checks that the consequential-loss limit is the
 * only field flagged. ValidaAgrupada saves a grouped policy with the given layer limits, validates
 * its portfolio, reads the stored IsValid, then validates the same policy alone and returns both
 * answers.
 */
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Core.Services;
using NorroRo.Core.Validator;
using NorroRo.Database.Models.Entity;
using Xunit;

namespace NorroRoTests
{
    /// <summary>The validators that ValidacionService runs on each item of a portfolio.</summary>
    public class ValidadorTests : ServiciosPg
    {
        [Fact]
        public void EarthquakeItemTakesTheCoordinatesOfItsPostalCode()
        {
            // CP 6000 matches the CODIGO_LOCALIZACION of the item below, which is built without
            // coordinates.
            contexto.TB_CodigoPostal.Add(new TB_CodigoPostal { CP = 6000, LatitudFPL = 19.43, LongitudFPL = -99.13 });
            contexto.SaveChanges();
            // Each validator gets a fresh item, so the second cannot pass on coordinates the first
            // one set.
            foreach (IValidador validador in new IValidador[] { new AValidador(contexto), new CValidador(contexto) })
            {
                var inciso = new TB_Inciso { RAMO = RAMO.SISMO, CLAVE_PAIS = 52, CODIGO_LOCALIZACION = 6000 };
                validador.ValidaLocalizacion(inciso);
                Assert.Equal((19.43, -99.13), (inciso.LATITUD, inciso.LONGITUD));
            }
        }

        [Fact]
        public void ConsequentialLossFlagChecksItsOwnLimit()
        {
            // Position 2 of the first-risk type is consequential loss, as the engine reads it.
            foreach (Validador validador in new Validador[] { new AValidador(contexto), new RValidador(contexto) })
            {
                ((IValidador)validador).ValidaFinancieros(new TB_Poliza { TipoPoliza = TIPO_POLIZA.INDEPENDIENTE }, new TB_Inciso
                {
                    RAMO = RAMO.SISMO, PORCENTAJE_RETENCION = 100, TIPO_PRIMER_RIESGO = "1101",
                    CONSEC_VALOR_ASEGURABLE = 100_000, CONSEC_LIMITE_MAXIMO = 150_000, CONSEC_DEDUCIBLE = 0, CONSEC_COASEGURO = 0,
                });
                // Exactly one field is flagged, the consequential-loss limit, set at 150,000
                // against an insurable value of 100,000.
                Assert.Equal("CONSEC_LIMITE_MAXIMO", Assert.Single(validador.fields).Campo);
            }
        }

        /// <summary>
        /// An AGRUPADA policy with these layer limits, validated in its portfolio and then alone:
        /// whether the portfolio run leaves it valid, and what the single run answers.
        /// </summary>
        private async Task<(bool, DataBaseState)> ValidaAgrupada(params double?[] limites)
        {
            // Layers are numbered "0", "1", … in the order of limites; the tests name layer 0 the
            // deductible layer.
            var poliza = new TB_Poliza
            {
                NumPoliza = "C-1", TipoPoliza = TIPO_POLIZA.AGRUPADA, Ramo = RAMO.SISMO, IsValid = true, AppUserId = usuario.Id,
                Incisos = new List<TB_Inciso> { new TB_Inciso { RAMO = RAMO.SISMO, LATITUD = 19.4, LONGITUD = -99.1, USO_INMUEBLE = 1, TIPO_CONSTRUCCION = "C2", NUM_PISOS = 3, INM_VALOR_ASEGURABLE = 1000 } },
                Capas = limites.Select((limite, i) => new TB_Capa { NumeroCapa = $"{i}", LimiteMaximo = limite, Retencion = 100, Coaseguro = 0 }).ToList(),
            };
            // One SaveChanges stores the portfolio with its policy, item and layers.
            var cartera = new TB_Cartera { Cartera = "C", TipoCartera = TIPO_CARTERA.ACTUALIZADA, Estatus = ESTATUS.ACTIVO, AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Polizas = new List<TB_Poliza> { poliza } };
            contexto.TB_Cartera.Add(cartera);
            contexto.SaveChanges();
            var servicio = new ValidacionService(NullLogger.Instance, contexto);
            await servicio.ValidaCartera(cartera);
            // AsNoTracking reads the IsValid that the portfolio run stored, not the tracked policy
            // object.
            bool valida = contexto.TB_Poliza.AsNoTracking().Single().IsValid;
            // The same policy object is then validated on its own, and only its dataBaseState is
            // returned.
            return (valida, (await servicio.ValidaPolizaActualizada(poliza)).dataBaseState);
        }

        [Fact]
        public async Task PortfolioRejectsAGroupedPolicyWithOnlyItsDeductibleLayer()
        {
            // A single layer: the portfolio run marks the policy invalid, and the single run
            // answers VALIDATION_CAPAS_ERROR.
            Assert.Equal((false, DataBaseState.VALIDATION_CAPAS_ERROR), await ValidaAgrupada(100));
        }

        [Fact]
        public async Task DeductibleLayerWithoutALimitCountsAsZero()
        {
            // A null limit on layer 0 with 500 on layer 1 passes both runs.
            Assert.Equal((true, DataBaseState.OK), await ValidaAgrupada(null, 500));
        }
    }
}
