using System.Globalization;
using System.IO.Compression;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Common.ViewsModels;
using NorroRo.Core.Services;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// 022's XLService on R_Core's result project (ProyectoRCore): the layers' premiums, which 027's
    /// generaPrimasXL prices on the retained loss, and clearing the layers.
    /// </summary>
    public class XLPrimasTests : IClassFixture<ProyectoRCore>, IDisposable
    {
        private readonly ProyectoRCore proyecto;
        private readonly XLService servicio = new XLService(NullLogger.Instance);
        private readonly CultureInfo antes = CultureInfo.CurrentCulture, antesUI = CultureInfo.CurrentUICulture;

        public XLPrimasTests(ProyectoRCore proyecto)
        {
            this.proyecto = proyecto;
            CultureInfo.CurrentCulture = CultureInfo.CurrentUICulture = new CultureInfo("es-MX");
        }

        public void Dispose()
        {
            CultureInfo.CurrentCulture = antes;
            CultureInfo.CurrentUICulture = antesUI;
        }

        private void Inicia(params (double limite, double retencion)[] capas)
        {
            var pedido = new XLViewModel
            {
                Modelo = RAMO.SISMO,
                Capas = capas.Select(c => new LayerViewModel { LimiteMaximo = c.limite, Retencion = c.retencion }).ToList(),
                Config = new SimulacionConfig { NumeroSimulaciones = 2000, Semilla = 3 },
            };
            Assert.True(servicio.InitXLServiceRCore(pedido, proyecto.Archivo).Sucess);
        }

        [Fact]
        public void OneLayerOverTheRetainedValueIsPricedAtTheExpectedAnnualRetainedLoss()
        {
            // the model's results as 027 reads them from the project (022 takes 027 through 046, not for the tests' compile)
            string datSave = Path.Combine(proyecto.Resultados, "SISMO-xl.datSave");
            using (var zip = ZipFile.OpenRead(proyecto.Archivo))
                zip.Entries.Single(e => e.FullName.Split('/', '\\').Last() == "SISMO.datSave").ExtractToFile(datSave, true);
            dynamic resultados = Type.GetType("R.ResEvaluacion.CResEvaluacion, RResEvaluacion").GetMethod("cargarProyecto").Invoke(null, new object[] { datSave });

            Inicia(((double)resultados.Valores.Retenida, 100));
            double prima = double.Parse(servicio.RecuperaTablaPrimas(RAMO.SISMO)[0].PrimaBruta, NumberStyles.Currency);
            // to the accuracy of the premium integral (50 points on a log scale: about 5 % over here)
            Assert.InRange(prima / (double)resultados.Prima.Retenida, 0.95, 1.1);
        }

        [Fact]
        public void LimpiaCapasLeavesTheModelsOneLayerAfterFourLayers()
        {
            Inicia((500000, 100), (1200000, 60), (2500000, 25), (6795000, 0));
            Assert.True(servicio.LimpiaCapas(RAMO.SISMO));
            var tabla = servicio.RecuperaTablaPrimas(RAMO.SISMO);
            Assert.Equal(new[] { "Capa 1", "Retención" }, tabla.Select(f => f.Legenda));
            Assert.Equal(tabla[0].PrimaBruta, tabla[0].PrimaNeta);
        }
    }
}
