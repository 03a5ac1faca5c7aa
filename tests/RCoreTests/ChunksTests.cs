using System;
using System.Globalization;
using System.IO;
using Microsoft.Data.Sqlite;
using Xunit;

namespace RCoreTests
{
    /// <summary>
    /// L, LC and LS on settings of the tests' own. More chunks than the hazard file's scenarios
    /// make ranges of (at least 10 scenarios a range; the sample has 20, so 3 chunks give one
    /// range): the chunks beyond them have no scenario to compute, and LS adds up the one that has.
    /// </summary>
    public class ChunksTests : IDisposable
    {
        readonly string resultados = Path.Combine(Path.GetTempPath(), "rcore_" + Guid.NewGuid().ToString("N"));

        public ChunksTests() => Directory.CreateDirectory(resultados);

        public void Dispose() => Directory.Delete(resultados, true);

        [Fact]
        public void ChunksBeyondTheScenarioRangesComputeNothingAndTheJoinAddsUpTheRest()
        {
            string ajustes = Muestra.Ajustes(resultados, new[] { (1, Path.Combine(Muestra.Programa, "Ejemplo", "cartera_individual.sqlite")) });
            foreach (string trabajo in new[] { "L 1 3", "LC 1 3", "LC 2 3", "LC 3 3", "LS 1 3" })
            {
                var (codigo, salida) = Muestra.Ejecuta(ajustes + " " + trabajo);
                Assert.True(codigo == 0, trabajo + ": " + salida);
            }
            Assert.True(new FileInfo(Path.Combine(resultados, "pS1_1.bin")).Length > 0);
            Assert.False(File.Exists(Path.Combine(resultados, "pS1_3.bin")));
            Assert.True(File.Exists(Path.Combine(resultados, "Resultados.resSisR")));
        }

        [Fact]
        public void FirstRiskSumOfTwoIndividualPortfoliosIsTheirInsuredSum()
        {
            // a second individual policy: 1 000 000 retained at 50 %
            string otra = Path.Combine(resultados, "cartera.sqlite");
            Carteras.Tabla(otra, "TB_INCISOS", Carteras.ColumnasIncisos, Carteras.Inciso(9, "I-9", -99.02, 19.0, 1000000, 0, 50, 0));
            string ajustes = Muestra.Ajustes(resultados, new[] { (1, Path.Combine(Muestra.Programa, "Ejemplo", "cartera_individual.sqlite")), (1, otra) });
            foreach (string trabajo in new[] { "L 1 1", "LC 1 1", "LS 1 1" })
                Assert.Equal(0, Muestra.Ejecuta(ajustes + " " + trabajo).Item1);
            // the general results' first-risk sum (D26) is that of both: 3 200 000 + 1 000 000
            using (var con = new SqliteConnection("Data Source=" + Path.Combine(resultados, "Resultados Generales_SISMO.xls")))
            {
                con.Open();
                var cmd = con.CreateCommand();
                cmd.CommandText = "SELECT D FROM \"Resultados Generales\" WHERE rowid = 25";
                Assert.Equal(4200000, double.Parse((string)cmd.ExecuteScalar(), NumberStyles.Currency, new CultureInfo("es-MX")), 2);
            }
            SqliteConnection.ClearAllPools();
        }
    }
}
