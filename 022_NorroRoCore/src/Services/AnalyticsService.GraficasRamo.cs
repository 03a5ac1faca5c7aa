/*
 * Builds bar-chart data about one portfolio's insured items (TB_Inciso) for the analytics service.
 * Each public method filters items by portfolio, groups and counts them in the database query,
 * then turns the groups into a GraficaBarra whose Labels and Datasets lists share the same order.
 * The ramo charts translate enum values through GetLocaleValue. The construction chart rewrites
 * its codes through a catalog that depends on the portfolio's type.
 */
using NorroRo.Common;
using System;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using System.Web;
using NorroRo.Config;
using NorroRo.Database;
using NorroRo.Database.Models.Entity;
using System.Linq.Expressions;
using Microsoft.EntityFrameworkCore;
using NorroRo.Locale;
using NorroRo.Common.Plus;
using NorroRo.Common.Regulatorio;

namespace NorroRo.Core.Services
{
    public partial class AnalyticsService : BaseService
    {
        /// <summary>
        /// The text of the enum value numbered key (group names the enum, as the labels of type
        /// enumType): its own name as text key, else the name with only its first letter in capitals.
        /// </summary>
        private static string GetLocaleValue(string key, string group, Type enumType)
        {
            // A numeric key such as "3" becomes the enum member's name, or stays "3" if no member
            // has that value; a non-numeric key is used unchanged.
            string nombre = int.TryParse(key, out int valor) ? Enum.GetName(enumType, valor) ?? key : key;
            string texto = CultureHelper.GetValue(nombre);
            // A result equal to the name is taken as a missed lookup, so a second lookup follows.
            // An empty name returns at once, which keeps nombre[0] from being read on an empty
            // string.
            if (texto != nombre || string.IsNullOrEmpty(nombre)) return texto;
            return CultureHelper.GetValue(char.ToUpper(nombre[0]) + nombre.Substring(1).ToLower());
        }

        /// <summary>
        /// Counts distinct policies per ramo, so a policy with several items in one ramo counts
        /// once, but a policy with items in two ramos counts in both. All ramos are returned,
        /// largest first.
        /// </summary>
        public async Task<GraficaBarra> GetPolizasPorRamo(int carteraId)
        {
            Item[] items = await _applicationDbContext.TB_Inciso
                .Where(i => i.Poliza.CarteraId == carteraId)
                .GroupBy(i => i.RAMO, i => i.PolizaId, (RAMO, POLIZAS) => new Item
                {
                    Key_String = RAMO + "",
                    Value = POLIZAS.Distinct().Count()
                })
                .OrderByDescending(i => i.Value)
                .ToArrayAsync();

            GraficaBarra grafica = new()
            {
                Labels = items.Select(i => GetLocaleValue(i.Key_String, "RAMO", ((RAMO)int.Parse(i.Key_String)).GetType())).ToList(),
                Datasets = items.Select(i => i.Value).ToList()
            };

            return grafica;
        }

        /// <summary>
        /// Summing a 1 per row counts items rather than policies. For example, one policy with four
        /// items in a ramo adds 4.
        /// </summary>
        public async Task<GraficaBarra> GetIncisosPorRamo(int carteraId)
        {
            var query = _applicationDbContext.TB_Inciso
                .Where(i => i.Poliza.CarteraId == carteraId)
                .GroupBy(i => i.RAMO, i => 1, (RAMO, LIST) => new Item
                {
                    Key_String = RAMO + "",
                    Value = LIST.Sum()
                })
                .OrderByDescending(i => i.Value);

            // Take runs after the descending sort, so only the ten ramos with the most items reach
            // the chart.
            var items = await query.Take(10).ToListAsync();

            var grafica = new GraficaBarra
            {
                Labels = items.Select(i => GetLocaleValue(i.Key_String, "RAMO", typeof(RAMO))).ToList(),
                Datasets = items.Select(i => i.Value).ToList()
            };


            return grafica;
        }

        public async Task<GraficaBarra> GetIncisosPorUbicacion(int carteraId, RAMO ramo)
        {
            // Items counted by their location code (CODIGO_LOCALIZACION), which labels each bar.
            var query = _applicationDbContext.TB_Inciso
                .Where(i => i.Poliza.CarteraId == carteraId && (int)i.RAMO == (int)ramo)
                .GroupBy(i => i.CODIGO_LOCALIZACION, i => 1)
                .Select(i => new Item
                {
                    Key_String = i.Key + "",
                    Value = i.Sum()
                })
                .OrderByDescending(i => i.Value);

            // Only the ten locations with the most items in the chosen ramo are kept.
            var items = await query.Take(10).ToListAsync();

            var grafica = new GraficaBarra
            {
                Labels = items.Select(i => i.Key_String).ToList(),
                Datasets = items.Select(i => i.Value).ToList()
            };

            return grafica;
        }

        /// <summary>
        /// Counts items per construction type within one ramo and keeps the ten largest. Labels
        /// hold the raw codes unless a catalog translates them.
        /// </summary>
        public async Task<GraficaBarra> GetConstruccionPorInciso(int carteraId, RAMO ramo)
        {
            var query = _applicationDbContext.TB_Inciso
                .Where(i => i.Poliza.CarteraId == carteraId && (int)i.RAMO == (int)ramo)
                .GroupBy(i => i.TIPO_CONSTRUCCION, i => 1)
                .Select(i => new Item
                {
                    Key_String = i.Key,
                    Value = i.Sum()
                })
                .OrderByDescending(i => i.Value);

            var items = await query.Take(10).ToListAsync();

            // The portfolio is read only when there are groups, because an empty chart needs no
            // labels translated.
            if (items.Count > 0)
            {
                var cartera = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId == carteraId);
                // The catalog's concrete type follows TipoCartera, which the branches below cast
                // with 'as' to reach their lookup methods.
                var Catalogo = CatalogosFactory.GetDetalleCatalogo(cartera.TipoCartera);

                // Portfolio types other than ACTUALIZADA and REGULATORIA keep the raw construction codes
                // as labels.
                if (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA)
                {
                    var catalogoPlus = Catalogo as DetalleCatalogoPlus;
                    foreach (var item in items)
                    {
                        // HIDRO uses the hydro lookup. Every other ramo uses the seismic lookup
                        // with the first configured REGION value.
                        if (ramo == RAMO.HIDRO)
                            item.Key_String = catalogoPlus.GetConstruccionHidro(item.Key_String);
                        else
                            item.Key_String = catalogoPlus.GetConstruccionSismo(item.Key_String, ConfigManager.GetConfig().REGION[0]);
                    }
                }
                else if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA)
                {
                    var catalogoRegulatorio = Catalogo as DetalleCatalogoRegulatorio;
                    foreach (var item in items)
                    {
                        if (ramo == RAMO.HIDRO)
                            item.Key_String = catalogoRegulatorio.GetConstruccionHidro(item.Key_String);
                        else
                            item.Key_String = catalogoRegulatorio.GetConstruccionSismo(item.Key_String, 52);
                    }
                }
            }


            // Both lists come from the same ordered items, so each label lines up with its count.
            var grafica = new GraficaBarra
            {
                Labels = items.Select(i => i.Key_String).ToList(),
                Datasets = items.Select(i => i.Value).ToList()
            };

            return grafica;
        }
    }
}
