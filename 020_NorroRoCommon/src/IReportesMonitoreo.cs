using NorroRo.Common.Evaluacion;
using NorroRo.Common.ViewsModels;
using System.Collections.Generic;
using System.IO;

namespace NorroRo.Common
{
    /// <summary>
    /// Declares a monitoring report writer. It creates a file, adds location, general and zone
    /// data, saves to a Stream and closes; the interface fixes no call order.
    /// </summary>
    public interface IReportesMonitoreo
    {
        void CloseFile();
        void CreateFile();

        void AgregaDatosUbicacion(List<AnalisisRegistroViewModel> resultados);
        void AgregaDatosGenerales(EvaluacionViewModel evaluacionView);
        void AgregaDatosZonas(List<ZonaAgrupacion> zonas);
        Stream Save();
    }
}
