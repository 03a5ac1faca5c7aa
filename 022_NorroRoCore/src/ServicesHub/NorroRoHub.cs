/*
 * Base SignalR hub that receives the application database context by constructor injection and
 * exposes it to derived hubs.
 */
using Microsoft.AspNetCore.SignalR;
using NorroRo.Database.Models;

namespace NorroRo.Core.ServicesHub
{
    public class NorroRoHub : Hub
    {
        protected readonly ApplicationDbContext _applicationDbContext;
        public NorroRoHub(ApplicationDbContext _applicationDbContext)
        {
            this._applicationDbContext = _applicationDbContext;
        }
    }
}
