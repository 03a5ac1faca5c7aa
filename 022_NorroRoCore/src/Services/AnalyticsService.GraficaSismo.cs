/*
 * Builds bar-chart data for one cartera by counting its TB_Inciso rows under RAMO.SISMO, grouped
 * by an attribute chosen with an option number. GraficaSismo loads the cartera, takes its detail
 * catalog from CatalogosFactory, and adds a grouping to one shared, deferred query. Coded
 * attributes are passed to InfoSISMO with the catalog and option to build the chart. Options 3, 4
 * and 14 skip InfoSISMO: their keys become the labels directly.
 */
#region using directives
using System.Linq;
using System.Collections.Generic;
using System.Reflection.Metadata;
using System.Data.OleDb;
using System.Net.Http.Headers;
using System.Threading.Tasks;


using Microsoft.EntityFrameworkCore;


using NorroRo.Database.Models.Entity;


using NorroRo.Database;
using NorroRo.Common;
using NorroRo.Locale;
using System.Text.Json;

#endregion

namespace NorroRo.Core.Services;

/// <summary>
/// </summary>
public partial class AnalyticsService : BaseService
{
    /// <summary>
    /// </summary>
    /// <param name="carteraId"></param>
    /// <param name="option"></param>
    /// <returns></returns>
    public async Task<GraficaBarra> GraficaSismo(int carteraId, int option)
    {
        List<Item> items = null;
        // The cartera row is loaded before any grouping runs because its TipoCartera selects the
        // detail catalog and is also passed on to InfoSISMO.
        var cartera  = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId == carteraId);
        var catalogo = CatalogosFactory.GetDetalleCatalogo(cartera.TipoCartera);
        // Deferred query: nothing reaches the database until a ToListAsync below, so each branch
        // adds its own grouping to this filter. The filter keeps rows whose Poliza belongs to this
        // cartera and whose RAMO is SISMO.
        var query    = _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.SISMO);

        // The nullable-code options share one shape: group by the code, count rows per group, and
        // map a null code to -1 so unassigned rows still form a bar. For example, three rows with
        // USO_INMUEBLE null give Item(-1, 3).
        if (option == 1)
        {
            // Take(10) follows GroupBy with no OrderBy, so at most ten groups are kept and the
            // database decides which ones.
            items = await query.GroupBy(i => i.USO_INMUEBLE).Take(10)
                               .Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, (double)i.Count()))
                               .ToListAsync();

            // The counts, the catalog and the option all go to InfoSISMO, which produces the
            // returned chart.
            return InfoSISMO(items, cartera.TipoCartera, catalogo, option);
        }

        if (option == 2)
        {
            // TIPO_CONSTRUCCION is keyed by its string form rather than by the -1 sentinel, but it
            // still goes through InfoSISMO like the coded options.
            items = await query.GroupBy(i => i.TIPO_CONSTRUCCION).Take(10)
                               .Select(i => new Item(i.Key.ToString(), (double)i.Count()))
                               .ToListAsync();

            return InfoSISMO(items, cartera.TipoCartera, catalogo, option);
        }

        if (option == 5)
        {
            items = await query.GroupBy(i => i.COLUMNAS_CORTAS).Take(10)
                               .Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, (double)i.Count()))
                               .ToListAsync();

            return InfoSISMO(items, cartera.TipoCartera, catalogo, option);
        }

        if (option == 6)
        {
            items = await query.GroupBy(i => i.SOBREPESO).Take(10)
                               .Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, (double)i.Count()))
                               .ToListAsync();

            return InfoSISMO(items, cartera.TipoCartera, catalogo, option);
        }

        if (option == 7)
        {
            items = await query.GroupBy(i => i.ESQUINA).Take(10)
                               .Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, (double)i.Count()))
                               .ToListAsync();

            return InfoSISMO(items, cartera.TipoCartera, catalogo, option);
        }

        if (option == 8)
        {
            items = await query.GroupBy(i => i.GOLPETEO).Take(10)
                               .Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, (double)i.Count()))
                               .ToListAsync();

            return InfoSISMO(items, cartera.TipoCartera, catalogo, option);
        }

        if (option == 9)
        {
            items = await query.GroupBy(i => i.IRRE_ELEVACION).Take(10)
                               .Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, (double)i.Count()))
                               .ToListAsync();

            return InfoSISMO(items, cartera.TipoCartera, catalogo, option);
        }

        if (option == 10)
        {
            items = await query.GroupBy(i => i.HUNDIMIENTOS).Take(10)
                               .Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, (double)i.Count()))
                               .ToListAsync();

            return InfoSISMO(items, cartera.TipoCartera, catalogo, option);
        }

        if (option == 11)
        {
            items = await query.GroupBy(i => i.DANIOS_PREVIOS).Take(10)
                               .Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, (double)i.Count()))
                               .ToListAsync();

            return InfoSISMO(items, cartera.TipoCartera, catalogo, option);
        }

        if (option == 12)
        {
            items = await query.GroupBy(i => i.FUE_REPARADO).Take(10)
                               .Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, (double)i.Count()))
                               .ToListAsync();

            return InfoSISMO(items, cartera.TipoCartera, catalogo, option);
        }

        if (option == 13)
        {
            items = await query.GroupBy(i => i.FUE_REFORZADO).Take(10)
                               .Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, (double)i.Count()))
                               .ToListAsync();

            return InfoSISMO(items, cartera.TipoCartera, catalogo, option);
        }

        // Options 14, 4 and 3 do not return inside their branch. They only fill items and fall
        // through to the plain chart built at the end of the method.
        if (option == 14)
        {
            items = await query.GroupBy(i => i.ANIO_REFUERZO).Take(10)
                               .Select(i => new Item(i.Key.ToString(), (double)i.Count()))
                               .ToListAsync();
        }

        if (option == 4)
        {
            items = await query.GroupBy(i => i.ANIO_CONSTRUCCION).Take(10)
                               .Select(i => new Item(i.Key.ToString(), (double)i.Count()))
                               .ToListAsync();
        }

        if (option == 3)
        {
            items = await query.GroupBy(i => i.NUM_PISOS).Take(10)
                               .Select(i => new Item(i.Key.ToString(), (double)i.Count()))
                               .ToListAsync();
        }

        // Each label comes straight from the item's key string, and an empty or null one is
        // replaced by the localized Valor_No_Asignado text. Datasets keeps the counts in the same
        // order, so label i always matches value i.
        return new GraficaBarra
        {
            Labels   = items.Select(i => string.IsNullOrEmpty(i.Key_String) ? CultureHelper.GetValue("Valor_No_Asignado") : i.Key_String).ToList(),
            Datasets = items.Select(i => i.Value).ToList()
        };
    }
}
