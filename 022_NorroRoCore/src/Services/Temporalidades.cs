using Microsoft.Extensions.Logging;

namespace NorroRo.Core.Services
{
    /// <summary>
    /// The temporalities (years of exposure) of an updated-portfolio run, written into the engine
    /// folder the run took: one value a line in Temporalidades.txt.
    /// </summary>
    public class Temporalidades
    {
        public const string Archivo = "Temporalidades.txt";

        private readonly ILogger _logger;

        public Temporalidades(ILogger logger)
        {
            _logger = logger;
        }

        public void EscribeTemporalidad(int[] temporalidades, string dir)
        {
            File.WriteAllLines(Path.Combine(dir, Archivo), (temporalidades ?? Array.Empty<int>()).Select(i => i.ToString()));
        }

        public void EliminaTemporalidad(string dir)
        {
            string archivo = Path.Combine(dir, Archivo);
            if (File.Exists(archivo))
                File.Delete(archivo);
        }
    }
}
