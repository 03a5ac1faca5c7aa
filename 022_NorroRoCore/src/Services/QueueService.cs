/*
 * Reads and writes rows of the TB_Queue table through the context inherited from BaseService,
 * filtering by a list of job types, an optional reference id, a Ramo, a cartera id or a user id. A
 * reference id of 0 means no reference filter. Writes mark an entity's state and call
 * SaveChangesAsync at once, reporting success as at least one affected row. ProcessExists looks at
 * operating-system processes instead of the database.
 */
using System.Diagnostics;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;

namespace NorroRo.Core.Services;

public class QueueService : BaseService
{
    private readonly ILogger _logger;
    /// <summary>
    /// Only ProcessExists reads this list.
    /// </summary>
    private readonly string[] NombreProcesos = { "Sistema R Plus", "miniR", "Sistema R", "RH-Mex", "R_Core", "dotnet", "GaldeNor","Sistema_R_Core", "mono"};

    public QueueService(ILogger
        logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
    {
        _logger = logger;
    }


    /// <summary>
    /// An empty tipos list matches no rows, so it returns an empty list. Rows come back untracked,
    /// so later edits to them are not saved unless passed to UpdateQueue, DeleteQueue or SetQueue,
    /// which attach them through Entry.
    /// </summary>
    public Task<List<TB_Queue>> GetProcesosQueue(List<TIPO_QUEUE> tipos)
    {
       return _applicationDbContext.TB_Queue.Where(i=>tipos.Contains(i.Tipo)).AsNoTracking().ToListAsync();
    }
    public Task<List<TB_Queue>> GetListProcesosQueue(List<TIPO_QUEUE> tipos, int referenceId = 0)
    {
        // Example: with tipos holding one type and referenceId 0, every job of that type is
        // returned; with referenceId 7, only those whose ReferenceId is 7. Unlike the query above,
        // these rows are tracked.
        if(referenceId == 0)
            return _applicationDbContext.TB_Queue.Where(i=>tipos.Contains(i.Tipo)).ToListAsync();
        else
            return _applicationDbContext.TB_Queue.Where(i=>tipos.Contains(i.Tipo) && i.ReferenceId == referenceId).ToListAsync();            
    }
   
    public Task<int> CountProcesosQueue(List<TIPO_QUEUE> tipos, int referenceId = 0)
    { 
        if (referenceId == 0)
            return _applicationDbContext.TB_Queue.Where(i => tipos.Contains(i.Tipo)).CountAsync();
        else
            return _applicationDbContext.TB_Queue.Where(i => tipos.Contains(i.Tipo) && i.ReferenceId == referenceId).CountAsync();
    }

    /// <summary>
    /// Ramo is always part of the filter, so leaving the default RAMO.NA counts only rows whose
    /// Ramo is NA, not rows of every Ramo.
    /// </summary>
    public Task<int> CountProcesosQueue(List<TIPO_QUEUE> tipos, int referenceId = 0, RAMO ramo = RAMO.NA)
    {
        if (referenceId == 0)
            return _applicationDbContext.TB_Queue.Where(i => tipos.Contains(i.Tipo) && i.Ramo == ramo).CountAsync();
        else
            return _applicationDbContext.TB_Queue.Where(i => tipos.Contains(i.Tipo) && i.ReferenceId == referenceId && i.Ramo == ramo).CountAsync();
    }

    /// <summary>
    /// Returns how many distinct Ramo values the matching jobs cover. In both cases the rows are
    /// loaded and DistinctBy runs in memory.
    /// </summary>
    public int ProcesosQueueRamos(List<TIPO_QUEUE> tipos, int referenceId = 0)
    {
        IList<TB_Queue> procesos;
        if (referenceId == 0)        
            procesos = _applicationDbContext.TB_Queue.Where(i => tipos.Contains(i.Tipo)).ToList();            
        else
            procesos = _applicationDbContext.TB_Queue.Where(i => tipos.Contains(i.Tipo) && i.ReferenceId == referenceId).ToList();
     
        // Example: matching rows with Ramo values A, A and B give 2; no matching rows give 0.
        return procesos.DistinctBy(i=> i.Ramo).Count();
    }
    /// <summary>
    /// No OrderBy is applied, so any one matching row is returned, or null. A call with only a type
    /// list resolves to the list-returning overload, since that one needs no default argument.
    /// </summary>
    public Task<TB_Queue> GetProcesosQueue(List<TIPO_QUEUE> tipos, int referenceId = 0)
    {
        if (referenceId == 0)
            return _applicationDbContext.TB_Queue.Where(i => tipos.Contains(i.Tipo)).FirstOrDefaultAsync();
        else
            return _applicationDbContext.TB_Queue.Where(i => tipos.Contains(i.Tipo) && i.ReferenceId == referenceId).FirstOrDefaultAsync();
    }
    public bool ProcessExists(int id)
    {
        // The id alone is not enough, since process ids are reused; a match also needs one of the
        // names in NombreProcesos, compared exactly and case-sensitively with ProcessName, which
        // carries no file extension. Off Windows the engines run under mono, whose name they carry.
        return Process.GetProcesses().Any(x => x.Id == id && NombreProcesos.Contains(x.ProcessName));
    }
    public Task<List<TB_Queue>> ExistQueueTarifas(int carteraId)
    {
        // The rows are tracked; an empty list means the cartera has no job of the three tarifa
        // types.
        return _applicationDbContext.TB_Queue.Where(i => i.CarteraId == carteraId && (i.Tipo == TIPO_QUEUE.TARIFA_CALCULO_PROCESO || i.Tipo == TIPO_QUEUE.TARIFA_LANZA_CALCULO || i.Tipo == TIPO_QUEUE.TARIFA_CALCULO_FINALIZADO)).ToListAsync();
    }
    public async Task<bool> ExisteTarifaEjecutando(int carteraId)
    {
        // TARIFA_LANZA_CALCULO is left out here although ExistQueueTarifas includes it, so only
        // level calculation and recalculation count as running.
        return await _applicationDbContext.TB_Queue.Where(i => i.CarteraId == carteraId && (i.Tipo == TIPO_QUEUE.TARIFA_CALCULO_PROCESO || i.Tipo == TIPO_QUEUE.TARIFA_CALCULO_FINALIZADO)).CountAsync() > 0;
    }

    public async Task<DataBaseResponse> EliminaProcesoTarifas(int carteraId)
    {
        // Only TARIFA_LANZA_CALCULO jobs are removed; jobs of the other tarifa types stay. When
        // there are none, OK is returned and the notifications are left in place.
        var tareas = await _applicationDbContext.TB_Queue.Where(i => i.CarteraId == carteraId && i.Tipo == TIPO_QUEUE.TARIFA_LANZA_CALCULO).ToListAsync();
        if (tareas.Count == 0)
            return new DataBaseResponse { dataBaseState = DataBaseState.OK };

        foreach (var tarea in tareas)
        {
            // Setting the state only marks the row; nothing reaches the database until
            // SaveChangesAsync, so queue and notification deletions are sent in one save.
            _applicationDbContext.Entry(tarea).State = EntityState.Deleted;
        }

        var notificaiones = await _applicationDbContext.TB_Notificacion.Where(i => i.CarteraId == carteraId && (i.TipoNotificacion == TIPO_NOTIFICATION.TARIFAS_NOTIFICATION || i.TipoNotificacion == TIPO_NOTIFICATION.TARIFAS_FINALIZADO)).ToListAsync();

        foreach (var notificacion in notificaiones)
        {
            _applicationDbContext.Entry(notificacion).State = EntityState.Deleted;
        }

        // ERROR is returned only when the save reports zero affected rows; exceptions from the
        // save are not caught and reach the caller.
        if (await _applicationDbContext.SaveChangesAsync() > 0)
            return new DataBaseResponse { dataBaseState = DataBaseState.OK };


        return new DataBaseResponse { dataBaseState = DataBaseState.ERROR };
    }
    public async Task<bool> DeleteQueue(Guid queueId)
    {
        // CARTERA_MONITOREANDO jobs are never deleted through this overload; the call returns false
        // as if the id were not found.
        var queue = await _applicationDbContext.TB_Queue.FirstOrDefaultAsync(i=>i.QueueId.Equals(queueId) && i.Tipo != TIPO_QUEUE.CARTERA_MONITOREANDO);
        if (queue == null)
            return false;
        
        // The entity was loaded by this context and is therefore tracked, so marking it Deleted
        // and saving removes it by key.
        _applicationDbContext.Entry(queue).State = EntityState.Deleted;
        return await _applicationDbContext.SaveChangesAsync() > 0;
    }

    public async Task<bool> DeleteQueue(TB_Queue queue)
    {
        // The passed entity may be untracked; Entry attaches it, and the delete uses its key.
        _applicationDbContext.Entry(queue).State = EntityState.Deleted;
        return await _applicationDbContext.SaveChangesAsync() > 0;
    }
    public async Task<TB_Queue> GetQueue(Guid queueId)
    {
        // Unlike the delete by id, this has no type filter, so CARTERA_MONITOREANDO jobs can be
        // read here.
        return await _applicationDbContext.TB_Queue.FirstOrDefaultAsync(i => i.QueueId.Equals(queueId));
    }
    public async Task<bool> UpdateQueue(TB_Queue queue)
    {
        // Modified marks every property as changed, so all columns are written from the passed
        // object, not just the edited ones.
        _applicationDbContext.Entry(queue).State = EntityState.Modified;
        return await _applicationDbContext.SaveChangesAsync() > 0;
    }
    public async Task<TB_Queue> GetQueueUsuario(Guid appUserId)
    {
        // Returns any one queued job of the user other than CARTERA_MONITOREANDO, or
        // null; no order is set, so which one is not fixed.
        return await _applicationDbContext.TB_Queue.FirstOrDefaultAsync(i => i.AppUserId.Equals(appUserId) && i.Tipo != TIPO_QUEUE.CARTERA_MONITOREANDO);
    }
    public async Task<TB_Queue> GetQueueCartera(int carteraId)
    {
        // As with GetQueueUsuario, no order is set, so this returns any one non-monitoring job of
        // the cartera, or null.
        return await _applicationDbContext.TB_Queue.FirstOrDefaultAsync(i => i.CarteraId== carteraId && i.Tipo != TIPO_QUEUE.CARTERA_MONITOREANDO);
    }
    public async Task<bool> SetQueue(TB_Queue queue)
    {
        // Added makes the save insert the row; true means at least one row was written.
        _applicationDbContext.Entry(queue).State = EntityState.Added;
        return await _applicationDbContext.SaveChangesAsync() > 0;
    }
}
