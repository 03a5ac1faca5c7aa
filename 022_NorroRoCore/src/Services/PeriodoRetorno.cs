using System.Globalization;
using Microsoft.Extensions.Logging;
using NorroRo.Calculo;
using NorroRo.Common.Evaluacion;

namespace NorroRo.Core.Services
{
    /// <summary>
    /// The return periods of a run, written as the engine folder's adv.cfg: one period (years) a
    /// line, the evaluation's own or, when it has none, the default list.
    /// </summary>
    public class PeriodoRetorno : ADVCFG
    {
        private readonly ILogger _logger;

        public PeriodoRetorno(ILogger logger)
        {
            _logger = logger;
        }

        public void MakeArchivoADV(string dir, List<Periodo> periodos)
        {
            IEnumerable<string> lineas = periodos != null && periodos.Count > 0
                ? periodos.Select(i => i.Anio.ToString(CultureInfo.InvariantCulture))
                : DefaultPeriodos;
            File.WriteAllLines(Path.Combine(dir, ArchivoConf), lineas);
        }

        public void DeleteArchivoADV(string dir)
        {
            string archivo = Path.Combine(dir, ArchivoConf);
            if (File.Exists(archivo))
                File.Delete(archivo);
        }
    }
}
