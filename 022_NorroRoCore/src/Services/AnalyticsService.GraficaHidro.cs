/*
 * Builds bar-chart data for one portfolio's HIDRO items. It loads the portfolio to learn its
 * TipoCartera and the matching catalog detail, then filters TB_Inciso to the rows whose policy
 * belongs to that portfolio and whose RAMO is HIDRO. It groups them by one attribute picked by
 * `option` and counts each group. Most options hand the counted groups to InfoHIDRO together with
 * the portfolio type and catalog. Options 3 and 14 instead build the chart here from the raw group
 * keys.
 */
using Microsoft.EntityFrameworkCore;
using NorroRo.Common;

namespace NorroRo.Core.Services;
public partial class AnalyticsService : BaseService
{
    /// <summary>
    /// carteraId picks the portfolio. option picks which TB_Inciso column to group on. The result
    /// pairs each group label with its count of items.
    /// </summary>
    public async Task<GraficaBarra> GetGraficaBarraAsync(int carteraId,int option){
        List<Item> resultado = null;
        // The portfolio is read only for its TipoCartera, which selects the catalog detail and is
        // also passed to InfoHIDRO.
        var cartera = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId == carteraId);
        var detalleCatalogo = CatalogosFactory.GetDetalleCatalogo(cartera.TipoCartera);

        // Every branch applies the same filter and then GroupBy followed by Take(10) with no
        // ordering, so the ten groups kept are not ranked by count. For example, 25 distinct
        // USO_INMUEBLE values yield just 10 items.
        switch(option){
            // A null USO_INMUEBLE is grouped under the key -1, so rows with no value are still
            // counted. Most of the nullable columns below do the same.
            case 1: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.USO_INMUEBLE).Take(10).Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            // TIPO_CONSTRUCCION is turned into a label with ToString instead of a -1 substitute.
            case 2: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.TIPO_CONSTRUCCION).Take(10).Select(i => new Item(i.Key.ToString(), i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            case 4: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.TIPO_CUBIERTA).Take(10).Select(i => new Item(i.Key.HasValue? i.Key.Value : -1, i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            // AZOTEA differs from the other nullable columns: a null key becomes the string "0",
            // not -1.
            case 5: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.AZOTEA).Take(10).Select(i => new Item(i.Key == null? "0" : i.Key.Value.ToString(), i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            case 6: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.FACHADA).Take(10).Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            case 7: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.FORMA_CUBIERTA).Take(10).Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            case 8: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.MUROS_CONTENCION).Take(10).Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            case 9: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.OBJETOS_CERCA).Take(10).Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            case 10: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.PORCENTAJE_CRISTAL_FACHADAS).Take(10).Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            case 11: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.PORCENTAJE_DOMOS).Take(10).Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            case 12: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.SOPORTE_VENTANA).Take(10).Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            case 13: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.TAMANIO_CRISTAL).Take(10).Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            case 15: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.TIPO_DOMOS).Take(10).Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            case 16: return InfoHIDRO(await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.TIPO_VENTANAS).Take(10).Select(i => new Item(i.Key.HasValue ? i.Key.Value : -1, i.Count())).ToListAsync(), cartera.TipoCartera, detalleCatalogo, option);
            // Option 3 breaks out of the switch instead of returning through InfoHIDRO. Its labels
            // are the NUM_PISOS keys as plain strings, with no catalog involved.
            case 3:
                resultado = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.NUM_PISOS).Take(10).Select(i => new Item(i.Key.ToString(), i.Count())).ToListAsync();
                break;
        }
        // Option 14 has no case in the switch, so the switch does nothing and this block groups on
        // SOBREELEVACION_DESPLANTE and fills resultado.
        if(option == 14){
            var aux = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).GroupBy(i => i.SOBREELEVACION_DESPLANTE).Take(10).Select(i => new Item(i.Key.ToString(), i.Count())).ToListAsync();
            resultado = aux;
        }
        
        // Only options 3 and 14 reach this point. Labels and Datasets are projected from the same
        // list in the same order, so the i-th label always matches the i-th count.
        return new GraficaBarra{
            Labels = resultado.Select(i => i.Key_String).ToList(),
            Datasets = resultado.Select(i => i.Value).ToList()
        };
    }
}
