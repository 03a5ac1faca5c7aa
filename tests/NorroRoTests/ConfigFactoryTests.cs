/*
 * Checks that ConfigFactory turns an engine choice, a line, a portfolio type and a calculation
 * type into a settings object, and that each object writes the JSON settings and builds the
 * command line its engine reads. Each test takes the paths from Rutas, which point into its own
 * temporary folder, and asks the factory for a config. It then reads the written JSON back as
 * Assessment, or compares the text that BuildArguments returns. Dispose removes the folder, so
 * files written by one test never reach another.
 */
using System.Text.Json;
using NorroRo.Calculo;
using NorroRo.Common;
using Sistema_R_Core.Common;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// ConfigFactory picks the engine; the config writes the settings JSON and the command line
    /// that R_Core.exe (029) and SistemaR.exe (028) read.
    /// </summary>
    public class ConfigFactoryTests : IDisposable
    {
        /// <summary>
        /// xUnit makes a new instance for each test, so every test gets a fresh folder. Dispose
        /// deletes that folder recursively, along with everything written under it.
        /// </summary>
        private readonly string dir = Directory.CreateTempSubdirectory("norroro-cfg").FullName;

        public void Dispose() => Directory.Delete(dir, true);

        /// <summary>
        /// Return periods 100 and 500 come back in the R_Core settings as the text "100,500". The
        /// cut-off date is passed as text and returns in the JSON as a DateTime.
        /// </summary>
        private RutasPATM Rutas() => new RutasPATM
        {
            FechaCorte = "2024-03-31",
            Resultados = Path.Combine(dir, "Resultados"),
            PathSystem = Path.Combine(dir, "R-Core"),
            FileConfig = Path.Combine(dir, "config{0}.json"),
            Tr = new[] { 100, 500 },
        };

        [Fact]
        public void EarthquakeRunGoesToRCoreWithTheSettingsItReads()
        {
            var archivos = new ArchivosProceso { Path_Independiente = Path.Combine(dir, "independiente.db") };
            // RCORE with earthquake and updated portfolio and calculation gives the R_Core.exe
            // config.
            var config = new ConfigFactory().GetConfigCalculo(CORE_EVALUACION.RCORE, RAMO.SISMO, TIPO_CARTERA.ACTUALIZADA, TIPO_CALCULO.ACTUALIZADA, Rutas(), archivos);

            var rcore = Assert.IsType<ConfigCalculoRCore>(config);
            Assert.Equal("R_Core.exe", rcore.FileName);
            // Carteras is set after the factory call. This single independent file is what the
            // JSON's Portfolios list and its PortfolioType "ind" come from.
            rcore.Carteras = new List<Cartera> { new Cartera { FileName = archivos.Path_Independiente, Type = TypeFile.INDEPENDIENTE } };
            rcore.WriteConfig(new ExtraConfigRCore { CutOffDate = "2024-03-31", DisasterCash = 1 });

            // The load-step settings are read from config_1.json in the folder of the FileConfig
            // pattern.
            var assessment = JsonSerializer.Deserialize<Assessment>(File.ReadAllText(Path.Combine(dir, "config_1.json")));
            Assert.Equal("L", assessment.ProcessType);
            Assert.Equal("S", assessment.Perils);
            Assert.Equal(new DateTime(2024, 3, 31), assessment.CutOffDate);
            Assert.Equal(portfolioType.ind, assessment.PortfolioType);
            Assert.Equal(portfolioType.ind, Assert.Single(assessment.Portfolios).Type);
            Assert.Equal("100,500", assessment.Tr);
            Assert.Equal(1, assessment.DisasterCash);
            // The arguments are the quoted settings path, process type L, chunk 1, then the total
            // chunk count.
            Assert.Equal($"\"{rcore.Path_Json_Config}\" L 1 {rcore.TotalChunk}", rcore.BuildArguments());

            rcore.WorkingDirectory = Path.Combine(dir, "PATM");
            // Once a working directory is set, the start info runs mono on the quoted R_Core.exe
            // path inside that folder, followed by the same arguments.
            var start = rcore.InformacionSistema();
            Assert.Equal("mono", start.FileName);
            Assert.Equal($"\"{Path.Combine(dir, "PATM", "R_Core.exe")}\" {rcore.BuildArguments()}", start.Arguments);
        }

        [Fact]
        public void RegulatoryHydroRunGoesToSistemaRInOneChunk()
        {
            var archivos = new ArchivosProceso { Path_Colectiva = Path.Combine(dir, "colectiva.db") };
            // HIDRO with regulatory portfolio and calculation, and process type LC, gives the
            // SistemaR config instead.
            var config = new ConfigFactory().GetConfigCalculo(CORE_EVALUACION.RCORE, RAMO.HIDRO, TIPO_CARTERA.REGULATORIA, TIPO_CALCULO.REGULATORIA, Rutas(), archivos, TIPO_PROCESO.LC);

            var rhmex = Assert.IsType<ConfigCalculoRCore_RHMEX>(config);
            Assert.Equal("SistemaR.exe", rhmex.FileName);
            rhmex.WriteConfig();

            var assessment = JsonSerializer.Deserialize<Assessment>(File.ReadAllText(rhmex.Path_Json_Config));
            Assert.Equal("LC", assessment.ProcessType);
            Assert.Equal("H", assessment.Perils);
            Assert.Equal(portfolioType.col, assessment.PortfolioType);
            Assert.Equal(1, assessment.pTot);
            // Rutas gives 100 and 500, yet this JSON holds the fixed list shown, so here the
            // return periods do not come from RutasPATM.
            Assert.Equal("0,50,100,250,500,1000,1500,2500", assessment.Tr);
            // The tail is process type LC, chunk 1, then total 1, matching pTot 1 above.
            Assert.EndsWith(" LC 1 1", rhmex.BuildArguments());
        }

        [Fact]
        public void LegacyHydroEngineGetsEachPathAsOneArgument()
        {
            var rutas = Rutas();
            // The spaces in the results folder and in both input file names make each path check
            // that it is quoted as one argument.
            rutas.Resultados = Path.Combine(dir, "Mis Resultados");
            var archivos = new ArchivosProceso { Path_Independiente = Path.Combine(dir, "mi independiente.mdb"), Path_Colectiva = Path.Combine(dir, "mi colectiva.mdb") };
            var config = new ConfigFactory().GetConfigCalculo(CORE_EVALUACION.PATM, RAMO.HIDRO, TIPO_CARTERA.REGULATORIA, TIPO_CALCULO.REGULATORIA, rutas, archivos);

            var rhmex = Assert.IsType<NorroRo.Calculo.CustomCalculo.RHMexConfig>(config);
            Assert.Equal("RH-Mex.exe", rhmex.FileName);
            // Expected order: cut-off date, the number 3, four result and error files in the
            // results folder, then the independent and collective files, each path quoted.
            Assert.Equal($"2024-03-31 3 \"{Path.Combine(rutas.Resultados, "Resultados001.xml")}\" \"{Path.Combine(rutas.Resultados, "Error001.txt")}\" \"{Path.Combine(rutas.Resultados, "2Error001.txt")}\" \"{Path.Combine(rutas.Resultados, "indicadorError001.txt")}\" \"{archivos.Path_Independiente}\" \"{archivos.Path_Colectiva}\"", rhmex.BuildArguments());
        }

        [Fact]
        public void AnUnknownPortfolioTypeGetsNoEngine()
        {
            // CUMULOS has no config here. The factory returns null instead of throwing.
            Assert.Null(new ConfigFactory().GetConfigCalculo(CORE_EVALUACION.RCORE, RAMO.SISMO, TIPO_CARTERA.CUMULOS, TIPO_CALCULO.CUMULOS, Rutas(), new ArchivosProceso()));
        }
    }
}
