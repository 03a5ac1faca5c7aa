/*
 * Serves two analytics queries over a portfolio's evaluation results: zone aggregates and k-means
 * map clusters. GetZonasAgrupacion loads the portfolio first. For CUMULOS portfolios it converts
 * the zones already in the evaluation summary for the chosen branch. For other portfolios it sums
 * TB_Resultado rows per ZAGR. GetClusterKMEAN reads result points inside a viewport's bounding
 * box, weights each by a value picked from the viewport type, clusters them, and returns one
 * GeoJSON Point feature per center. Both methods query the shared _applicationDbContext.
 */
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Common.ViewsModels;
using NorroRo.Core.Cluster;
using NorroRo.Database.Models.Entity;

namespace NorroRo.Core.Services
{
    public partial class AnalyticsService : BaseService
    {
        /// <summary>
        /// Obtiene las zonas de agrupación para el derecho de póliza 
        /// y para el resumen de resultados
        /// </summary>
        public async Task<List<ZonaAgrupacion>?> GetZonasAgrupacion(int carteraId, int evaluacionId, RAMO ramo, TIPO_CALCULO tipo)
        {
            // Every exception in this method is logged and turned into a null result, so callers
            // see an error the same way as a missing portfolio or missing zones.
            try
            {
                CarteraService carteraService = new(_logger, _applicationDbContext);
                var carteraResponse = await carteraService.GetCarteraAsync(carteraId);
                // The portfolio counts as found only when the lookup reports OK and its raw data
                // really is a TB_Cartera; otherwise the method returns null.
                TB_Cartera? cartera = (carteraResponse.dataBaseState == DataBaseState.OK) ? carteraResponse.RawData as TB_Cartera : null;
                if (cartera is null)
                    return null;

                // CUMULOS portfolios reuse the precomputed per-zone summary, while every other
                // portfolio type aggregates the raw result rows.
                if (cartera.TipoCartera == TIPO_CARTERA.CUMULOS)
                {
                    //zonas para el derecho de póliza
                    EvaluacionService evaluacionService = new(_logger, _applicationDbContext);
                    // If RawData is not a ResultadosViewModel, the member access below throws, and
                    // the catch block turns that into a null result.
                    ResultadosViewModel? resultados = (await evaluacionService.GetEvaluacionResultados(evaluacionId, carteraId)).RawData as ResultadosViewModel;
                    // Only HIDRO selects the hydro summary; any other branch value falls back to
                    // the SISMO summary.
                    List<NorroRo.Common.Evaluacion.ZonaAgrupacion>? zonas_resultados = (ramo == RAMO.HIDRO) ?
                        resultados!.ResumenResultados?.HIDRO?.zonaAgrupacion
                        :
                        resultados!.ResumenResultados?.SISMO?.zonaAgrupacion;
                    if (zonas_resultados == null)
                        return null;
                    List<ZonaAgrupacion> zonas = zonas_resultados.Select(i => new ZonaAgrupacion
                    {
                        Asegurable = Convert.ToDouble(i.ASEGURABLE),
                        Asegurada = Convert.ToDouble(i.ASEGURADA),
                        Retenida = Convert.ToDouble(i.RETENIDA),
                        GroundUp = Convert.ToDouble(i.GroundUp),
                        NUMREG = 0,
                        PR_R = Convert.ToDouble(i.PR_R),
                        PR_T = Convert.ToDouble(i.PR_T),
                        ZAGR = i.ZonasAfectacion
                    }).ToList();
                    // This path always sorts by Retenida, descending, whatever the calculation
                    // type.
                    return zonas.OrderByDescending(i => i.Retenida).ToList();
                }
                else
                {
                    // The grouping and sums run in the database: rows are filtered by evaluation,
                    // by portfolio through the Evaluacion navigation, and by branch.
                    // TotalRegistros is the row count of each ZAGR group.
                    var zonas = await _applicationDbContext.TB_Resultado.Where(i =>
                       i.EvaluacionId == evaluacionId &&
                       i.Evaluacion!.CarteraId == carteraId &&
                       i.Ramo == ramo)
                       .GroupBy(i => i.ZAGR)
                       .Select(i => new ZonaAgrupacion
                       {
                           Asegurable = i.Sum(c => c.Asegurable),
                           Asegurada = i.Sum(c => c.Asegurada),
                           Retenida = i.Sum(c => c.Retenida),
                           ZAGR = i.Key,
                           PR_T = i.Sum(c => c.PR_T),
                           PR_R = i.Sum(c => c.PR_R),
                           PR_T_AM = i.Sum(c => c.PR_T_AM),
                           PR_R_AM = i.Sum(c => c.PR_R_AM),
                           PR_T_DEV = i.Sum(c => c.PR_T_DEV),
                           PR_R_DEV = i.Sum(c => c.PR_R_DEV),
                           PR_T_NODEV = i.Sum(c => c.PR_T_NODEV),
                           PR_R_NODEV = i.Sum(c => c.PR_R_NODEV),
                           PMAX_T = i.Sum(c => c.PMAX_T),
                           PMAX_R = i.Sum(c => c.PMAX_R),
                           GroundUp = i.Sum(c => c.GroundUp),
                           TotalRegistros = i.Count()
                       }).ToListAsync();
                    // Regroups in memory by ZAGR using .NET equality. Counts are summed rather
                    // than recounted, so two groups of 3 and 5 rows whose keys compare equal merge
                    // into one zone with TotalRegistros 8.
                    zonas = zonas.GroupBy(i => i.ZAGR).Select(i => new ZonaAgrupacion
                    {
                        Asegurable = i.Sum(c => c.Asegurable),
                        Asegurada = i.Sum(c => c.Asegurada),
                        Retenida = i.Sum(c => c.Retenida),
                        ZAGR = i.Key,
                        PR_T = i.Sum(c => c.PR_T),
                        PR_R = i.Sum(c => c.PR_R),
                        PR_T_AM = i.Sum(c => c.PR_T_AM),
                        PR_R_AM = i.Sum(c => c.PR_R_AM),
                        PR_T_DEV = i.Sum(c => c.PR_T_DEV),
                        PR_R_DEV = i.Sum(c => c.PR_R_DEV),
                        PR_T_NODEV = i.Sum(c => c.PR_T_NODEV),
                        PR_R_NODEV = i.Sum(c => c.PR_R_NODEV),
                        PMAX_T = i.Sum(c => c.PMAX_T),
                        PMAX_R = i.Sum(c => c.PMAX_R),
                        GroundUp = i.Sum(c => c.GroundUp),
                        TotalRegistros = i.Sum(c => c.TotalRegistros)
                    }).ToList();
                    // AFECTACION calculations rank zones by retained maximum loss (PMAX_R); every
                    // other type ranks them by retained value.
                    if (tipo == TIPO_CALCULO.AFECTACION)
                        return zonas.OrderByDescending(i => i.PMAX_R).ToList();
                    return zonas.OrderByDescending(i => i.Retenida).ToList();

                }

            }
            catch (Exception ex)
            {
                // The exception is passed as a format argument and the message template is the
                // method name, at trace level.
                _logger.LogTrace("GetZonasAgrupacion", ex, ex.Message);
                return null;
            }
        }
        /// <summary>
        /// Builds map clusters for one evaluation and branch. The viewport's bounding box filters
        /// the points inclusively on both latitude and longitude, and viewPort.Cluster is handed to
        /// the k-means worker.
        /// </summary>
        public async Task<List<FeatureQuery>> GetClusterKMEAN(int carteraId, ViewPortExtension viewPort)
        {
            List<Point>? points = null;

            // Types 0 and 1 weight each point by Asegurada, type 2 by Retenida and type 3 by
            // PMAX_R. Any other type leaves points null.
            switch (viewPort.Type)
            {
                case 0:
                case 1:
                    // Each point takes longitude as X and latitude as Y, and its weight goes into
                    // VA.
                    points = await _applicationDbContext.TB_Resultado
                        .Include(i => i.Evaluacion)
                        .Where(i => i.Evaluacion!.CarteraId == carteraId
                        && i.Evaluacion.EvaluacionId == viewPort.EvaluacionId && i.Ramo == viewPort.Ramo
                        && (i.LATITUD >= viewPort.MinLat && i.LONGITUD >= viewPort.MinLon)
                        && (i.LATITUD <= viewPort.MaxLat && i.LONGITUD <= viewPort.MaxLon))
                        .Select(i => new Point(i.LONGITUD!.Value, i.LATITUD!.Value) { VA = i.Asegurada })
                        .ToListAsync();
                    break;
                case 2:
                    points = await _applicationDbContext.TB_Resultado
                        .Include(i => i.Evaluacion)
                        .Where(i => i.Evaluacion!.CarteraId == carteraId && i.EvaluacionId == viewPort.EvaluacionId && i.Ramo == viewPort.Ramo
                        && (i.LATITUD >= viewPort.MinLat && i.LONGITUD >= viewPort.MinLon)
                        && (i.LATITUD <= viewPort.MaxLat && i.LONGITUD <= viewPort.MaxLon))
                        .Select(i => new Point(i.LONGITUD!.Value, i.LATITUD!.Value) { VA = i.Retenida })
                        .ToListAsync();
                    break;
                case 3:
                    points = await _applicationDbContext.TB_Resultado
                        .Include(i => i.Evaluacion)
                        .Where(i => i.Evaluacion!.CarteraId == carteraId && i.EvaluacionId == viewPort.EvaluacionId && i.Ramo == viewPort.Ramo
                        && (i.LATITUD >= viewPort.MinLat && i.LONGITUD >= viewPort.MinLon)
                        && (i.LATITUD <= viewPort.MaxLat && i.LONGITUD <= viewPort.MaxLon))
                        .Select(i => new Point(i.LONGITUD!.Value, i.LATITUD!.Value) { VA = i.PMAX_R })
                        .ToListAsync();
                    break;
            }

            // The result is read from centerAssignments, which maps each center point to the list
            // of points assigned to it.
            KMeansWorker kMeansWorker = new();
            kMeansWorker.Cluster(points!, viewPort.Cluster);

            List<FeatureQuery> cls_ = new();
            foreach (var entry in kMeansWorker.centerAssignments)
            {
                // Centers with a NaN coordinate are dropped so no feature carries an invalid
                // position.
                if (double.IsNaN(entry.Key.X) || double.IsNaN(entry.Key.Y))
                    continue;

                // Coordinates follow the GeoJSON order [longitude, latitude]. In the properties, A
                // is the point count, C and D repeat latitude and longitude, and E is the summed
                // weight of the cluster.
                cls_.Add(new FeatureQuery
                {
                    type = "Feature",
                    geometry = new GeometryQuery
                    {
                        type = "Point",
                        coordinates = new List<double> { entry.Key.X, entry.Key.Y }
                    },
                    properties = new AnalisisRegistroViewModel
                    {
                        A = entry.Value.Count,
                        B = "",
                        C = entry.Key.Y,
                        D = entry.Key.X,
                        E = entry.Value.Sum(i => i.VA)
                    }
                });
            }

            // Clusters are ordered by total weight, largest first; sums of 500 and 1200 put the
            // 1200 cluster first.
            return cls_.OrderByDescending(i => i.properties.E).ToList();
        }
    }

  
}
