/*
 * Reads stored evaluation results for a portfolio and turns them into map points or into paged
 * table rows, and also normalizes zone and state text. GetAllInciso and GetResultado project each
 * TB_Resultado row into a GeoJSON-style Feature whose properties carry the record's figures under
 * single-letter slots. GetEvaluaciones fills the same slots for one page of a server-side data
 * table. All three methods scope rows through the Evaluacion navigation to the given carteraId and
 * read without change tracking. Corrige_Zona and Corrige_Estado are static text helpers that use
 * no database context.
 */
using Microsoft.EntityFrameworkCore;
using NorroRo.Common;
using NorroRo.Common.Config;
using NorroRo.Common.ViewsModels;
using NorroRo.Database;
using NorroRo.Database.Models.Entity;
using NorroRo.Monitoreo;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using NorroRo.Core;
using NetTopologySuite.Geometries;
using static NetTopologySuite.Operation.Union.UnaryUnionOp;
using WELTEZO.WebAuth;
using System;
using Microsoft.AspNetCore.SignalR;
using CsvHelper;

namespace NorroRo.Core.Services
{
    public partial class AnalyticsService : BaseService
    {
        /// <summary>
        /// Chooses one of several queries from viewPort. Every query filters by carteraId,
        /// viewPort.EvaluacionId and viewPort.Ramo, and sorts largest first by Q (PMAX_R) when
        /// TIPO_CALCULO is AFECTACION, otherwise by G (Retenida). The branches differ only in
        /// whether the latitude/longitude box is applied. As a result, RETENIDA, PML, GLOBAL and
        /// other coverage types end in equivalent queries.
        /// </summary>
        public async Task<List<FeatureQuery>> GetAllInciso(int carteraId, ViewPortExtension viewPort)
        {
            // viewPort.Type holds the integer value of TIPO_COBERTURA, so each enum member is cast
            // to int before comparing.
            if (viewPort is not null && (viewPort.Type == (int)TIPO_COBERTURA.RETENIDA || viewPort.Type == (int)TIPO_COBERTURA.PML))
            {
                // A zero MinLat or MaxLat means no bounding box, and the whole evaluation for the
                // Ramo is returned. Only the latitudes are tested, so with MinLat = 0 the
                // longitude bounds are ignored whatever they hold.
                if (viewPort.MinLat == 0 || viewPort.MaxLat == 0)
                    return await _applicationDbContext.TB_Resultado
                  .Include(i => i.Evaluacion)
                  .Where(i => i.Evaluacion.CarteraId == carteraId && (int)i.Ramo == (int)viewPort.Ramo && i.EvaluacionId == viewPort.EvaluacionId)
                  .Select(i => new FeatureQuery
                  {
                      type = "Feature",
                      geometry = new GeometryQuery
                      {
                          type = "Point",
                          coordinates = new List<double> { (double)i.LONGITUD, (double)i.LATITUD }
                      },
                      properties = new AnalisisRegistroViewModel
                      {
                          A = i.NUMREG,
                          B = i.NUM_POLIZA,
                          C = (double)i.LATITUD,
                          D = (double)i.LONGITUD,
                          E = i.Asegurable,
                          F = i.Asegurada,
                          G = i.Retenida,
                          H = i.PR_T,
                          I = i.PR_R,
                          J = i.PR_T_AM,
                          K = i.PR_R_AM,
                          L = i.PR_T_DEV,
                          M = i.PR_R_DEV,
                          N = i.PR_T_NODEV,
                          O = i.PR_R_NODEV,
                          P = i.PMAX_T,
                          Q = i.PMAX_R,
                          R = i.Ramo
                      }
                  }).AsNoTracking().OrderByDescending(i => (int)viewPort.TIPO_CALCULO == (int)TIPO_CALCULO.AFECTACION ? i.properties.Q : i.properties.G).ToListAsync();

                // In the bounded view both ranges are inclusive, so a point with LATITUD exactly
                // at MaxLat is kept. Example: with MinLat 19, MaxLat 20, MinLon -100 and MaxLon
                // -99, a record at latitude 19.5, longitude -99.2 is kept and one at latitude 20.1
                // is dropped. Coordinates go out as [longitude, latitude], the GeoJSON order.
                return await _applicationDbContext.TB_Resultado
                  .Include(i => i.Evaluacion)
                  .Where(i => i.Evaluacion.CarteraId == carteraId && i.EvaluacionId == viewPort.EvaluacionId && (int)i.Ramo == (int)viewPort.Ramo && (i.LATITUD >= viewPort.MinLat && i.LATITUD <= viewPort.MaxLat) && (i.LONGITUD >= viewPort.MinLon && i.LONGITUD <= viewPort.MaxLon))
                  .Select(i => new FeatureQuery
                  {
                      type = "Feature",
                      geometry = new GeometryQuery
                      {
                          type = "Point",
                          coordinates = new List<double> { (double)i.LONGITUD, (double)i.LATITUD }
                      },
                      properties = new AnalisisRegistroViewModel
                      {
                          A = i.NUMREG,
                          B = i.NUM_POLIZA,
                          C = (double)i.LATITUD,
                          D = (double)i.LONGITUD,
                          E = i.Asegurable,
                          F = i.Asegurada,
                          G = i.Retenida,
                          H = i.PR_T,
                          I = i.PR_R,
                          J = i.PR_T_AM,
                          K = i.PR_R_AM,
                          L = i.PR_T_DEV,
                          M = i.PR_R_DEV,
                          N = i.PR_T_NODEV,
                          O = i.PR_R_NODEV,
                          P = i.PMAX_T,
                          Q = i.PMAX_R,
                          R = i.Ramo
                      }
                  }).AsNoTracking().OrderByDescending(i => (int)viewPort.TIPO_CALCULO == (int)TIPO_CALCULO.AFECTACION ? i.properties.Q : i.properties.G).ToListAsync();
            }
            else if (viewPort.Type == (int)TIPO_COBERTURA.GLOBAL) // Global
            {
                // With no box, GLOBAL returns the same unbounded query. With a box, control leaves
                // this block and reaches the bounded query at the end of the method.
                if (viewPort.MinLat == 0 || viewPort.MaxLat == 0)
                    return await _applicationDbContext.TB_Resultado
                  .Include(i => i.Evaluacion)
                  .Where(i => i.Evaluacion.CarteraId == carteraId && (int)i.Ramo == (int)viewPort.Ramo && i.EvaluacionId == viewPort.EvaluacionId)
                  .Select(i => new FeatureQuery
                  {
                      type = "Feature",
                      geometry = new GeometryQuery
                      {
                          type = "Point",
                          coordinates = new List<double> { (double)i.LONGITUD, (double)i.LATITUD }
                      },
                      properties = new AnalisisRegistroViewModel
                      {
                          A = i.NUMREG,
                          B = i.NUM_POLIZA,
                          C = (double)i.LATITUD,
                          D = (double)i.LONGITUD,
                          E = i.Asegurable,
                          F = i.Asegurada,
                          G = i.Retenida,
                          H = i.PR_T,
                          I = i.PR_R,
                          J = i.PR_T_AM,
                          K = i.PR_R_AM,
                          L = i.PR_T_DEV,
                          M = i.PR_R_DEV,
                          N = i.PR_T_NODEV,
                          O = i.PR_R_NODEV,
                          P = i.PMAX_T,
                          Q = i.PMAX_R,
                          R = i.Ramo
                      }
                  }).AsNoTracking().OrderByDescending(i => (int)viewPort.TIPO_CALCULO == (int)TIPO_CALCULO.AFECTACION ? i.properties.Q : i.properties.G).ToListAsync();
            }
            // Reached by coverage types other than RETENIDA, PML and GLOBAL, and by GLOBAL with a
            // box. Zero latitude bounds again mean the whole evaluation.
            if (viewPort.MinLat == 0 || viewPort.MaxLat == 0)
                return await _applicationDbContext.TB_Resultado
                .Include(i => i.Evaluacion)
                .Where(i => i.Evaluacion.CarteraId == carteraId && (int)i.Ramo == (int)viewPort.Ramo && i.EvaluacionId == viewPort.EvaluacionId)
                .Select(i => new FeatureQuery
                {
                    type = "Feature",
                    geometry = new GeometryQuery
                    {
                        type = "Point",
                        coordinates = new List<double> { (double)i.LONGITUD, (double)i.LATITUD }
                    },
                    properties = new AnalisisRegistroViewModel
                    {
                        A = i.NUMREG,
                        B = i.NUM_POLIZA,
                        C = (double)i.LATITUD,
                        D = (double)i.LONGITUD,
                        E = i.Asegurable,
                        F = i.Asegurada,
                        G = i.Retenida,
                        H = i.PR_T,
                        I = i.PR_R,
                        J = i.PR_T_AM,
                        K = i.PR_R_AM,
                        L = i.PR_T_DEV,
                        M = i.PR_R_DEV,
                        N = i.PR_T_NODEV,
                        O = i.PR_R_NODEV,
                        P = i.PMAX_T,
                        Q = i.PMAX_R,
                        R = i.Ramo
                    }
                }).AsNoTracking().OrderByDescending(i => (int)viewPort.TIPO_CALCULO == (int)TIPO_CALCULO.AFECTACION ? i.properties.Q : i.properties.G).ToListAsync();

            // Properties A through R match the other branches, so callers receive one shape
            // whichever path is taken.
            return await _applicationDbContext.TB_Resultado
            .Include(i => i.Evaluacion)
            .Where(i => i.Evaluacion.CarteraId == carteraId && i.EvaluacionId == viewPort.EvaluacionId && (int)i.Ramo == (int)viewPort.Ramo && (i.LATITUD >= viewPort.MinLat && i.LATITUD <= viewPort.MaxLat) && (i.LONGITUD >= viewPort.MinLon && i.LONGITUD <= viewPort.MaxLon))
            .Select(i => new FeatureQuery
            {
                type = "Feature",
                geometry = new GeometryQuery
                {
                    type = "Point",
                    coordinates = new List<double> { (double)i.LONGITUD, (double)i.LATITUD }
                },
                properties = new AnalisisRegistroViewModel
                {
                    A = i.NUMREG,
                    B = i.NUM_POLIZA,
                    C = (double)i.LATITUD,
                    D = (double)i.LONGITUD,
                    E = i.Asegurable,
                    F = i.Asegurada,
                    G = i.Retenida,
                    H = i.PR_T,
                    I = i.PR_R,
                    J = i.PR_T_AM,
                    K = i.PR_R_AM,
                    L = i.PR_T_DEV,
                    M = i.PR_R_DEV,
                    N = i.PR_T_NODEV,
                    O = i.PR_R_NODEV,
                    P = i.PMAX_T,
                    Q = i.PMAX_R,
                    R = i.Ramo

                }
            }).AsNoTracking().OrderByDescending(i => (int)viewPort.TIPO_CALCULO == (int)TIPO_CALCULO.AFECTACION ? i.properties.Q : i.properties.G).ToListAsync();
        }

        /// <summary>
        /// Returns the point for a single result row, matched by viewPort.ResultadoId inside the
        /// given cartera and evaluation. Unlike GetAllInciso, it does not filter by Ramo and
        /// applies no viewport box or ordering. It also leaves R unset in the properties. An id
        /// with no match gives an empty list.
        /// </summary>
        public async Task<List<FeatureQuery>> GetResultado(int carteraId, ViewPortExtension viewPort)
        {
            // All three conditions must hold, so a ResultadoId that belongs to another cartera or
            // evaluation yields no row.
            return await _applicationDbContext.TB_Resultado
                .Include(i => i.Evaluacion)
                .Where(i => i.Evaluacion.CarteraId == carteraId && i.EvaluacionId == viewPort.EvaluacionId && i.ResultadosId == viewPort.ResultadoId)
                .Select(i => new FeatureQuery
                {
                    type = "Feature",
                    geometry = new GeometryQuery
                    {
                        type = "Point",
                        coordinates = new List<double> { (double)i.LONGITUD, (double)i.LATITUD }
                    },
                    properties = new AnalisisRegistroViewModel
                    {
                        A = i.NUMREG,
                        B = i.NUM_POLIZA,
                        C = (double)i.LATITUD,
                        D = (double)i.LONGITUD,
                        E = i.Asegurable,
                        F = i.Asegurada,
                        G = i.Retenida,
                        H = i.PR_T,
                        I = i.PR_R,
                        J = i.PR_T_AM,
                        K = i.PR_R_AM,
                        L = i.PR_T_DEV,
                        M = i.PR_R_DEV,
                        N = i.PR_T_NODEV,
                        O = i.PR_R_NODEV,
                        P = i.PMAX_T,
                        Q = i.PMAX_R,
                    }
                }).AsNoTracking().ToListAsync();
        }

        /// <summary>
        /// Serves one page of a server-side data table. It computes the totals, searches on policy
        /// number, sorts, pages with Skip/Take, and echoes the client's draw counter back. Here A
        /// carries ResultadosId and Y carries NUMREG, whereas the map features put NUMREG in A.
        /// </summary>
        public async Task<DataTableData> GetEvaluaciones(DataTableModel dataTable, int carteraId)
        {
            // This is still an unexecuted query; no row is read until the counts and the page are
            // materialized below.
            var memberCol = _applicationDbContext.TB_Resultado.Include(i => i.Evaluacion)
                .Where(i => i.Evaluacion.CarteraId == carteraId && i.EvaluacionId == dataTable.evaluacionId && (int)i.Ramo == (int)dataTable.ramo)
                .Select(i => new AnalisisRegistroViewModel
                {
                    A = i.ResultadosId,
                    B = i.NUM_POLIZA,
                    C = (double)i.LATITUD,
                    D = (double)i.LONGITUD,
                    E = i.Asegurable,
                    F = i.Asegurada,
                    G = i.Retenida,
                    H = i.PR_T,
                    I = i.PR_R,
                    J = i.PR_T_AM,
                    K = i.PR_R_AM,
                    L = i.PR_T_DEV,
                    M = i.PR_R_DEV,
                    N = i.PR_T_NODEV,
                    O = i.PR_R_NODEV,
                    P = i.PMAX_T,
                    Q = i.PMAX_R,
                    Y = i.NUMREG
                }).AsQueryable().AsNoTracking();

            // recordsTotal is taken before the search filter, so it counts every row of the
            // evaluation and Ramo.
            var totalCount = await memberCol.CountAsync();

            // The variable is typed as IEnumerable. The Where below binds to the IQueryable
            // memberCol and runs in SQL. OrderByDescending, Skip, Take and Count on this variable
            // bind to Enumerable instead and run in memory over the fetched rows.
            IEnumerable<AnalisisRegistroViewModel> filteredMembers = memberCol;
            // A null or empty search value skips filtering. Otherwise only rows whose B
            // (NUM_POLIZA) contains the text, case as given, are kept.
            if (!string.IsNullOrEmpty(dataTable.search.value))
                filteredMembers = memberCol.Where(m => m.B.Contains(dataTable.search.value));
            // Uses the same sort rule as the map: AFECTACION orders by Q (PMAX_R), any other
            // calculation by G (Retenida), largest first.
            if (dataTable.TIPO_CALCULO == TIPO_CALCULO.AFECTACION)
                filteredMembers = filteredMembers.OrderByDescending(i => i.Q);
            else
                filteredMembers = filteredMembers.OrderByDescending(i => i.G);

            // start is a zero-based offset, so start 20 with length 10 returns the 21st to 30th
            // rows of the sorted list.
            var displayedMembers = filteredMembers.Skip(dataTable.start).Take(dataTable.length);

            // Cast<ListDataTable> performs only reference or unboxing conversions, so ToList
            // throws InvalidCastException unless each view model is a ListDataTable.
            // recordsFiltered counts rows after the search. Example: with 500 rows of which 12
            // match, recordsTotal is 500 and recordsFiltered is 12.
            var response_dt = new DataTableData
            {
                data = displayedMembers.Cast<ListDataTable>().ToList(),
                draw = dataTable.draw,
                recordsFiltered = filteredMembers.Count(),
                recordsTotal = totalCount
            };

            return response_dt;
        }

        /// <summary>
        /// Private and static, so its result depends only on its arguments and the static zh_cve.
        /// </summary>
        private static string Corrige_Zona(string zona, RAMO ramo)
        {
            if (ramo == RAMO.HIDRO)
            {
                // For HIDRO the zona text must parse as an integer, or int.Parse throws; the
                // result is the key of the first zh_cve entry whose value list contains that
                // number, and null when no entry does. Other lines of business get zona back
                // unchanged.
                return zh_cve.FirstOrDefault(z => z.Value.Contains(int.Parse(zona))).Key;
            }
            else
            {
                return zona;
            }

        }

        /// <summary>
        /// Maps state names whose accented letter arrived damaged back to the correct spelling.
        /// Each group accepts three forms: the letter replaced by U+FFFD, the letter's UTF-8 bytes
        /// shown as single-byte characters, and that result misread a second time. A match returns
        /// only the canonical name, so "MichoacÃ¡n de Ocampo" becomes "Michoacán". Correctly
        /// spelled names such as "México" match no test and come back unchanged, as does any
        /// unlisted state.
        /// </summary>
        public static string Corrige_Estado(string Estado)
        {
            // Tests run in order and the first hit wins. Contains is ordinal and case-sensitive,
            // and Estado must not be null or the call throws. Text containing "Distrito Federal"
            // becomes "CDMX".
            if (Estado.Contains("Distrito Federal"))
                return "CDMX";
            else if (Estado.Contains("M\uFFFDxico") || Estado.Contains("MÃ©xico") || Estado.Contains("MÃƒÂ©xico"))
                return "México";
            else if (Estado.Contains("Michoac\uFFFDn") || Estado.Contains("MichoacÃ¡n") || Estado.Contains("MichoacÃƒÂ¡n"))
                return "Michoacán";
            else if (Estado.Contains("Quer\uFFFDtaro") || Estado.Contains("QuerÃ©taro") || Estado.Contains("QuerÃƒÂ©taro"))
                return "Querétaro";
            else if (Estado.Contains("Potos\uFFFD") || Estado.Contains("PotosÃ\u00AD") || Estado.Contains("PotosÃ\u00AD-") || Estado.Contains("PotosÃƒÂ\u00AD"))
                return "San Luis Potosí";
            else if (Estado.Contains("Le\uFFFDn") || Estado.Contains("LeÃ³n") || Estado.Contains("LeÃƒÂ³n"))
                return "Nuevo León";
            else if (Estado.Contains("Yucat\uFFFDn") || Estado.Contains("YucatÃ¡n") || Estado.Contains("YucatÃƒÂ¡n"))
                return "Yucatán";
            else return Estado;
        }
    }
}
