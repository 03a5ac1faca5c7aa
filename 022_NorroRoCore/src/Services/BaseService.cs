using NorroRo.Database.Models;
using NorroRo.Common;
using NorroRo.Database.Models.Entity;
using Microsoft.EntityFrameworkCore;

namespace NorroRo.Core.Services;

/// <summary>
/// Subclasses built with the parameterless constructor leave the context null, and the counting
/// methods then fail on first use.
/// </summary>
public abstract class BaseService
{
    protected ApplicationDbContext _applicationDbContext;

    protected BaseService() {}
    protected BaseService(ApplicationDbContext applicationDbContext) { _applicationDbContext = applicationDbContext; }

    /// <summary>
    /// Returns true when either count alone exceeds 100000; the counts are not added, so 60000 of
    /// each still gives false.
    /// </summary>
    public async Task<bool> UseSqliteWrite(TB_Cartera cartera, RAMO ramo = RAMO.NA) 
    {
        //Inicio verificacion de cantidad de polizas incializadas
        var totalI = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && (int)i.Ramo == (int)ramo && (int)i.TipoPoliza == (int)TipoPoliza.INDEPENDIENTES);
        // Every policy whose TipoPoliza is not INDEPENDIENTES counts as collective, so the two
        // counts together cover the whole portfolio and line of business.
        var totalC = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && (int)i.Ramo == (int)ramo && (int)i.TipoPoliza != (int)TipoPoliza.INDEPENDIENTES);
        //Fin verificacion de cantidad de polizas incializadas
        //Si es mayor a 100000 inicaliza en sqlite
        return (totalI > 100000 || totalC > 100000);
    }

    /// <summary>
    /// Runs the same query as the individual-policy count inside UseSqliteWrite, so the two must
    /// change together.
    /// </summary>
    public async Task<int> CheckTotalIndpendientes(TB_Cartera cartera, RAMO ramo = RAMO.NA) =>
        await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && (int)i.Ramo == (int)ramo && (int)i.TipoPoliza == (int)TipoPoliza.INDEPENDIENTES);


    public async Task<int> CheckTotalColectivas(TB_Cartera cartera, RAMO ramo = RAMO.NA) =>
        await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && (int)i.Ramo == (int)ramo && (int)i.TipoPoliza != (int)TipoPoliza.INDEPENDIENTES);

}
