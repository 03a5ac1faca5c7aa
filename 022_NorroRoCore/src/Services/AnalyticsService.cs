/*
 * Builds bar-chart data (GraficaBarra labels with matching numeric datasets) that describes the
 * policies of one cartera. The simplest charts count policies whose per-category fields are
 * positive, using one database query per bar. The other charts count insured items (incisos)
 * joined to those policies, grouped by property use or construction key. When the labels need
 * catalog text, the method loads the cartera with its catalog file, opens it as a Catalogos
 * workbook and builds an ICatalogo through the Plus or Regulatorio manager, depending on
 * TipoCartera. It then passes the counts to an Info helper, and GetPolizasCharts picks the seismic
 * or storm/flood variant by RAMO.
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
using NorroRo.PDF;
using R.Utils;
using NorroRo.Monitoreo;

namespace NorroRo.Core.Services
{
    public partial class AnalyticsService : BaseService
    {

        #region AnalisisPorcentaje

        public async Task<GraficaBarra> GetPolizaValorAsegurable(int carteraId)
        {

            // Each query counts rows, not distinct ids, and a policy with positive values in
            // several fields is counted in each bar. For example, policies 1 and 2 with
            // Inciso_SS_Si > 0 and only policy 2 with Inciso_A_Si > 0 give datasets 2, 0, 1.
            var polizasSS = await _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId && p.Inciso_SS_Si > 0)
                .Select(p => p.PolizaId).ToListAsync();

            var polizasT = await _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId && p.Inciso_T_Si > 0)
                .Select(p => p.PolizaId).ToListAsync();

            var polizasA = await _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId && p.Inciso_A_Si > 0)
                .Select(p => p.PolizaId).ToListAsync();

            var data = new Dictionary<string, int> {
                      {"SS", polizasSS.Count},
                      {"T", polizasT.Count},
                      {"A", polizasA.Count }
            };
            var graficaBarra = new GraficaBarra();
            // Labels and Datasets both come from enumerating the same unchanged dictionary, so
            // each count keeps the same index as its key.
            graficaBarra.Labels = data.Select(d => d.Key).ToList();
            graficaBarra.Datasets = data.Select(d => (double)d.Value).ToList();

            return graficaBarra;
        }


        #region APISISMICO

        public async Task<GraficaBarra> GetPolizaRamos(int carteraId)
        {

            // Distinct on PolizaId keeps repeated ids from being counted twice. A policy can still
            // appear in more than one bar, so "Ambos" is counted from its own field and is not the
            // overlap of the other two bars.
            var polizasSISMO = await _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId && p.Inciso_SS_Si > 0)
                .Select(p => p.PolizaId).Distinct().ToListAsync();

            var polizasHIDRO = await _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId && p.Inciso_H_Si > 0)
                .Select(p => p.PolizaId).Distinct().ToListAsync();

            var polizasAMBOS = await _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId && p.Inciso_A_Si > 0)
                .Select(p => p.PolizaId).Distinct().ToListAsync();

            // The order of Datasets must match the order of Labels, because the chart pairs them
            // by index.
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
        /// Any value other than SISMO, including AMBOS and NA, falls through to the
        /// storm/flood charts.
        /// </summary>
        public Task<GraficaBarra> GetPolizasCharts(int carteraId, RAMO ramo, int option)
        {
            // The option value is passed unchanged to whichever variant is chosen.
            if (ramo == RAMO.SISMO)
                return GetPolizasChartsSISMO(carteraId, option);
            else
                return GetPolizasChartsHIDRO(carteraId, option);
        }

        public async Task<GraficaBarra> GetPolizasChartsSISMO(int carteraId, int option)
        {

            // The items are loaded before the cartera. The cartera query assumes the id exists,
            // because cartera.Catalogos is dereferenced without a null check.
            var items = await getPolizasCharts(carteraId, option);

            Cartera cartera = await _applicationDbContext.Cartera
           .Include(c => c.Usuario)
           .Include(c => c.Catalogos)
           .Where(c => c.CarteraId == carteraId).Include(c => c.ListConfiguracion).FirstOrDefaultAsync();

            // The EPPlus license is set up before the catalog file is opened.
            Helpers.SetEPPlusLicense();

            Catalogos Catalogos = Helpers.OpenExcel<Catalogos>(cartera.Catalogos.Archivo);

            // ACTUALIZADA carteras use the Plus manager, which here also receives
            // cartera.Complemento; every other TipoCartera uses the Regulatorio manager.
            ICatalogo catalogos = (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA) ? CatalogoPlusManager.GetCatalogos(Catalogos, cartera.Complemento) : CatalogoRegulatorioManager.GetCatalogos(Catalogos);

            return InfoSISMO(items, cartera.TipoCartera, catalogos, option);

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

            // Unlike the seismic variant, this call to the Plus manager does not pass
            // cartera.Complemento.
            ICatalogo catalogos = (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA) ? CatalogoPlusManager.GetCatalogos(Catalogos_m2) : CatalogoRegulatorioManager.GetCatalogos(Catalogos_m2);

            return InfoHIDRO(items, cartera.TipoCartera, catalogos, option);

        }


        #endregion


        public async Task<GraficaBarra> GetPolizaUsoInmueble(int carteraId, RAMO ramo)
        {

            // The join, grouping and counting run in the database. The result holds one Item per
            // Key_UsoInmueble value with its number of incisos of that ramo, so a policy with
            // three matching incisos adds three to the counts. The key is narrowed to short to fit
            // Item.Key_Short.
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

            // Uses the same choice of catalog manager as the storm/flood chart, also without the
            // complement.
            ICatalogo catalogos = (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA) ? CatalogoPlusManager.GetCatalogos(Catalogos_m2) : CatalogoRegulatorioManager.GetCatalogos(Catalogos_m2);

            return Info(items, cartera.TipoCartera, catalogos, ramo);
        }

        public async Task<GraficaBarra> GetPolizaTipoConstruccion(int carteraId, RAMO ramo)
        {

            // The join runs synchronously through ToList, and the grouping by Clave_Construccion
            // happens in memory. This gives one Item per construction key string with its inciso
            // count.
            var items2 = _applicationDbContext.TB_Poliza
                .Where(p => p.CarteraId == carteraId)
                .Join(_applicationDbContext.TB_Inciso.Where(i => i.RAMO == ramo), p => p.PolizaId, i => i.PolizaId, (p, i) => new { i.Clave_Construccion }).ToList();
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

            // Here the Plus manager receives cartera.Complemento, as in the seismic chart.
            ICatalogo catalogos = (cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA) ? CatalogoPlusManager.GetCatalogos(Catalogos_m2, cartera.Complemento) : CatalogoRegulatorioManager.GetCatalogos(Catalogos_m2);

            return Info(items, cartera.TipoCartera, catalogos, ramo);
        }
        #endregion
    }
}
