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
using NorroRo.Common.Hidrometeorologico;
using NorroRo.Common.Regulatorio;

using NorroRo.Calculo.Sismico;
using NorroRo.Calculo.Hidrometeorologico;

using NorroRo.Input.FileInput.RiskHis;
using NorroRo.Input.FileInput.RiskPlus;
using NorroRo.Input.FileInput.RiskHisTotalLoss;
using NorroRo.Input.FileInput.Estructura;
using NorroRo.Input.FileInput.Estructura.Plus;
using NorroRo.Input.Map;
using NorroRo.Input.FileInput.Estructura.Regulatorio;

using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using NorroRo.PDF;
using NorroRo.PDF.Plus;
using R.Utils;
using NorroRo.Monitoreo;

namespace NorroRo.Core.Services
{
    public partial class AnalyticsService : BaseService
    {
        private readonly ILogger _logger;
        private static Dictionary<string, int[]> zh_cve;
        private static Dictionary<string, int[]> zs_cve;

        public AnalyticsService(ILogger logger, ApplicationDbContext applicationDbContext): base(applicationDbContext)
        {
            _logger = logger;
        }

        #region AnalisisPorcentaje

        public async Task<GraficaBarra> GetPolizaValorAsegurable(int carteraId)
        {

            // Each series is a separate query that counts policies with at least one item of that
            // kind. A policy with several kinds is counted in each matching bar, so the bars can
            // sum to more than the number of policies.
            var polizasSS = await _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId && p.Inciso_SS_Si > 0)
                .Select(p => p.PolizaId).ToListAsync();

            var polizasT = await _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId && p.Inciso_T_Si > 0)
                .Select(p => p.PolizaId).ToListAsync();

            var polizasA = await _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId && p.Inciso_A_Si > 0)
                .Select(p => p.PolizaId).ToListAsync();

            // Labels follow the dictionary's insertion order here (SS, T, A), and each label keeps
            // its own count in Datasets.
            var data = new Dictionary<string, int> {
                      {"SS", polizasSS.Count},
                      {"T", polizasT.Count},
                      {"A", polizasA.Count }
            };
            var graficaBarra = new GraficaBarra();
            graficaBarra.Labels = data.Select(d => d.Key).ToList();
            graficaBarra.Datasets = data.Select(d => (double)d.Value).ToList();

            return graficaBarra;
        }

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
                return RAMO.AMBOS;
            }
            else if (incisosS > 0)
            {
                return RAMO.SISMO;
            }
            else if (incisosH > 0)
            {
                return RAMO.HIDRO;
            }
            else
            {
                return RAMO.NA;
            }
        }

        #region APISISMICO

        public async Task<GraficaBarra> GetPolizaRamos(int carteraId)
        {

            // PolizaId is the key, so Distinct changes nothing here. As in the first chart, one
            // policy can appear in more than one bar.
            var polizasSISMO = await _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId && p.Inciso_SS_Si > 0)
                .Select(p => p.PolizaId).Distinct().ToListAsync();

            var polizasHIDRO = await _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId && p.Inciso_H_Si > 0)
                .Select(p => p.PolizaId).Distinct().ToListAsync();

            var polizasAMBOS = await _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId && p.Inciso_A_Si > 0)
                .Select(p => p.PolizaId).Distinct().ToListAsync();

            // The label order must match the Datasets order below.
            var graficaBarra = new GraficaBarra
            {
                Labels = new List<string> { "Sísmico", "Hidrometeorológico", "Ambos" },
                Datasets = new List<double>
                {
                    (double)polizasSISMO.Count,
                    (double)polizasHIDRO.Count,
                    (double)polizasAMBOS.Count,
                }
            };



            return graficaBarra;
        }

        /// <summary>
        /// Any value other than SISMO, including AMBOS and NINGUNO, falls through to the
        /// storm/flood charts.
        /// </summary>
        public Task<GraficaBarra> GetPolizasCharts(int carteraId, RAMO ramo, int option)
        {
            if (ramo == RAMO.SISMO)
                return GetPolizasChartsSISMO(carteraId, option);
            else
                return GetPolizasChartsHIDRO(carteraId, option);
        }

        public async Task<GraficaBarra> GetPolizasChartsSISMO(int carteraId, int option)
        {

            var items = await getPolizasCharts(carteraId, option);

            // FirstOrDefaultAsync returns null for an unknown carteraId. The next lines then
            // dereference cartera and its Catalogos without a check.
            Cartera cartera = await _applicationDbContext.Cartera
           .Include(c => c.Usuario)
           .Include(c => c.Catalogos)
           .Where(c => c.CarteraId == carteraId).Include(c => c.ListConfiguracion).FirstOrDefaultAsync();

            // The EPPlus license must be set before OpenExcel reads the catalogue workbook. The
            // workbook is re-read on every call.
            Helpers.SetEPPlusLicense();

            Catalogos Catalogos = Helpers.OpenExcel<Catalogos>(cartera.Catalogos.Archivo);

            // The catalogue type follows TipoCartera. Any type other than Plus gets the regulatory
            // catalogue here, but InfoSISMO only maps labels for Plus and Regulatorio.
            ICatalogo catalogos = (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA) ? CatalogoPlusManager.GetCatalogos(Catalogos, cartera.Complemento) : CatalogoRegulatorioManager.GetCatalogos(Catalogos);

            return InfoSISMO(items, cartera.TipoCartera, catalogos, option);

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

                return grafica;
            }
            else
            {
                GraficaBarra grafica = new GraficaBarra
                {
                    Labels = items.Select(i => i.Key_String).ToList(),
                    Datasets = items.Select(i => i.Value).ToList()
                };
                return grafica;
            }
        }


        #endregion

        #region APIHIDRO

        public async Task<GraficaBarra> GetPolizasChartsHIDRO(int carteraId, int option)
        {

            var items = await getPolizasCharts(carteraId, option);

            Cartera cartera = await _applicationDbContext.Cartera
           .Include(c => c.Usuario)
           .Include(c => c.Catalogos)
           .Where(c => c.CarteraId == carteraId).Include(c => c.ListConfiguracion).FirstOrDefaultAsync();

            Helpers.SetEPPlusLicense();

            Catalogos Catalogos_m2 = Helpers.OpenExcel<Catalogos>(cartera.Catalogos.Archivo);

            ICatalogo catalogos = (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA) ? CatalogoPlusManager.GetCatalogos(Catalogos_m2) : CatalogoRegulatorioManager.GetCatalogos(Catalogos_m2);

            return InfoHIDRO(items, cartera.TipoCartera, catalogos, option);

        }

        /// <summary>
        /// Trae las labels y los datasets para mostrar en las graficas
        /// </summary>
        public GraficaBarra InfoHIDRO(List<Item> items, TIPO_CARTERA tipoCartera, ICatalogo catalogos, int option)
        {
            if (items.Count > 0)
            {
                //1 (Plus)
                if (tipoCartera == TIPO_CARTERA.ACTUALIZADA)
                {
                   DetalleCatalogoPlus? plus = catalogos as DetalleCatalogoPlus;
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
                    DetalleCatalogoRegulatorio? regulatorio = catalogos as DetalleCatalogoRegulatorio;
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

                GraficaBarra grafica = new GraficaBarra
                {
                    Labels = items.Select(i => i.Key_String).ToList(),
                    Datasets = items.Select(i => i.Value).ToList()
                };

                return grafica;
            }
            else
            {
                GraficaBarra grafica = new GraficaBarra
                {
                    Labels = items.Select(i => i.Key_String).ToList(),
                    Datasets = items.Select(i => i.Value).ToList()
                };
                return grafica;
            }
        }

        #endregion


        public async Task<GraficaBarra> GetPolizaUsoInmueble(int carteraId, RAMO ramo)
        {

            // Counts insured items, not policies, for the requested line of business only. The key
            // is cast to short so the catalogue can be looked up by Key_Short.
            var items = await _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId)
                .Join(_applicationDbContext.TB_Inciso.Where(i=>i.RAMO == ramo), p => p.PolizaId, i => i.PolizaId, (p, i) => new { i.Key_UsoInmueble })
                .GroupBy(i => i.Key_UsoInmueble, i => i, (k, v) => new Item
                {
                    Key_Short = (short)k,
                    Value = (double)v.Count()
                }).ToListAsync();

            Cartera cartera = await _applicationDbContext.Cartera
           .Include(c => c.Usuario)
           .Include(c => c.Catalogos)
           .Where(c => c.CarteraId == carteraId).Include(c => c.ListConfiguracion).FirstOrDefaultAsync();

            Helpers.SetEPPlusLicense();

            Catalogos Catalogos_m2 = Helpers.OpenExcel<Catalogos>(cartera.Catalogos.Archivo);

            ICatalogo catalogos = (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA) ? CatalogoPlusManager.GetCatalogos(Catalogos_m2) : CatalogoRegulatorioManager.GetCatalogos(Catalogos_m2);

            return Info(items, cartera.TipoCartera, catalogos, ramo);
        }

        public async Task<GraficaBarra> GetPolizaTipoConstruccion(int carteraId, RAMO ramo)
        {

            // Unlike the other queries this one runs synchronously and groups in memory: the join
            // is loaded with ToList, so every matching insured item is pulled before counting by
            // construction key.
            var items2 = _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId)
                .Join(_applicationDbContext.TB_Inciso.Where(i => i.RAMO == ramo), p => p.PolizaId, i => i.PolizaId, (p, i) => new { i.Clave_Construccion }).ToList();
            // Groups by the raw construction key string, so keys that differ only in case or
            // spacing become separate bars. A null key forms its own group.
            var items = items2.GroupBy(i => i.Clave_Construccion, i => i, (k, v) => new Item
            {
                Key_String = k,
                Value = (double)v.Count()
            }).ToList();

         
            Cartera cartera = await _applicationDbContext.Cartera
           .Include(c => c.Usuario)
           .Include(c => c.Catalogos)
           .Where(c => c.CarteraId == carteraId).Include(c => c.ListConfiguracion).FirstOrDefaultAsync();

            Helpers.SetEPPlusLicense();

            Catalogos Catalogos_m2 = Helpers.OpenExcel<Catalogos>(cartera.Catalogos.Archivo);

            ICatalogo catalogos = (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA) ? CatalogoPlusManager.GetCatalogos(Catalogos_m2, cartera.Complemento) : CatalogoRegulatorioManager.GetCatalogos(Catalogos_m2);

            return Info(items, cartera.TipoCartera, catalogos, ramo);
        }
        #endregion
    }
}
