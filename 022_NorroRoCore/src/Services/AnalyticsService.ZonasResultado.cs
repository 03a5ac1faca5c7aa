/*
 * Builds per-zone totals of insurable, insured, retained and loss amounts from the result rows of
 * one evaluation, portfolio and line. The database query groups rows by raw ZAGR, sums each amount
 * and passes the key through Corrige_Zona. A second in-memory grouping then merges any groups
 * whose corrected zones coincide. The zones can be limited to those with losses, and the list is
 * sorted according to the calculation type.
 */
using Microsoft.EntityFrameworkCore;
using NorroRo.Database;
using NorroRo.Database.Models.Entity;
using NorroRo.Common;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace NorroRo.Core.Services
{
    public partial class AnalyticsService : BaseService
    {
        /// <summary>
        /// Afectados has two effects: the record count includes only rows with PMAX_R or PMAX_T
        /// above zero, and zones whose summed losses are zero are dropped.
        /// </summary>
        public async Task<List<ZonaAgrupacion>?> GetZonasAgrupacion(TIPO_CALCULO tipo, int evaluacionId, int carteraId, RAMO ramo, bool Afectados)
        {
            try
            {
                // The ramo enums are compared as ints, and each row is tied to the portfolio
                // through its evaluation's CarteraId. For example, if raw zones A (3 rows) and B
                // (2 rows) both correct to Z, the merge gives one Z with TotalRegistros 5 and the
                // summed amounts of both.
                var re = await _applicationDbContext.TB_Resultado
                        .Where(i => i.EvaluacionId == evaluacionId && i.Evaluacion.CarteraId == carteraId && (int)i.Ramo == (int)ramo)
                        .GroupBy(i => i.ZAGR)
                        .Select(i => new ZonaAgrupacion
                        {
                            Asegurable = i.Sum(c => c.Asegurable),
                            Asegurada = i.Sum(c => c.Asegurada),
                            Retenida = i.Sum(c => c.Retenida),
                            ZAGR = Corrige_Zona(i.Key, ramo),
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
                            TotalRegistros = Afectados ? i.Count(i => i.PMAX_R > 0 || i.PMAX_T > 0) : i.Count()

                        })
                        .ToListAsync();

                //Se realiza el agrupamiento en codigo por que existen campos calculados en el EF.
                var agrupados = re.GroupBy(i => i.ZAGR)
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
                                TotalRegistros = i.Sum(c => c.TotalRegistros)

                            })
                            .AsQueryable();
                // This filter runs after the merge, so it tests the merged sums rather than single
                // rows.
                if (Afectados) agrupados = agrupados.Where(i => i.PMAX_R > 0 || i.PMAX_T > 0).AsQueryable();


                if (tipo == TIPO_CALCULO.AFECTACION)
                {

                    // For AFECTACION, the zones are ordered by retained probable maximum loss, highest
                    // first.
                    return agrupados.OrderByDescending(i => i.PMAX_R).ToList();

                }
                else
                {
                    // Any other TIPO_CALCULO orders the zones by summed retained amount, largest
                    // first.
                    return agrupados.OrderByDescending(i => i.Retenida).ToList();
                }
            }
            catch (Exception ex)
            {
                // A failure in the query or the merge is logged at trace level and returns null.
                // Callers must tell this apart from the empty list returned when no rows match.
                _logger.LogTrace($"GetZonasAgrupacion", ex, ex.Message);
                return null;
            }
        }

    }
}
