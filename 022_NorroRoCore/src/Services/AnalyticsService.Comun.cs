/*
 * Part of AnalyticsService used by the analytics views. It finds which lines of business a
 * portfolio's locations cover, and it turns counted chart items into bar charts with readable
 * labels. InfoSISMO and InfoHIDRO receive Items whose keys are catalogue codes. For the chosen
 * option, they replace each Key_String in place with the text given by the catalogue of the
 * portfolio type, then copy keys and values into a GraficaBarra. Option numbers differ between the
 * two methods, so the caller must pair the option with the method of its line.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

using NorroRo.Config;
using NorroRo.Common;

using NorroRo.Common.Plus;
using NorroRo.Common.Regulatorio;



using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;

namespace NorroRo.Core.Services
{
    public partial class AnalyticsService : BaseService
    {
        private readonly ILogger _logger;
        /// <summary>
        /// Static, so shared by every AnalyticsService instance.
        /// </summary>
        private static Dictionary<string, int[]> zh_cve;
        private static Dictionary<string, int[]> zs_cve;

        /// <summary>
        /// The context goes to BaseService, which exposes it as the _applicationDbContext that
        /// GetRamos queries.
        /// </summary>
        public AnalyticsService(ILogger logger, ApplicationDbContext applicationDbContext): base(applicationDbContext)
        {
            _logger = logger;
        }

        /// <summary>
        /// An empty portfolio, or an unknown carteraId, makes all three counts zero and returns NA.
        /// </summary>
        public async Task<RAMO> GetRamos(int carteraId) {

            // Three separate count queries, each filtered through the policy's portfolio, one per
            // line of business.
            var incisosS = await _applicationDbContext.TB_Inciso.CountAsync(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.SISMO);
            var incisosH = await _applicationDbContext.TB_Inciso.CountAsync(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO);
            var incisosA = await _applicationDbContext.TB_Inciso.CountAsync(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.AMBOS);

            // Both is reported when any item is marked as both, or when the portfolio mixes
            // earthquake-only and storm-only items. For example, 3 earthquake, 2 storm and 0 both
            // gives AMBOS.
            if (incisosA > 0 || (incisosS > 0 && incisosH > 0))
            {
                // This check must come before the single-line checks below. Testing SISMO first
                // would report a mixed portfolio as earthquake only.
                return RAMO.AMBOS;
            }
            else if (incisosS > 0)
            {
                // Only earthquake locations: the AMBOS and HIDRO counts are both zero here.
                return RAMO.SISMO;
            }
            else if (incisosH > 0)
            {
                // Only storm locations: the SISMO and AMBOS counts are zero by this point.
                return RAMO.HIDRO;
            }
            else
            {
                // All three counts are zero.
                return RAMO.NA;
            }
        }

        /// <summary>
        /// Trae las labels y los datasets para mostrar en las graficas
        /// </summary>
        public GraficaBarra InfoSISMO(List<Item> items, TIPO_CARTERA tipoCartera, ICatalogo catalogos, int option)
        {
            // An empty list still returns a chart with two empty lists rather than null. A
            // portfolio type other than Plus or Regulatorio leaves labels unmapped.
            if (items.Count > 0)
            {
                //1 (Plus)
                if (tipoCartera == TIPO_CARTERA.ACTUALIZADA)
                {
                    // The cast yields null if the catalogue is not a DetalleCatalogoPlus. Any item
                    // then throws on the first mapped option, so the catalogue type must match
                    // TipoCartera.
                    DetalleCatalogoPlus? plus = catalogos as DetalleCatalogoPlus;
                    // Each Item is changed in place, so the caller's list holds the translated
                    // labels after the call. For option 2, the lookup takes the first character of
                    // the configured REGION as its second argument. Every other option passes only
                    // the short key.
                    foreach (Item item in items)
                    {
                        // Options 3 and 4 have no branch, so their Key_String is left as set by
                        // getPolizasCharts. Any option outside this list is handled the same way.
                        if (option == 1)
                            item.Key_String = plus.GetUsoInmueble(item.Key_Short);
                        else if (option == 2)
                            item.Key_String = plus.GetConstruccionSismo(item.Key_String, ConfigManager.GetConfig().REGION[0]);
                        else if (option == 5)
                            item.Key_String = plus.GetColumnasCortas(item.Key_Short);
                        else if (option == 6)
                            item.Key_String = plus.GetSobrepeso(item.Key_Short);
                        else if (option == 7)
                            item.Key_String = plus.GetEsquina(item.Key_Short);
                        else if (option == 8)
                            item.Key_String = plus.GetGolpeteo(item.Key_Short);
                        else if (option == 9)
                            item.Key_String = plus.GetIrreElevacion(item.Key_Short);
                        else if (option == 10)
                            item.Key_String = plus.GetHundimientos(item.Key_Short);
                        else if (option == 11)
                            item.Key_String = plus.GetDaniosPrevios(item.Key_Short);
                        else if (option == 12)
                            item.Key_String = plus.GetFueReparado(item.Key_Short);
                        else if (option == 13)
                            item.Key_String = plus.GetFueRoforzado(item.Key_Short);

                    }

                }
                //2 (Regulatorio)
                else if (tipoCartera == TIPO_CARTERA.REGULATORIA)
                {
                   // Same rule as the Plus branch: a catalogue of another type gives null here.
                   DetalleCatalogoRegulatorio? regulatorio = catalogos as DetalleCatalogoRegulatorio;
                    // Option 2 passes the fixed '4' instead of the configured region used in the
                    // Plus branch. Every other option calls the same lookup as there, and options
                    // 3 and 4 keep their incoming Key_String.
                    foreach (Item item in items)
                    {
                        if (option == 1)
                            item.Key_String = regulatorio.GetUsoInmueble(item.Key_Short);
                        else if (option == 2)
                            item.Key_String = regulatorio.GetConstruccionSismo(item.Key_String, '4');
                        else if (option == 5)
                            item.Key_String = regulatorio.GetColumnasCortas(item.Key_Short);
                        else if (option == 6)
                            item.Key_String = regulatorio.GetSobrepeso(item.Key_Short);
                        else if (option == 7)
                            item.Key_String = regulatorio.GetEsquina(item.Key_Short);
                        else if (option == 8)
                            item.Key_String = regulatorio.GetGolpeteo(item.Key_Short);
                        else if (option == 9)
                            item.Key_String = regulatorio.GetIrreElevacion(item.Key_Short);
                        else if (option == 10)
                            item.Key_String = regulatorio.GetHundimientos(item.Key_Short);
                        else if (option == 11)
                            item.Key_String = regulatorio.GetDaniosPrevios(item.Key_Short);
                        else if (option == 12)
                            item.Key_String = regulatorio.GetFueReparado(item.Key_Short);
                        else if (option == 13)
                            item.Key_String = regulatorio.GetFueRoforzado(item.Key_Short);

                    }
                }

                // Labels and Datasets come from the same list in the same order, so position i of
                // each describes one bar.
                GraficaBarra grafica = new GraficaBarra
                {
                    Labels = items.Select(i => i.Key_String).ToList(),
                    Datasets = items.Select(i => i.Value).ToList()
                };

                // Labels come from Key_String, so an item made with the int constructor and no
                // mapped option carries a null label.
                return grafica;
            }
            else
            {
                // Reached only with an empty list, so both Select calls give empty lists.
                GraficaBarra grafica = new GraficaBarra
                {
                    Labels = items.Select(i => i.Key_String).ToList(),
                    Datasets = items.Select(i => i.Value).ToList()
                };
                return grafica;
            }
        }

        /// <summary>
        /// Trae las labels y los datasets para mostrar en las graficas
        /// </summary>
        public GraficaBarra InfoHIDRO(List<Item> items, TIPO_CARTERA tipoCartera, ICatalogo catalogos, int option)
        {
            // Same structure as InfoSISMO. An empty list skips every lookup, and a type other than
            // ACTUALIZADA or REGULATORIA keeps the incoming keys as labels.
            if (items.Count > 0)
            {
                //1 (Plus)
                if (tipoCartera == TIPO_CARTERA.ACTUALIZADA)
                {
                   // A catalogue that is not a DetalleCatalogoPlus gives null here. The first item
                   // with a mapped option then throws, so the catalogue must match TipoCartera.
                   DetalleCatalogoPlus? plus = catalogos as DetalleCatalogoPlus;
                    // Option numbers are not the same as in InfoSISMO: here 4 maps the roof type,
                    // and 15 and 16 exist only for this line. Construction (option 2) is looked up
                    // without a region argument.
                    foreach (Item item in items)
                    {
                        // Options 3 and 14 have no branch. Options 2 and 5 look up by Key_String
                        // and the others by Key_Short, so the key getPolizasCharts fills must
                        // match the option.
                        if (option == 1)
                            item.Key_String = plus.GetUsoInmuebleHidro(item.Key_Short);
                        else if (option == 2)
                            item.Key_String = plus.GetConstruccionHidro(item.Key_String);
                        else if (option == 4)
                            item.Key_String = plus.GetTipoCubierta(item.Key_Short);
                        else if (option == 5)
                            item.Key_String = plus.GetAzotea(item.Key_String);
                        else if (option == 6)
                            item.Key_String = plus.GetFachada(item.Key_Short);
                        else if (option == 7)
                            item.Key_String = plus.GetFormaCubierta(item.Key_Short);
                        else if (option == 8)
                            item.Key_String = plus.GetMurosContencion(item.Key_Short);
                        else if (option == 9)
                            item.Key_String = plus.GetObjetosCercas(item.Key_Short);
                        else if (option == 10)
                            item.Key_String = plus.GetPorcentajeCristal(item.Key_Short);
                        else if (option == 11)
                            item.Key_String = plus.GetPorcentajeDomos(item.Key_Short);
                        else if (option == 12)
                            item.Key_String = plus.GetSoporteVentana(item.Key_Short);
                        else if (option == 13)
                            item.Key_String = plus.GetTamanioCristal(item.Key_Short);
                        else if (option == 15)
                            item.Key_String = plus.GetTiposDomos(item.Key_Short);
                        else if (option == 16)
                            item.Key_String = plus.GetTiposVentanas(item.Key_Short);
                    }

                }
                //2 (Regulatorio)
                else if (tipoCartera == TIPO_CARTERA.REGULATORIA)
                {
                    // The regulatory catalogue takes the same option numbers as the Plus branch,
                    // each with the same key: Key_String for 2 and 5, Key_Short for the rest.
                    DetalleCatalogoRegulatorio? regulatorio = catalogos as DetalleCatalogoRegulatorio;
                    // Labels are replaced in place as above. An option with no branch leaves
                    // Key_String as received, which is null for items built with the int
                    // constructor.
                    foreach (Item item in items)
                    {
                        if (option == 1)
                            item.Key_String = regulatorio.GetUsoInmuebleHidro(item.Key_Short);
                        else if (option == 2)
                            item.Key_String = regulatorio.GetConstruccionHidro(item.Key_String);
                        else if (option == 4)
                            item.Key_String = regulatorio.GetTipoCubierta(item.Key_Short);
                        else if (option == 5)
                            item.Key_String = regulatorio.GetAzotea(item.Key_String);
                        else if (option == 6)
                            item.Key_String = regulatorio.GetFachada(item.Key_Short);
                        else if (option == 7)
                            item.Key_String = regulatorio.GetFormaCubierta(item.Key_Short);
                        else if (option == 8)
                            item.Key_String = regulatorio.GetMurosContencion(item.Key_Short);
                        else if (option == 9)
                            item.Key_String = regulatorio.GetObjetosCercas(item.Key_Short);
                        else if (option == 10)
                            item.Key_String = regulatorio.GetPorcentajeCristal(item.Key_Short);
                        else if (option == 11)
                            item.Key_String = regulatorio.GetPorcentajeDomos(item.Key_Short);
                        else if (option == 12)
                            item.Key_String = regulatorio.GetSoporteVentana(item.Key_Short);
                        else if (option == 13)
                            item.Key_String = regulatorio.GetTamanioCristal(item.Key_Short);
                        else if (option == 15)
                            item.Key_String = regulatorio.GetTiposDomos(item.Key_Short);
                        else if (option == 16)
                            item.Key_String = regulatorio.GetTiposVentanas(item.Key_Short);
                    }
                }

                // Datasets copies the counts unchanged; only the labels were translated. Position
                // i of both lists still refers to items[i].
                GraficaBarra grafica = new GraficaBarra
                {
                    Labels = items.Select(i => i.Key_String).ToList(),
                    Datasets = items.Select(i => i.Value).ToList()
                };

                return grafica;
            }
            else
            {
                // Reached only with an empty list, so the result is two empty lists, never null.
                GraficaBarra grafica = new GraficaBarra
                {
                    Labels = items.Select(i => i.Key_String).ToList(),
                    Datasets = items.Select(i => i.Value).ToList()
                };
                return grafica;
            }
        }
    }
}
