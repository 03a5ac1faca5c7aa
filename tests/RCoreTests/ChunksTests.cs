using System;
using System.IO;
using Xunit;

namespace RCoreTests
{
    /// <summary>
    /// More chunks than the hazard file's scenarios make ranges of (at least 10 scenarios a
    /// range; the sample has 20, so 3 chunks give one range): the chunks beyond them have no
    /// scenario to compute, and LS adds up the one that has.
    /// </summary>
    public class ChunksTests
    {
        [Fact]
        public void ChunksBeyondTheScenarioRangesComputeNothingAndTheJoinAddsUpTheRest()
        {
            string resultados = Path.Combine(Path.GetTempPath(), "rcore_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(resultados);
            try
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
            finally
            {
                Directory.Delete(resultados, true);
            }
        }
    }
}
