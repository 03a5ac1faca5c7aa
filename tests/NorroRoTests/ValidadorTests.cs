using NorroRo.Common;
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
            contexto.TB_CodigoPostal.Add(new TB_CodigoPostal { CP = 6000, LatitudFPL = 19.43, LongitudFPL = -99.13 });
            contexto.SaveChanges();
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
                Assert.Equal("CONSEC_LIMITE_MAXIMO", Assert.Single(validador.fields).Campo);
            }
        }
    }
}
