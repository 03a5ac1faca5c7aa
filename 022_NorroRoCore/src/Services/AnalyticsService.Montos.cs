/*
 * Builds top-ten bar-chart data for one portfolio from its insured items (TB_Inciso).
 * PaquetesMonto counts items of one line of business per property-use code and turns the codes
 * into text labels from the catalog that matches the portfolio type. GetPolizaValorAsegurable
 * ranks single items by their summed insurable value and labels each with its policy number.
 */
using NorroRo.Common;
using NorroRo.Database;
using NorroRo.Database.Models.Entity;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace NorroRo.Core.Services {
    public partial class AnalyticsService : BaseService {
        public async Task<GraficaBarra> PaquetesMonto(int carteraId, RAMO ramo) {
            var response = new List<Item>();
            // Groups are ordered by size before Take(10), so the ten most frequent use codes come
            // back, largest first.
            response = await _applicationDbContext.TB_Inciso
                .Where(i => i.Poliza.CarteraId == carteraId && (int)i.RAMO == (int)ramo)
                .GroupBy(i => i.USO_INMUEBLE)
                .OrderByDescending(i => i.Count())
                .Take(10)
                .Select(i => new Item(i.Key.Value, i.Count()))
                .ToListAsync();

            // The portfolio and catalog are read only when there is at least one group, so an
            // empty result skips that query.
            if (response.Count > 0) {
                var cartera = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId == carteraId);
                var catalogo = CatalogosFactory.GetDetalleCatalogo(cartera.TipoCartera);
                // Labels are filled only for ACTUALIZADA and REGULATORIA portfolios; other types keep
                // Key_String as the Item constructor left it.
                if (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA) {
                    var detalle = catalogo as NorroRo.Common.Plus.DetalleCatalogoPlus;
                    foreach (var item in response) {
                        // HIDRO items use a separate use-code lookup; all other lines share
                        // GetUsoInmueble.
                        item.Key_String = ramo == RAMO.HIDRO ? detalle!.GetUsoInmuebleHidro(item.Key_Short) : detalle!.GetUsoInmueble(item.Key_Short);
                    }
                }
                else if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA) {
                    var detalle = catalogo as NorroRo.Common.Regulatorio.DetalleCatalogoRegulatorio;
                    foreach (var item in response) {
                        item.Key_String = ramo == RAMO.HIDRO ? detalle!.GetUsoInmuebleHidro(item.Key_Short) : detalle!.GetUsoInmueble(item.Key_Short);
                    }
                }
            }

            // Labels and Datasets come from the same list, so each label lines up by index with
            // its count.
            return new GraficaBarra() {
                Labels = response.Select(i => i.Key_String).ToList(),
                Datasets = response.Select(i => Convert.ToDouble(i.Value)).ToList()
            };
        }

        public async Task<GraficaBarra> GetPolizaValorAsegurable(int carteraId) {
            var response = new List<Item>();
            try {
                // Ranking is per item, not per policy, so one policy number can appear several
                // times; an item with values 100, 50, 0 and 10 ranks with 160.
                response = await _applicationDbContext.TB_Inciso
                    .Where(i => i.Poliza.CarteraId == carteraId)
                    .OrderByDescending(i => i.INM_VALOR_ASEGURABLE + i.CONT_VALOR_ASEGURABLE + i.CONSEC_VALOR_ASEGURABLE + i.CONVENIO_VALOR_ASEGURABLE)
                    .Select(i => new Item(i.Poliza.NumPoliza, i.INM_VALOR_ASEGURABLE + i.CONT_VALOR_ASEGURABLE + i.CONSEC_VALOR_ASEGURABLE + i.CONVENIO_VALOR_ASEGURABLE))
                    .Take(10)
                    .ToListAsync();

                return new GraficaBarra() {
                    Labels = response.Select(i => i.Key_String).ToList(),
                    Datasets = response.Select(i => Convert.ToDouble(i.Value)).ToList()
                };
            }
            catch (Exception ex) {
                // Any failure is logged at trace level and the caller gets null instead of an
                // exception.
                _logger.LogTrace(nameof(GetPolizaValorAsegurable), ex, ex.Message);
                return null;
            }
        }
    }
}
