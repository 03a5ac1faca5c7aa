using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Xml.Linq;
using ICSharpCode.SharpZipLib.Zip;
using Microsoft.Data.Sqlite;
using R.Cartera;
using Xunit;

namespace RCoreTests
{
    /// <summary>
    /// Runs R_Core's jobs on the shipped sample (Ejemplo) in the order the program runs them:
    /// L, LC for chunks 1 and 2, LS, then esc on the sample scenario. Each job is a process of
    /// its own (Lanzador), behind the licence record of the tests.
    /// </summary>
    public class Muestra : IDisposable
    {
        public static readonly string Programa = AppDomain.CurrentDomain.BaseDirectory;
        public readonly string Resultados;
        public readonly (int codigo, string salida)[] Trabajos;

        public Muestra()
        {
            Resultados = Path.Combine(Path.GetTempPath(), "rcore_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Resultados);
            string ejemplo = Path.Combine(Programa, "Ejemplo");
            string ajustes = Ajustes(Resultados, new[] {
                (1, Path.Combine(ejemplo, "cartera_individual.sqlite")), (2, Path.Combine(ejemplo, "cartera_colectiva.sqlite")),
                (3, Path.Combine(ejemplo, "cartera_cumulos.sqlite")), (4, Path.Combine(ejemplo, "cartera_rnv.sqlite")) });
            Trabajos = new[] { "L 1 2", "LC 1 2", "LC 2 2", "LS 1 2", "esc 1 1" }.Select(t => Ejecuta(ajustes + " " + t)).ToArray();
        }

        public void Dispose() => Directory.Delete(Resultados, true);

        /// <summary>The settings of a run on these portfolios, written as the web side writes them, in the results folder.</summary>
        public static string Ajustes(string resultados, (int tipo, string archivo)[] carteras)
        {
            string archivo = Path.Combine(resultados, "ajustes.json");
            File.WriteAllText(archivo, JsonSerializer.Serialize(new
            {
                ProcessType = "L", pIni = 1, pTot = 2, Perils = "SISMO", CutOffDate = "2026-06-30T00:00:00", PortfolioType = 1,
                Portfolios = carteras.Select(c => new { Type = c.tipo, FileName = c.archivo }).ToArray(),
                ResultsPath = resultados, SystemPath = Programa, Scenario = Path.Combine(Programa, "Ejemplo", "escenario.zip"),
                shapefiles = new[] { new { countryCode = 52, peril = "SISMO", shapefile = Path.Combine(Programa, "System", "System52", "AGSismo.shp") } },
                extraFields = new string[0],
            }));
            return "\"" + archivo + "\"";
        }

        /// <summary>Runs the program (the tests' own, or R_Core.exe) with these arguments in a Spanish system; gives its exit code and output.</summary>
        public static (int, string) Ejecuta(string argumentos, string exe = "RCoreTests.exe")
        {
            var inicio = new ProcessStartInfo("mono", $"\"{Path.Combine(Programa, exe)}\" {argumentos}")
            {
                UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = Programa,
            };
            inicio.EnvironmentVariables["MONO_IOMAP"] = "all";
            inicio.EnvironmentVariables["LANG"] = "es_MX.UTF-8";
            using (var p = Process.Start(inicio))
            {
                string salida = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return (p.ExitCode, salida);
            }
        }
    }

    public class TrabajosTests : IClassFixture<Muestra>
    {
        readonly Muestra m;
        public TrabajosTests(Muestra muestra) { m = muestra; }

        string Archivo(string nombre) => Path.Combine(m.Resultados, nombre);

        /// <summary>A portfolio read back, as the later jobs read it, from the files that job L wrote in the folder.</summary>
        public static CCartera Cartera(string carpeta, string sufijo = "")
        {
            System.Threading.Thread.CurrentThread.CurrentCulture = new CultureInfo("es-MX");
            var cartera = new CCartera();
            int[] errores = new int[5], registros = new int[5], advertencias = new int[5];
            cartera.cargarBinario_miniR(Path.Combine(carpeta, $"portfolioData{sufijo}.bin"), ref errores, ref registros, ref advertencias);
            cartera.openEdis(Path.Combine(carpeta, $"buildings{sufijo}.bin"));
            cartera.cargaIDXEdificiosUnix(Path.Combine(carpeta, $"buildings{sufijo}.idx"));
            cartera.closeEdis();
            return cartera;
        }

        static double Dinero(string celda) => double.Parse(celda, NumberStyles.Currency, new CultureInfo("es-MX"));

        /// <summary>E(P) of each scenario of a .FUE file.</summary>
        double[] Perdidas(string fue) => File.ReadAllLines(Archivo(fue)).Skip(1).Select(l => double.Parse(l.Split('|')[4], CultureInfo.InvariantCulture)).ToArray();

        [Fact]
        public void LoadWritesTheReserveAndNormalPortfoliosAndTheirErrors()
        {
            Assert.True(m.Trabajos[0].codigo == 0, m.Trabajos[0].salida);
            // normal pass: the individual policy's two buildings, the collective policy's two, the
            // cluster's two buildings from its master table and the non-valuable risk
            var cartera = Cartera(m.Resultados);
            Assert.Equal(3, cartera.NumPolizas);
            Assert.Equal(6, cartera.NumEdificios);
            Assert.Single(cartera.DatosRiesgosNoValuables);
            // the reserve pass holds only the building marked RESERVA
            Assert.Equal(1, Cartera(m.Resultados, "_reserve").NumEdificios);
            foreach (string f in new[] { "_ErroresColectiva.txt", "_Errores_Reserva.txt" })
                Assert.True(File.Exists(Archivo(f)), f);
            Assert.Equal(new[] { "Errores:", "Advertencias:" }, File.ReadAllLines(Archivo("_Errores.txt")));
        }

        [Fact]
        public void EachChunkWritesItsScenarioAndPremiumFiles()
        {
            Assert.True(m.Trabajos[1].codigo == 0 && m.Trabajos[2].codigo == 0, m.Trabajos[1].salida + m.Trabajos[2].salida);
            foreach (string parte in new[] { "1", "2", "1_reserve", "2_reserve" })
                foreach (string tipo in new[] { "p", "a" })
                    Assert.True(new FileInfo(Archivo($"{tipo}S1_{parte}.bin")).Length > 0, $"{tipo}S1_{parte}.bin");
        }

        [Fact]
        public void AccumulationWritesLossTablesGeneralResultsAndProject()
        {
            Assert.True(m.Trabajos[3].codigo == 0, m.Trabajos[3].salida);
            // the 20 scenarios of the hazard file, every one of frequency 0.002; the losses grow with the intensity
            double[] total = Perdidas("res_SISMO_TOTAL.FUE"), retenida = Perdidas("res_SISMO_RETENIDO.FUE");
            Assert.Equal(Datos.NumEscenarios, total.Length);
            Assert.True(total.Zip(total.Skip(1), (a, b) => a < b).All(x => x));
            Assert.True(retenida.Zip(total, (r, t) => r < t).All(x => x));

            // general results: the retained premium is that of the scenarios plus that of the non-valuable risk
            using (var con = new SqliteConnection("Data Source=" + Archivo("Resultados Generales_SISMO.xls")))
            {
                con.Open();
                var cmd = con.CreateCommand();
                cmd.CommandText = "SELECT F FROM \"Resultados Generales\" WHERE rowid IN (15, 28) ORDER BY rowid";
                var celdas = new[] { "", "" };
                using (var r = cmd.ExecuteReader())
                    for (int i = 0; r.Read(); i++) celdas[i] = r.GetString(0);
                Assert.Equal(Datos.Frecuencia * retenida.Sum() + Dinero(celdas[1]), Dinero(celdas[0]), 2);
            }
            SqliteConnection.ClearAllPools();

            // the PML curve of the evaluation grows with the return period, below the value exposed
            var pml = XDocument.Load(Archivo("DatosEvaluacion_SISMO.xml")).Root.Element("PML_Total").Elements().Where(e => e.Name.LocalName.StartsWith("PML_")).Select(e => (double)e).ToArray();
            Assert.Equal(9, pml.Length);
            Assert.True(pml.Zip(pml.Skip(1), (a, b) => 0 < a && a < b).All(x => x) && pml.Last() < 4700000);

            // the project holds the model's results with the same PML, the portfolio and its messages
            using (var zip = new ZipFile(Archivo("Resultados.resSisR")))
            {
                var nombres = zip.Cast<ZipEntry>().Select(e => Path.GetFileName(e.Name)).ToArray();
                foreach (string n in new[] { "SISMO.datSave", "SISMO.datSave.xml", "Cartera.datCartera", "Advertencias.datAdvertencias", "Errores.datErrores", "RiesgosNV.datRNV", "weltezo.cor" })
                    Assert.Contains(n, nombres);
                var xml = zip.Cast<ZipEntry>().First(e => e.Name.EndsWith("SISMO.datSave.xml"));
                var pmlProyecto = XDocument.Load(zip.GetInputStream(xml)).Root.Element("PML_Total").Elements().Where(e => e.Name.LocalName.StartsWith("PML_")).Select(e => (double)e);
                Assert.Equal(pml, pmlProyecto);
            }
            // the grouping zones of the settings: the values and premiums of the buildings of each zone
            var zonas = new WELTEZO.FileTypes.Shape();
            Assert.True(zonas.OpenRead(Archivo("ProcAut_AG_SISMO_Mexico.shp")));
            var valores = new System.Collections.Generic.Dictionary<string, (double valor, double prima)>();
            for (int i = 1; i <= zonas.NumRecords; i++)
            {
                zonas.LeeRecord(i, System.Text.Encoding.Default);
                valores[zonas.GetCurrentValueOfField("ZONA_SISMO").ToString().Trim()] = ((double)zonas.GetCurrentValueOfField("VALASEG"), (double)zonas.GetCurrentValueOfField("PR_T"));
            }
            zonas.Close();
            Assert.Equal(1200000 + 1000000 + 4000000, valores["Z1"].valor);
            Assert.Equal(2000000 + 1000000, valores["Z2"].valor);
            Assert.InRange((valores["Z1"].prima + valores["Z2"].prima) / (Datos.Frecuencia * total.Sum()), 0.995, 1.005);
        }

        [Fact]
        public void ScenarioGivesTheLossOfTheSameIntensityInTheHazardFile()
        {
            Assert.True(m.Trabajos[4].codigo == 0, m.Trabajos[4].salida);
            var linea = File.ReadAllLines(Archivo("ResScenario_SISMO.csv"))[1].Split(',');
            Assert.Equal("SISMO", linea[0]);
            Assert.Equal("\"Sismo costa\"", linea[1]);
            // the scenario's 300 cm/s² is that of scenario 15 of the hazard file
            double total = double.Parse(linea[3], CultureInfo.InvariantCulture), retenida = double.Parse(linea[4], CultureInfo.InvariantCulture);
            Assert.Equal(300.0, Datos.Intensidad(15));
            Assert.Equal(Perdidas("res_SISMO_RETENIDO.FUE")[14], retenida, 0);
            Assert.InRange(total / Perdidas("res_SISMO_TOTAL.FUE")[14], 0.995, 1.005);
        }
    }

    public class CargaYArgumentosTests
    {
        [Fact]
        public void LoadReadsAnAccessPortfolio()
        {
            string resultados = Path.Combine(Path.GetTempPath(), "rcore_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(resultados);
            var (codigo, salida) = Muestra.Ejecuta(Muestra.Ajustes(resultados, new[] { (1, Path.Combine(Muestra.Programa, "Ejemplo", "cartera_individual.accdb")) }) + " L 1 1");

            Assert.True(codigo == 0, salida);
            Assert.Equal(2, TrabajosTests.Cartera(resultados).NumEdificios);
            Assert.Equal(1, TrabajosTests.Cartera(resultados, "_reserve").NumEdificios);
            Directory.Delete(resultados, true);
        }

        [Fact]
        public void InvalidBuildingIsReportedInTheErrorFile()
        {
            string resultados = Path.Combine(Path.GetTempPath(), "rcore_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(resultados);
            string cartera = Path.Combine(resultados, "cartera.sqlite");
            Carteras.Tabla(cartera, "TB_INCISOS", Carteras.ColumnasIncisos,
                Carteras.Inciso(1, "I-1", -99.02, 19.0, 1000000, 0, 100, 0),
                Carteras.Inciso(2, "I-2", -99.02, 19.0, 1000000, 0, 100, 0, clase: "ClaseInexistente"));

            var (codigo, salida) = Muestra.Ejecuta(Muestra.Ajustes(resultados, new[] { (1, cartera) }) + " L 1 1");

            Assert.True(codigo == 0, salida);
            Assert.Equal(1, TrabajosTests.Cartera(resultados).NumEdificios);
            string texto = File.ReadAllText(Path.Combine(resultados, "_Errores.txt"));
            Assert.Contains("ClaseInexistente", texto);
            Directory.Delete(resultados, true);
        }

        [Fact]
        public void TooFewArgumentsStopTheJob()
        {
            var (codigo, salida) = Muestra.Ejecuta("ajustes.json L 1");
            Assert.Equal(255, codigo);
            Assert.Contains("The number of parameters is wrong.", salida);
        }

        [Fact]
        public void WithoutItsLicenceFileTheProgramStopsAtTheLicenceCheck()
        {
            string licencia = Path.Combine(Muestra.Programa, "ERNARCCOMP.weltezo");
            var (codigo, salida) = Muestra.Ejecuta("ajustes.json L 1 1", "R_Core.exe");
            // the check opens the licence file with OpenOrCreate and leaves an empty one behind
            File.Delete(licencia);
            Assert.Equal(255, codigo);
            Assert.DoesNotContain("The number of parameters is wrong.", salida);
        }
    }
}
