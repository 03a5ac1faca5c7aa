using Microsoft.AspNetCore.Http;
using System.Threading.Tasks;

namespace NorroRo.Core.Middleware
{
    public class NoCacheMiddleware
    {
        private readonly RequestDelegate m_next;

        public NoCacheMiddleware(RequestDelegate next)
        {
            this.m_next = next;
        }

        public async Task Invoke(HttpContext httpContext)
        {
            // The callback is registered before the rest of the pipeline runs and fires just
            // before headers are sent, while they can still be changed. Append adds values rather
            // than replacing ones already set.
            httpContext.Response.OnStarting((state) =>
            {
                httpContext.Response.Headers.Append("Cache-Control", "no-cache, no-store, must-revalidate");
                httpContext.Response.Headers.Append("Pragma", "no-cache");
                httpContext.Response.Headers.Append("Expires", "0");
                return Task.FromResult(0);
            }, null);

            await m_next.Invoke(httpContext);
        }
    }
}
