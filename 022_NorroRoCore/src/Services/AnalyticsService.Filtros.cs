/*
 * Builds filter options and analysis rows for a portfolio from the application database.
 * GetFiltros loads the portfolio, reads its custom field names from JSON and, when dynamic filters
 * are enabled in config, runs two raw SQL queries per field on the context's own connection: one
 * counts the distinct values and one lists them. The count and the type of the first non-empty
 * value decide which values become items. GetResultado projects the stored results of one
 * evaluation into AnalisisRegistroViewModel rows, optionally keeping only affected ones.
 */
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using Microsoft.Net.Http.Headers;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.ViewsModels;
using NorroRo.Config;
using NorroRo.Core.Cluster;
using NorroRo.Database.Models.Entity;
using NorroRo.Locale;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace NorroRo.Core.Services
{
    public partial class AnalyticsService : BaseService
    {
        /// <summary>
        /// Builds one filter per custom field of the portfolio; returns NOT_EXIST when the portfolio
        /// is missing and Error on any exception, never throwing.
        /// </summary>
        public async Task<DataBaseResponse> GetFiltros(int carteraId)
        {
            try
            {
                var cluster = new FiltroViewModel();

                var cartera = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId == carteraId);

                if (cartera == null) return new() { dataBaseState = DataBaseState.NOT_EXIST };

                // CustomFields holds a JSON array of field names; a null column gives an empty
                // list, so the method returns OK with no filters.
                var fields = cartera.CustomFields != null ? System.Text.Json.JsonSerializer.Deserialize<string[]>(cartera.CustomFields).ToList() : new List<string>();

                var filtros = new List<FiltroViewModel>();

                // With no fields or with FILTROS_DINAMICOS off, the loop is skipped and an empty
                // filter list is returned as OK.
                if (fields.Count > 0 && ConfigManager.GetConfig().FILTROS_DINAMICOS)
                {
                    foreach (var field in fields)
                    {
                        var filtroViewModel = new FiltroViewModel()
                        {
                            Field = field
                        };

                        var itemFiltro = new List<ItemFiltro>();

                        // Single quotes are doubled because the name is placed inside the quoted
                        // JSON path literal of the SQL text.
                        var safeField = field == null ? field : field.Replace("'", "''");

                        using (var command = _applicationDbContext.Database.GetDbConnection().CreateCommand())
                        {
                            // Counts the groups of the field's JSON value, so total is the number
                            // of distinct values, with a null group counted as one.
                            command.CommandText = string.Format("SELECT Count(*) as Total FROM (SELECT JSON_VALUE(EXTRA_DATA, '$.{1}') as Options FROM TB_Inciso INNER JOIN TB_Poliza ON TB_Poliza.PolizaId = TB_Inciso.PolizaId INNER JOIN TB_Cartera ON TB_Poliza.CarteraId = {0} GROUP BY JSON_VALUE(EXTRA_DATA, '$.{1}')) as T", cartera.CarteraId, safeField);

                            await _applicationDbContext.Database.OpenConnectionAsync();

                            var resultTotal = await command.ExecuteReaderAsync();

                            var total = 0;
                            while (await resultTotal.ReadAsync())
                            {
                                // total keeps the last row read and stays 0 if the value does not
                                // parse.
                                int.TryParse(resultTotal[0].ToString(), out total);
                            }

                            resultTotal.Close();


                            // The same command is reused with new text; the first reader was
                            // closed above so this one can run.
                            command.CommandText = string.Format("SELECT JSON_VALUE(EXTRA_DATA, '$.{1}') as Options FROM TB_Inciso INNER JOIN TB_Poliza ON TB_Poliza.PolizaId = TB_Inciso.PolizaId INNER JOIN TB_Cartera ON TB_Poliza.CarteraId = {0} GROUP BY JSON_VALUE(EXTRA_DATA, '$.{1}')", cartera.CarteraId, safeField);

                            await _applicationDbContext.Database.OpenConnectionAsync();

                            var result = await command.ExecuteReaderAsync();

                            var localized = false;

                            while (await result.ReadAsync())
                            {
                                // localized records that the field's type has been decided, so the
                                // check runs once per field.
                                if (!localized)
                                {
                                    if (String.IsNullOrEmpty(result[0].ToString()))
                                    {
                                        // Empty values met before the first non-empty one are
                                        // skipped; later empty values are still added to text
                                        // filters.
                                        continue;
                                    }
                                    else
                                    {
                                        double n;
                                        // The first non-empty value sets the type for the whole
                                        // field, e.g. "12.5" marks it numeric and "Norte" marks it
                                        // text.
                                        filtroViewModel.isNumber = double.TryParse(result[0].ToString(), out n);
                                        localized = true;
                                    }
                                }

                                if (!filtroViewModel.isNumber)
                                    itemFiltro.Add(new ItemFiltro() { Display_ = result[0].ToString(), Value_ = result[0].ToString() });

                                // Numeric fields list their values only when there are 2 to 9
                                // distinct ones; with total 12 the filter keeps an empty Items
                                // list.
                                if (filtroViewModel.isNumber && total < 10 && total > 1)
                                    itemFiltro.Add(new ItemFiltro() { Display_ = result[0].ToString(), Value_ = result[0].ToString() });
                            }

                            await result.CloseAsync();
                        }

                        filtroViewModel.Items = itemFiltro;

                        filtros.Add(filtroViewModel);
                    }
                }

                return new DataBaseResponse
                {
                    RawData = filtros,
                    dataBaseState = DataBaseState.OK
                };
            }
            catch (Exception ex)
            {
                // Exceptions are logged at trace level and turned into an ERROR response instead
                // of propagating.
                _logger.LogTrace("GetFiltros", ex, ex.Message);
                return new DataBaseResponse { dataBaseState = DataBaseState.ERROR };
            }
        }

        /// <summary>
        /// Returns the result rows of one evaluation of the given portfolio, with ramo copied into
        /// R and the zone passed through Corrige_Zona; the query runs without tracking.
        /// </summary>
        public List<AnalisisRegistroViewModel> GetResultado(int carteraId, int evaluacionId, RAMO ramo, bool Afectados)
        {
            var resultado = _applicationDbContext.TB_Resultado.Include(i => i.Evaluacion).Where(i => i.Evaluacion.CarteraId == carteraId && i.EvaluacionId == evaluacionId)
                .Select(i => new AnalisisRegistroViewModel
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
                    R = ramo,
                    Z = Corrige_Zona(i.ZAGR, ramo)
                }).AsNoTracking().AsQueryable();

            // The filter runs on the projected rows, so P and Q are PMAX_T and PMAX_R; a row stays
            // if either is positive.
            if(Afectados)
                resultado = resultado.Where(i => i.Q > 0 || i.P > 0).AsQueryable();

            return resultado.ToList();
        }
    }
}
