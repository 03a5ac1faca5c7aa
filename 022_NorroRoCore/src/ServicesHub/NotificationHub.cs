/*
 * Provides hub methods for the signed-in user's portfolio notifications and for joining or leaving
 * per-task groups. The static helpers push progress messages to one task's group through an
 * IHubContext, so services can report progress from outside a hub call.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.SignalR;
using Microsoft.EntityFrameworkCore;
using NorroRo.Common;
using NorroRo.Common.ViewsModels;
using NorroRo.Core.Services;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using System.Text.Json;

namespace NorroRo.Core.ServicesHub
{
    /// <summary>
    ///  Declara las políticas correspondientes para el control de acceso
    /// </summary>
    [Authorize(Policy = "NORRORO_USER")]
    public class NotificationHub : NorroRoHub
    {
        private readonly NotificacionService _notificacionService;
        private readonly ILogger<BaseService> logger;
        public NotificationHub(ILogger<BaseService> logger, ApplicationDbContext _applicationDbContext) : base(_applicationDbContext)
        {
            this._notificacionService = new NotificacionService(logger, _applicationDbContext);
            this.logger = logger;
        }

        /// <summary>
        /// The caller always gets a "NotificationMonitor" reply. It is an empty JSON list when the
        /// id is not numeric, the portfolio belongs to another user, or the lookup does not return
        /// OK.
        /// </summary>
        public async Task CheckNotification(string carteraId)
        {
            List<NotificationModel> notifications = new List<NotificationModel>();
            int CarteraId;
            Guid.TryParse(Context.UserIdentifier, out Guid usuario);
            // Ownership is checked by matching both the portfolio id and the caller's user
            // identifier parsed as a Guid.
            if (int.TryParse(carteraId, out CarteraId) && await _applicationDbContext.TB_Cartera.AnyAsync(i => i.CarteraId == CarteraId && i.AppUserId == usuario))
            {
                var response = await _notificacionService.GetNotificacions(CarteraId);
                if (response.dataBaseState == NorroRo.Common.DataBaseState.OK)
                {
                    // RawData must be a List<TB_Notificacion>; any other type makes the as-cast
                    // yield null and the Select below throw.
                    var notificacions = response.RawData as List<TB_Notificacion>;
                    notifications = notificacions.Select(i => new NotificationModel()
                    {
                        IdReferencia = i.IdReferencia,
                        CarteraId = i.CarteraId,
                        Mensaje = i.Mensaje,
                        NotificationId = i.NotificacionId,
                        Tipo = i.TipoNotificacion
                    }).ToList();
                }
            }
            var responseJson = SerializeNotification(notifications);
            await Clients.Caller.SendAsync("NotificationMonitor", responseJson);
        }

        public async Task AddTask(string guidTask)
        {
            // The group name is the task id, so only connections that joined receive the
            // ProgressTask messages for it.
            await Groups.AddToGroupAsync(Context.ConnectionId, guidTask);
        }

        public async Task TaskRemoveTask(string guidTask)
        {
            await Groups.RemoveFromGroupAsync(Context.ConnectionId, guidTask);
        }

        /// <summary>
        /// SendAsync is not awaited, so the method returns before delivery completes; the payload
        /// carries the message and the task id.
        /// </summary>
        public static void ReportAnalysisFileProgress(IHubContext<NotificationHub> hubContext, string message, string guidTask)
        {
            var progress = new { message, guidTask };
            hubContext.Clients.Group(guidTask).SendAsync("ProgressTask", progress);
        }

        /// <summary>
        /// Sends the same event name and payload shape as ReportAnalysisFileProgress.
        /// </summary>
        public static void ReportAnalysisCopyProgress(IHubContext<NotificationHub> hubContext, string message, string guidTask)
        {
            var progress = new { message, guidTask };
            hubContext.Clients.Group(guidTask).SendAsync("ProgressTask", progress);
        }

        private string SerializeNotification(List<NotificationModel> notificacions)
        {
            // Serialized to an indented JSON string, so the client receives text it must parse.
            JsonSerializerOptions options = new JsonSerializerOptions { WriteIndented = true };
            return JsonSerializer.Serialize(notificacions, options);
        }
    }
}
