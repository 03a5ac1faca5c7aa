/*
 * Reads, writes and renumbers the layer rows (TB_Capa) of a policy through the context inherited
 * from BaseService, and reports outcomes as DataBaseResponse states. Writes set the entity state
 * by hand and then call SaveChangesAsync. A save that affects zero rows maps to ERROR. The GetCapa
 * overload that takes a policy builds a layer from tariff data but doesn't save it.
 */
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using NorroRo.Common;
using NorroRo.Common.Tarificacion;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;


namespace NorroRo.Core.Services;

public class CapaService : BaseService //Encapsula el acceso a informacion
{
    private readonly ILogger _logger;
    public CapaService(ILogger logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext) { _logger = logger; }

    public async Task<DataBaseResponse> AddCapa(TB_Capa capa)
    {
        // Setting the state to Added attaches capa and turns it into an insert on save.
        _applicationDbContext.Entry(capa).State = EntityState.Added;
        return await _applicationDbContext.SaveChangesAsync() > 0 ? new DataBaseResponse(DataBaseState.OK) : new DataBaseResponse(DataBaseState.ERROR);
    }

    public async Task<DataBaseResponse> UpdateCapa(TB_Capa capa)
    {
        // Setting the state to Modified marks every property as changed, so all columns are
        // written from capa's current values.
        _applicationDbContext.Entry(capa).State = EntityState.Modified;
        return await _applicationDbContext.SaveChangesAsync() > 0 ? new DataBaseResponse(DataBaseState.OK) : new DataBaseResponse(DataBaseState.ERROR);
    }

    public async Task<DataBaseResponse> GetCapas(int polizaId)
    {
        var capas = await _applicationDbContext.TB_Capa.Where(i => i.PolizaId == polizaId).ToListAsync();
        return new DataBaseResponse { dataBaseState = DataBaseState.OK, RawData = capas };
    }

    public async Task<DataBaseResponse> OrderCapas(int polizaId)
    {
        var index = 0;
        var capas = await _applicationDbContext.TB_Capa.Where(i => i.PolizaId == polizaId).ToListAsync();
        // Returns OK early when the policy has no layers, because a save with nothing tracked
        // would return 0 and map to ERROR.
        if (capas.Count == 0) return new DataBaseResponse(DataBaseState.OK);

        foreach (var capa in capas)
        {
            // The post-increment numbers three layers "0", "1" and "2", following the order of the
            // returned list.
            capa.NumeroCapa = index++.ToString();
            _applicationDbContext.Entry(capa).State = EntityState.Modified;
        }

        return await _applicationDbContext.SaveChangesAsync() > 0 ? new DataBaseResponse(DataBaseState.OK) : new DataBaseResponse(DataBaseState.ERROR);
    }

    /// <summary>
    /// Gives null when no layer has that id.
    /// </summary>
    public async Task<TB_Capa?> GetCapa(int capaId) => await _applicationDbContext.TB_Capa.FirstOrDefaultAsync(i => i.CapaId == capaId);

    public async Task<DataBaseResponse> DeleteCapa(int capaId)
    {
        var capa = await _applicationDbContext.TB_Capa.FirstOrDefaultAsync(i => i.CapaId == capaId);

        // A missing id reports NOT_EXIST, which callers can tell apart from a failed save (ERROR).
        if (capa == null) return new DataBaseResponse(DataBaseState.NOT_EXIST);

        _applicationDbContext.Remove(capa);

        return await _applicationDbContext.SaveChangesAsync() > 0 ? new DataBaseResponse(DataBaseState.OK) : new DataBaseResponse(DataBaseState.ERROR);
    }

    //Funcion para obtener la capa
    public TB_Capa GetCapa(TB_Poliza poliza, Capa_Tariff capa)
    {
        // The new entity isn't attached to the context, so it is only stored if the caller adds
        // it, for example with AddCapa.
        TB_Capa _capa = new()
        {
            Coaseguro = capa.Coaseguro,
            LimiteMaximo = capa.LimiteMaximo,

            NumeroCapa = capa.NumeroCapa,
            PolizaId = poliza.PolizaId,
            Retencion = capa.Retencion,
        };

        return _capa;
    }
}
