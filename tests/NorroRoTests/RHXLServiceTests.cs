using System.Diagnostics;
using System.Globalization;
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
    /// 022's RHXLService over the .resrh that SistemaR.exe's job LS writes for its sample portfolio
    /// (jobs L, LC and LS run behind the licence check by the program of tests/EnginesTests, each in
    /// a process of its own), asked for XL layers as a page of the platform asks.
    /// </summary>
    public class RHXLServiceTests : IDisposable
    {
        private readonly string dir = Directory.CreateTempSubdirectory("norroro-rhxl").FullName;

        public void Dispose() => Directory.Delete(dir, true);

        /// <summary>The output folder of tests/EnginesTests (same configuration), where SistemaR's System/ and Ejemplo/ ship.</summary>
        private static string Motor()
        {
            var tfm = new DirectoryInfo(AppContext.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar));
            return Path.Combine(tfm.Parent.Parent.Parent.Parent.FullName, "EnginesTests", "bin", tfm.Parent.Name, "net48");
        }

        private static void Corre(string motor, string ajustes, string trabajo)
        {
            var inicio = new ProcessStartInfo("mono", $"\"{Path.Combine(motor, "EnginesTests.exe")}\" galdenor \"{ajustes}\" {trabajo} 1 1")
            {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true, WorkingDirectory = motor,
            };
            inicio.Environment["MONO_IOMAP"] = "all";
            using var p = Process.Start(inicio);
            string salida = p.StandardOutput.ReadToEnd() + p.StandardError.ReadToEnd();
            p.WaitForExit();
            Assert.True(p.ExitCode == 0, trabajo + ": " + salida);
        }

        private static double Importe(string texto) => double.Parse(texto, NumberStyles.Currency);

        /// <summary>Runs the test in the platform's culture (008 formats its amounts in the current one).</summary>
        private static void EnEsMx(Action prueba)
        {
            var antes = (CultureInfo.CurrentCulture, CultureInfo.CurrentUICulture);
            CultureInfo.CurrentCulture = CultureInfo.CurrentUICulture = new CultureInfo("es-MX");
            try { prueba(); }
            finally { (CultureInfo.CurrentCulture, CultureInfo.CurrentUICulture) = antes; }
        }

        [Fact]
        public void LayersOverSistemaRsProjectGivePremiumsPmlAndCurves() => EnEsMx(() =>
        {
            // LS writes the project into the evaluation's Store folder, where the service looks.
            string motor = Motor();
            string store = Path.Combine(dir, "Store", HashHelper.CreateMD5("7"));
            Directory.CreateDirectory(store);
            string ajustes = Path.Combine(dir, "ajustes.json");
            File.WriteAllText(ajustes, JsonSerializer.Serialize(new
            {
                CutOffDate = "2024-06-30T00:00:00",
                Portfolios = new[] { new { Type = 1, FileName = Path.Combine(motor, "Ejemplo", "cartera.xml") } },
                ResultsPath = store, SystemPath = motor + Path.DirectorySeparatorChar, Scenario = "",
            }));
            foreach (string trabajo in new[] { "L", "LC", "LS" }) Corre(motor, ajustes, trabajo);
            Assert.True(File.Exists(Path.Combine(store, "ProyectoResultado.resrh")));

            // The engine copy's System folder holds 008's layer table.
            string sistema = Path.Combine(dir, "PATM", "R-Core_RHMEX", "System");
            Directory.CreateDirectory(sistema);
            File.Copy(Path.Combine(AppContext.BaseDirectory, "System", "Structure.bin"), Path.Combine(sistema, "Structure.bin"));
            var configuracion = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
            {
                ["TMP_SISTEMA"] = dir, ["PATM"] = Path.Combine(dir, "PATM"),
            }).Build();

            // The sample's losses are rare (no loss reaches an annual rate of 1). Kept up to 1 M,
            // ceded from 1 M to 6 M; the sample's PML at 2,500 years is about 5 M.
            var servicio = new RHXLService(NullLogger.Instance, configuracion);
            var pedido = new XLViewModel
            {
                EvaluacionId = 7, Modelo = RAMO.HIDRO,
                Capas = new List<LayerViewModel> { new() { LimiteMaximo = 1e6, Retencion = 100 }, new() { LimiteMaximo = 6e6, Retencion = 0 } },
            };
            Assert.True(servicio.InitXLService(pedido).Sucess);
            var primas = servicio.RecuperaTablaPrimas();
            Assert.Equal(2, primas.Count);
            Assert.True(Importe(primas[0].PrimaNeta) > 0);
            Assert.Equal(0, Importe(primas[1].PrimaNeta));
            Assert.All(primas, p => Assert.True(Importe(p.PrimaBruta) > 0));
            var respuesta = servicio.ProcessService(pedido);
            Assert.True(respuesta.Sucess);
            Assert.Equal(30, respuesta.TablaPML.Count);
            Assert.Equal(1e6, Importe(respuesta.TablaPML[29].Value), 0);
            Assert.Equal(31, respuesta.Curvas.PerdidasBruta.Count);
            Assert.Equal(new double[] { 50, 100, 200, 500, 1000, 1500, 2500 }, respuesta.Curvas.PerdidasNeta.Select(c => c.X));
            Assert.InRange(respuesta.Curvas.PerdidasNeta[0].Y, 1, 1e6);
            Assert.InRange(respuesta.Curvas.PerdidasNeta[6].Y, 1e6 - 1, 1e6 + 1);
        });

        [Fact]
        public void UnreadableProjectFailsTheStart()
        {
            string store = Path.Combine(dir, "Store", HashHelper.CreateMD5("8"));
            Directory.CreateDirectory(store);
            File.WriteAllText(Path.Combine(store, "ProyectoResultado.resrh"), "no es un proyecto");
            var configuracion = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
            {
                ["TMP_SISTEMA"] = dir, ["PATM"] = Path.Combine(dir, "PATM"),
            }).Build();

            var inicio = new RHXLService(NullLogger.Instance, configuracion).InitXLService(new XLViewModel { EvaluacionId = 8, Modelo = RAMO.HIDRO, Capas = new List<LayerViewModel>() });
            Assert.Equal((false, "Error al iniciar XL Service."), (inicio.Sucess, inicio.Mensaje));
        }

        /// <summary>
        /// The premium table as 008 leaves it when the loss curve can't be simulated (a project
        /// whose PML is the same at every period): the layer-loss and reinstatement columns empty.
        /// </summary>
        [Fact]
        public void EmptyLayerLossColumnLeavesItsItemEmpty() => EnEsMx(() =>
        {
            var tabla = new System.Data.DataTable();
            foreach (string columna in new[] { "Capa", "Prima", "PerdidaCapa", "Reinstalacion", "Reinstala_Promedio" }) tabla.Columns.Add(columna);
            tabla.Rows.Add("Capa 1", "$1,500.25");

            var prima = Assert.Single(new RHXLService(NullLogger.Instance).RecuperaTabla(tabla));
            Assert.Equal(("Capa 1", 1500.25, null), (prima.Legenda, Importe(prima.PrimaNeta), prima.PrimaBruta));
        });
    }
}
