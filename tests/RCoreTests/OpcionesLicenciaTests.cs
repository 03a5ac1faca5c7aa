/*
 * Runs R_Core's jobs as separate processes through Muestra, each test in a fresh temporary results
 * folder, to check what the tests' licence allows. One test rewrites the settings to ask for
 * per-policy scenario losses and checks that L and LC still succeed but write no *LossesTmp.lss
 * file. The other puts "sinreserva" first and checks that LS still writes the total loss table.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.Json;
using Xunit;

namespace RCoreTests
{
    /// <summary>
    /// R_Core's jobs on settings of the tests' own, behind the tests' licence
    /// (Lanzador.Licencia: no per-policy scenario losses; reserves unless "sinreserva").
    /// </summary>
    public class OpcionesLicenciaTests : IDisposable
    {
        /// <summary>
        /// xUnit builds one instance per test, so each test gets its own folder, which Dispose
        /// removes with its contents.
        /// </summary>
        readonly string resultados = Path.Combine(Path.GetTempPath(), "rcore_" + Guid.NewGuid().ToString("N"));

        public OpcionesLicenciaTests() => Directory.CreateDirectory(resultados);

        public void Dispose() => Directory.Delete(resultados, true);

        [Fact]
        public void AnOptionTheLicenceDoesNotEnableIsNotRun()
        {
            // Ajustes returns the path in quotes for the command line; Trim drops them so the file
            // can be read and rewritten, and the later command line quotes it again.
            string ajustes = Muestra.Ajustes(resultados, new[] { (1, Path.Combine(Muestra.Programa, "Ejemplo", "cartera_individual.sqlite")) }).Trim('"');
            // the settings ask for the losses of each scenario by policy
            var campos = JsonSerializer.Deserialize<Dictionary<string, JsonElement>>(File.ReadAllText(ajustes));
            // Sets or overwrites only this key; the other settings round-trip unchanged as parsed
            // JsonElements.
            campos["lossEscPol"] = JsonSerializer.SerializeToElement(true);
            File.WriteAllText(ajustes, JsonSerializer.Serialize(campos));

            foreach (string trabajo in new[] { "L 1 2", "LC 1 2" })
            {
                var (codigo, salida) = Muestra.Ejecuta($"\"{ajustes}\" {trabajo}");
                Assert.True(codigo == 0, salida);
            }
            Assert.True(File.Exists(Path.Combine(resultados, "pS1_1.bin")));
            Assert.Empty(Directory.GetFiles(resultados, "*LossesTmp.lss"));
        }

        [Fact]
        public void WithoutReservesTheJoinReadsTheChunksWithoutTheirSuffix()
        {
            string ajustes = Muestra.Ajustes(resultados, new[] { (1, Path.Combine(Muestra.Programa, "Ejemplo", "cartera_individual.sqlite")) });
            foreach (string trabajo in new[] { "L 1 1", "LC 1 1", "LS 1 1" })
            {
                // "sinreserva" must come first: Lanzador checks only the first argument and drops
                // it before R_Core sees the rest.
                var (codigo, salida) = Muestra.Ejecuta($"sinreserva {ajustes} {trabajo}");
                Assert.True(codigo == 0, salida);
            }
            Assert.True(File.Exists(Path.Combine(resultados, "res_SISMO_TOTAL.FUE")));
        }
    }
}
