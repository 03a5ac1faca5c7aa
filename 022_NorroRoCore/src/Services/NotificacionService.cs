using NorroRo.Common;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using NorroRo.PDF.Helpers;
using Microsoft.Extensions.Logging;
using Microsoft.EntityFrameworkCore;

namespace NorroRo.Core.Services
{
    public class NotificacionService : BaseService
    {
        private readonly ILogger logger;

        public NotificacionService(ILogger logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            this.logger = logger;
        }

        public async Task<DataBaseResponse> GetNotificacions()
        {
            var respuesta = new DataBaseResponse(DataBaseState.OK);
            // Loads the whole table into memory with no filter or paging.
            respuesta.RawData = await _applicationDbContext.TB_Notificacion.ToListAsync();
            return respuesta;
        }

        public async Task<DataBaseResponse> GetNotificacions(int CarteraId)
        {
            var respuesta = new DataBaseResponse(DataBaseState.OK);
            respuesta.RawData = await _applicationDbContext.TB_Notificacion.Where(i => i.CarteraId == CarteraId).ToListAsync();
            return respuesta;
        }

        public async Task<DataBaseResponse> SetNotificacion(TB_Notificacion notificacion)
        {
            // Replaces every notification for this portfolio and item: matches on both CarteraId
            // and IdReferencia, so rows for the same item in other portfolios stay.
            List<TB_Notificacion> notificacions = await _applicationDbContext.TB_Notificacion.Where(i => i.CarteraId == notificacion.CarteraId && i.IdReferencia == notificacion.IdReferencia).ToListAsync();
            foreach (var item in notificacions)
            {
                _applicationDbContext.Entry(item).State = EntityState.Deleted;
            }
            // The deletions are saved before the insert in a separate SaveChangesAsync, so a
            // failed insert still leaves the old rows removed.
            await _applicationDbContext.SaveChangesAsync();
            _applicationDbContext.TB_Notificacion.Add(notificacion);
            // Only this second save decides the result, so success means the new row was written,
            // whether or not anything was deleted first.
            return (await _applicationDbContext.SaveChangesAsync() > 0) ? new DataBaseResponse(DataBaseState.OK) : new DataBaseResponse(DataBaseState.ERROR);
        }

        public async Task<DataBaseResponse> GetNotificacion(Guid notificacionId)
        {
            var notificacion = await _applicationDbContext.TB_Notificacion.FirstOrDefaultAsync(i => i.NotificacionId.Equals(notificacionId));
            // A missing id gives Error with no RawData, so callers cannot tell "not found" from
            // other failures.
            return notificacion != null ? new DataBaseResponse(DataBaseState.OK) { RawData = notificacion } : new DataBaseResponse(DataBaseState.ERROR);
        }

        public async Task<DataBaseResponse> DeleteNotificacion(Guid notificacionId)
        {
            var notificacion = await _applicationDbContext.TB_Notificacion.FirstOrDefaultAsync(i => i.NotificacionId.Equals(notificacionId));
            if (notificacion == null)
                return new DataBaseResponse(DataBaseState.ERROR);
            _applicationDbContext.Entry(notificacion).State = EntityState.Deleted;
            return (await _applicationDbContext.SaveChangesAsync() > 0) ? new DataBaseResponse(DataBaseState.OK) : new DataBaseResponse(DataBaseState.ERROR);
        }

        /// <summary>
        /// Despite the name, this filters only on IdReferencia, so it removes that item's
        /// notifications across every portfolio.
        /// </summary>
        public async Task<DataBaseResponse> DeleteNotificacionCartera(int idReferencia)
        {
            var notificaciones = await _applicationDbContext.TB_Notificacion.Where(i => i.IdReferencia==idReferencia).ToListAsync();
            foreach (var notificacion in notificaciones)
            {
                _applicationDbContext.Entry(notificacion).State = EntityState.Deleted;
            }
            // An empty match saves nothing and returns 0, so "nothing to delete" reports Error
            // just like a failed save.
            return (await _applicationDbContext.SaveChangesAsync() > 0) ? new DataBaseResponse(DataBaseState.OK) : new DataBaseResponse(DataBaseState.ERROR);
        }

        public async Task<DataBaseResponse> DeleteAllNotificacionCartera(int carteraId)
        {
            var notificaciones = await _applicationDbContext.TB_Notificacion.Where(i => i.CarteraId == carteraId).ToListAsync();
            foreach (var notificacion in notificaciones)
            {
                _applicationDbContext.Entry(notificacion).State = EntityState.Deleted;
            }
            // As above, a portfolio with no notifications reports Error.
            return (await _applicationDbContext.SaveChangesAsync() > 0) ? new DataBaseResponse(DataBaseState.OK) : new DataBaseResponse(DataBaseState.ERROR);
        }
    }
}
