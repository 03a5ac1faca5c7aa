/*
 * Looks up one postal-code row by its numeric code, using the database context inherited from
 * BaseService, and wraps the result in a DataBaseResponse.
 */
using WELTEZO.WebAuth;
using WELTEZO.WebAuth.Models;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;

namespace NorroRo.Core.Services
{
    public class CodigoPostalService: BaseService
    {

        private readonly ILogger<BaseService> _logger;
        public CodigoPostalService(ILogger<BaseService> logger, ApplicationDbContext applicationDbContext
            ) : base(applicationDbContext)
        {
            _logger = logger;
        }

        public async Task<DataBaseResponse> GetCoordinates(int CP)
        {
            // The query has no ordering, so if several rows share the same CP, which one comes
            // back is not fixed.
            var codigoPostal = await _applicationDbContext.TB_CodigoPostal.FirstOrDefaultAsync(i => i.CP == CP);
            if (codigoPostal != null)
            {
                // RawData carries the whole entity row, so a call like GetCoordinates(28001) that
                // finds a match returns OK with that row.
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.OK,
                    RawData = codigoPostal
                };
            }
            // Callers get NOT_EXIST with no RawData when the code is unknown.
            return new DataBaseResponse(DataBaseState.NOT_EXIST);
        }
    }
}
