using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Common.Tarificacion;
using NorroRo.Core.Services;
using NorroRo.Database.Models.Entity;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// Policy validation (ValidacionService) as the quotation API (ApiTariffServie) calls it.
    /// </summary>
    public class ValidacionPolizaTests : ServiciosPg
    {
        [Fact]
        public async Task RegulatoryQuotationWithoutLocationsIsStoredInvalid()
        {
            var cartera = new TB_Cartera { Estatus = ESTATUS.ACTIVO, IsAQuote = true, TipoCartera = TIPO_CARTERA.REGULATORIA, Cartera = "COT-R", AppUserId = usuario.Id, FechaCreacion = DateTime.Now };
            contexto.TB_Cartera.Add(cartera);
            contexto.TB_Poliza.Add(new TB_Poliza
            {
                NumPoliza = "COT-R", TipoPoliza = TIPO_POLIZA.INDEPENDIENTE, Ramo = RAMO.SISMO, IsValid = true, AppUserId = usuario.Id, Cartera = cartera,
                FechaInicio = new DateTime(2024, 1, 1), FechaFin = new DateTime(2099, 12, 31),
                ValidationResumen = TariffConfig.Serialize(new TariffConfig { Tipo_Resultados = TIPO_CARTERA.REGULATORIA }),
            });
            contexto.SaveChanges();

            DetalleCotizacion calculo = await new ApiTariffServie(configuracion, NullLogger.Instance, contexto).CalculaCotizacion(usuario, cartera.CarteraId);

            Assert.Equal("La cotización no es válida. La cotización no tiene Incisos.", calculo.Mensaje);
            Assert.False(contexto.TB_Poliza.AsNoTracking().Single().IsValid);
        }
    }
}
