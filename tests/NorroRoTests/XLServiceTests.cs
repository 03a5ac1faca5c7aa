using System.Diagnostics;
using System.Globalization;
using System.IO.Compression;
using System.Reflection;
using System.Text.Json;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Common.ViewsModels;
using NorroRo.Core.Services;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// The Resultados.resSisR that R_Core's jobs L, LC and LS write for the sample's individual
    /// portfolio. Each job runs as tests/RCoreTests runs it: a process of the tests' launcher
    /// (RCoreTests.exe under mono), behind the licence record of those tests.
    /// </summary>
    public class ProyectoRCore : IDisposable
    {
        public readonly string Resultados = Directory.CreateTempSubdirectory("norroro-xl").FullName;
        public string Archivo => Path.Combine(Resultados, "Resultados.resSisR");

        public ProyectoRCore()
        {
            string lanzador = typeof(ProyectoRCore).Assembly.GetCustomAttributes<AssemblyMetadataAttribute>().Single(a => a.Key == "RCoreTests").Value;
            string programa = Path.GetDirectoryName(Path.GetFullPath(lanzador));
            string ajustes = Path.Combine(Resultados, "ajustes.json");
            File.WriteAllText(ajustes, JsonSerializer.Serialize(new
            {
                ProcessType = "L", pIni = 1, pTot = 1, Perils = "SISMO", CutOffDate = "2026-06-30T00:00:00", PortfolioType = 1,
                Portfolios = new[] { new { Type = 1, FileName = Path.Combine(programa, "Ejemplo", "cartera_individual.sqlite") } },
                ResultsPath = Resultados, SystemPath = programa, Scenario = Path.Combine(programa, "Ejemplo", "escenario.zip"),
                shapefiles = new[] { new { countryCode = 52, peril = "SISMO", shapefile = Path.Combine(programa, "System", "System52", "AGSismo.shp") } },
                extraFields = new string[0],
            }));
            foreach (string trabajo in new[] { "L 1 1", "LC 1 1", "LS 1 1" })
            {
                var inicio = new ProcessStartInfo("mono", $"\"{Path.GetFullPath(lanzador)}\" \"{ajustes}\" {trabajo}")
                {
                    UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = programa,
                };
                inicio.Environment["MONO_IOMAP"] = "all";
                inicio.Environment["LANG"] = "es_MX.UTF-8";
                using var p = Process.Start(inicio);
                string salida = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                Assert.True(p.ExitCode == 0, trabajo + ": " + salida);
            }
        }

        public void Dispose() => Directory.Delete(Resultados, true);
    }

    /// <summary>
    /// 022's XLService, the XL layers of an earthquake evaluation, on the result project that R_Core
    /// writes (part 046 reads it through 027), stored as the platform stores an evaluation's results,
    /// or opened from the project (InitXLServiceRCore): the layers' premiums, which 027's
    /// generaPrimasXL prices on the retained loss, and clearing the layers.
    /// </summary>
    public class XLServiceTests : IClassFixture<ProyectoRCore>, IDisposable
    {
        private const int Evaluacion = 7;
        private readonly string dir = Directory.CreateTempSubdirectory("norroro-xl-store").FullName;
        private readonly XLService servicio;
        private readonly XLService servicioRCore = new XLService(NullLogger.Instance);
        private readonly ProyectoRCore proyecto;
        private readonly CultureInfo antes = CultureInfo.CurrentCulture, antesUI = CultureInfo.CurrentUICulture;

        public XLServiceTests(ProyectoRCore proyecto)
        {
            // 027 reads the culture's two-letter name, as the engines do; the web host runs in one.
            CultureInfo.CurrentCulture = CultureInfo.CurrentUICulture = new CultureInfo("es-MX");
            this.proyecto = proyecto;
            string store = Path.Combine(dir, "Store", HashHelper.CreateMD5(Evaluacion.ToString()));
            Directory.CreateDirectory(store);
            File.Copy(proyecto.Archivo, Path.Combine(store, "Resultados.resSisR"));
            var configuracion = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string> { ["TMP_SISTEMA"] = dir }).Build();
            servicio = new XLService(NullLogger.Instance, configuracion);
        }

        public void Dispose()
        {
            CultureInfo.CurrentCulture = antes;
            CultureInfo.CurrentUICulture = antesUI;
            Directory.Delete(dir, true);
        }

        private static XLViewModel Pedido(RAMO ramo, params (double limite, double retencion)[] capas) => new XLViewModel
        {
            EvaluacionId = Evaluacion,
            Modelo = ramo,
            Capas = capas.Select(c => new LayerViewModel { LimiteMaximo = c.limite, Retencion = c.retencion }).ToList(),
            Config = new SimulacionConfig { NumeroSimulaciones = 2000, Semilla = 3 },
            PerdidaAcumuladoAnual = true,
        };

        private static double Dinero(string s) => double.Parse(s, NumberStyles.Currency, CultureInfo.CurrentCulture);

        private XLResponseViewModel Procesa(XLViewModel pedido)
        {
            var inicio = servicio.InitXLService(pedido);
            Assert.True(inicio.Sucess, inicio.Mensaje);
            return servicio.ProcessService(pedido);
        }

        [Fact]
        public void TwoLayersGiveThePremiumTableCurvesAndSimulationOfTheModel()
        {
            var pedido = Pedido(RAMO.SISMO, (300000, 100), (1500000, 20));
            var respuesta = Procesa(pedido);

            // one row per layer and one for the retention; what a layer keeps is at most its band's loss
            Assert.Equal(new[] { "Capa 1", "Capa 2", "Retención" }, respuesta.TablaPrimas.Select(f => f.Legenda));
            var neta = respuesta.TablaPrimas.Select(f => Dinero(f.PrimaNeta)).ToArray();
            var bruta = respuesta.TablaPrimas.Select(f => Dinero(f.PrimaBruta)).ToArray();
            Assert.All(bruta, b => Assert.True(b > 0));
            Assert.Equal(bruta[0], neta[0], 0.02);
            Assert.Equal(0.2 * bruta[1], neta[1], 0.02);
            Assert.Equal(neta[0] + neta[1], neta[2], 0.02);
            // the bands' losses add up to the loss up to the top limit, as one layer up to it gives
            // (to the accuracy of 027's premium integral, 50 points a band on a log scale)
            var unaCapa = Procesa(Pedido(RAMO.SISMO, (1500000, 100))).TablaPrimas;
            Assert.InRange((bruta[0] + bruta[1]) / Dinero(unaCapa[0].PrimaBruta), 0.95, 1.05);

            // PML before and after the layers at the same return periods; the layers take a part of it
            respuesta = Procesa(pedido);
            var curvas = respuesta.Curvas;
            Assert.Equal(curvas.PerdidasBruta.Select(c => c.X), curvas.PerdidasNeta.Select(c => c.X));
            Assert.All(curvas.PerdidasBruta.Zip(curvas.PerdidasNeta), c => Assert.True(c.Second.Y <= c.First.Y));
            Assert.Contains(curvas.PerdidasBruta.Zip(curvas.PerdidasNeta), c => c.Second.Y < c.First.Y);
            // the annual aggregate loss of the simulated years grows with the return period
            Assert.Equal(curvas.PerdidasBruta.Select(c => c.X), curvas.Acumulada.Select(c => c.X));
            Assert.True(curvas.Acumulada.Zip(curvas.Acumulada.Skip(1), (a, b) => a.Y <= b.Y).All(x => x) && curvas.Acumulada.Last().Y > 0);

            // a layer added, then all cleared: back to the model's one layer, kept whole
            Assert.NotNull(servicio.AgregaCapa(RAMO.SISMO));
            Assert.Equal(4, servicio.RecuperaTablaPrimas(RAMO.SISMO).Count);
            Assert.True(servicio.LimpiaCapas(RAMO.SISMO));
            var limpia = servicio.RecuperaTablaPrimas(RAMO.SISMO);
            Assert.Equal(new[] { "Capa 1", "Retención" }, limpia.Select(f => f.Legenda));
            Assert.Equal(limpia[0].PrimaBruta, limpia[0].PrimaNeta);

            // the simulated events, one line each after the header
            Procesa(pedido);
            string sim = servicio.GeneraArchivoSim(pedido);
            var lineas = File.ReadAllLines(sim);
            File.Delete(sim);
            Assert.Equal("    N     Time      Before XL   After XL", lineas[0]);
            Assert.True(lineas.Length > 1);
            var evento = lineas[1].Split(' ').Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
            Assert.True(evento[3] <= evento[2] && evento[1] < 2000);

            // a model that the results do not hold is refused
            var hidro = servicio.InitXLService(Pedido(RAMO.HIDRO, (300000, 100)));
            Assert.False(hidro.Sucess);
            Assert.Contains("HIDRO", hidro.Mensaje);
        }

        [Fact]
        public void NetLossKeepsTheRetentionTheLayerShareAndAllAboveTheTopLimit()
        {
            // with the model's own layer (the whole retained value, kept) the net loss is the gross loss
            var bruta = Procesa(Pedido(RAMO.SISMO)).Curvas.PerdidasBruta.Select(c => c.Y).ToArray();
            Assert.Equal(bruta, Procesa(Pedido(RAMO.SISMO)).Curvas.PerdidasNeta.Select(c => c.Y));

            // the 50-year loss below the retention, the 100- to 500-year losses in the layer that keeps
            // 20 %, the 1000-year loss and above over the top limit
            double retencion = (bruta[0] + bruta[1]) / 2, tope = (bruta[3] + bruta[4]) / 2;
            var neta = Procesa(Pedido(RAMO.SISMO, (retencion, 100), (tope, 20))).Curvas.PerdidasNeta.Select(c => c.Y).ToArray();
            for (int i = 0; i < bruta.Length; i++)
            {
                double esperada = bruta[i] <= retencion ? bruta[i]
                    : bruta[i] <= tope ? retencion + 0.2 * (bruta[i] - retencion)
                    : retencion + 0.2 * (tope - retencion) + (bruta[i] - tope);
                Assert.Equal(esperada, neta[i], 6);
            }
            Assert.True(bruta[0] < retencion && bruta[1] > retencion && bruta[3] < tope && bruta[4] > tope);
        }

        private void Inicia(params (double limite, double retencion)[] capas)
        {
            var pedido = new XLViewModel
            {
                Modelo = RAMO.SISMO,
                Capas = capas.Select(c => new LayerViewModel { LimiteMaximo = c.limite, Retencion = c.retencion }).ToList(),
                Config = new SimulacionConfig { NumeroSimulaciones = 2000, Semilla = 3 },
            };
            Assert.True(servicioRCore.InitXLServiceRCore(pedido, proyecto.Archivo).Sucess);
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
            double prima = double.Parse(servicioRCore.RecuperaTablaPrimas(RAMO.SISMO)[0].PrimaBruta, NumberStyles.Currency);
            // to the accuracy of the premium integral (50 points on a log scale: about 5 % over here)
            Assert.InRange(prima / (double)resultados.Prima.Retenida, 0.95, 1.1);
        }

        [Fact]
        public void LimpiaCapasLeavesTheModelsOneLayerAfterFourLayers()
        {
            Inicia((500000, 100), (1200000, 60), (2500000, 25), (6795000, 0));
            Assert.True(servicioRCore.LimpiaCapas(RAMO.SISMO));
            var tabla = servicioRCore.RecuperaTablaPrimas(RAMO.SISMO);
            Assert.Equal(new[] { "Capa 1", "Retención" }, tabla.Select(f => f.Legenda));
            Assert.Equal(tabla[0].PrimaBruta, tabla[0].PrimaNeta);
        }
    }
}
