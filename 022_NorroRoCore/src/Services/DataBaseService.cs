/*
 * Defines a service whose only member hands its ApplicationDbContext to BaseService.
 */
using NorroRo.Database.Models;


namespace NorroRo.Core.Services
{
    public class DataBaseService : BaseService
    {
        public DataBaseService(ApplicationDbContext applicationDbContext) : base(applicationDbContext) { }
    }
}
