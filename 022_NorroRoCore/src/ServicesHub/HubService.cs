/*
 * Holds one task id fixed at construction and forwards each message to that task's SignalR group
 * through NotificationHub's static helper, so code outside the hub can report progress without
 * passing the id again.
 */
using Microsoft.AspNetCore.Http.Connections;
using Microsoft.AspNetCore.SignalR;
using NorroRo.Common;

namespace NorroRo.Core.ServicesHub
{
    public class HubService : IHubService
    {
        private readonly ILogger _logger;
        private readonly IHubContext<NotificationHub> _hubContext;
        private readonly string TaskId;

        public HubService(ILogger _logger, IHubContext<NotificationHub> _hubContext, string TaskId)
        {
            this._logger = _logger;
            this._hubContext = _hubContext;
            this.TaskId = TaskId;
        }

        public void SendNotification(string message)
        {
            NotificationHub.ReportAnalysisFileProgress(_hubContext, message, TaskId);
        }
    }
}
