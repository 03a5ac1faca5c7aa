/*
 * Accepts an analytics register and reports success without reading or storing it: every call
 * returns true.
 */
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Database.Models;
using NorroRo.Input;
using NorroRo.Locale;
using System.Threading.Tasks;

namespace NorroRo.Core.Services
{
    public partial class AnalyticsService : BaseService
    {
        public async Task<bool> RegistrarAnalitica(AnalyticsRegister analyticsRegister)
        {

            return true;
        }
    }
}
