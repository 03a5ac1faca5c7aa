/*
 * Stores and looks up location records through the shared database context. One method inserts a
 * location and reports whether anything was saved. The other finds an existing location by its
 * query address, ignoring case and surrounding whitespace.
 */
using Microsoft.EntityFrameworkCore;
using NorroRo.Database.Models.Entity;
using NorroRo.Database.Models;
using Microsoft.Extensions.Logging;

namespace NorroRo.Core.Services
{
    public class LocalizacionService : BaseService
    {
        private readonly ILogger<BaseService> _logger;
        private readonly ConfigurationService _configuracionService;
        public LocalizacionService(ILogger<BaseService> logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            _logger = logger;
            _configuracionService = new ConfigurationService(_logger, applicationDbContext);
        }
        public async Task<bool> AgregaLocalizacion(TB_Localizacion localizacion)
        {
            _applicationDbContext.Entry(localizacion).State = EntityState.Added;
            // SaveChangesAsync returns the number of rows written, so true means the new location
            // was stored.
            return await _applicationDbContext.SaveChangesAsync() > 0;
        }

        public async Task<TB_Localizacion?> ExisteLocalizacion(string direccion) {
            // Both sides are lowercased and trimmed, so " Calle 5 " matches a stored "calle 5";
            // null when no row matches.
            return await _applicationDbContext.TB_Localizacion.FirstOrDefaultAsync(i => (i.DireccionQuery.ToLower().Trim() == direccion.ToLower().Trim()));
        }
       
    }
}
