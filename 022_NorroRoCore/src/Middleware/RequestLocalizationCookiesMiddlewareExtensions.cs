using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Localization;
using Microsoft.Extensions.Options;

namespace NorroRo.Core.Middleware
{
    /// <summary>
    /// The middleware implements IMiddleware, so UseMiddleware resolves it from the DI container.
    /// It must also be registered there as a service.
    /// </summary>
    public static class RequestLocalizationCookiesMiddlewareExtensions
    {
        ///-------------------------------------------------------------------
        /// <resumen>
        /// Se agrega un middleware Localization.
        /// </resumen>
        ///<param name="app">El registro de middleware de la aplicación.</param>
        ///-------------------------------------------------------------------
        public static IApplicationBuilder UseRequestLocalizationCookies(this IApplicationBuilder app)
        {
            app.UseMiddleware<RequestLocalizationCookiesMiddleware>();
            return app;
        }
    }

    /// <summary>
    /// On every request, writes the culture resolved for that request back into the culture cookie
    /// and renews its expiry to one year from now.
    /// </summary>
    public class RequestLocalizationCookiesMiddleware : IMiddleware
    {
        ///-------------------------------------------------------------------
        /// <resumen>
        /// Obtiene Localization cookie.
        /// </resumen>
        ///-------------------------------------------------------------------
        public CookieRequestCultureProvider Provider { get; }

        ///-------------------------------------------------------------------
        /// <resumen>
        /// Creador.
        /// </resumen>
        ///<param name="requestLocalizationOptions">Middleware para agregar la localizaicón.</param>
        ///-------------------------------------------------------------------
        public RequestLocalizationCookiesMiddleware(IOptions<RequestLocalizationOptions> requestLocalizationOptions)
        {
            //Localization
            Provider = requestLocalizationOptions.Value.RequestCultureProviders
             .Where(x => x is CookieRequestCultureProvider)
             .Cast<CookieRequestCultureProvider>()
             .FirstOrDefault();
        }


        ///-------------------------------------------------------------------
        /// <resumen>
        /// Middleware personalizado que establece la propiedad solo HTTP 
        /// de la cultura, estando disponible para uso de cliente.
        /// </resumen>
        ///<param name="context">Informacion de la cultura de la petición.</param>
        ///<param name="next">Función principal del middleware.</param>
        ///-------------------------------------------------------------------        
        public async Task InvokeAsync(HttpContext context, RequestDelegate next)
        {
            // Without a cookie provider there is no cookie name to write, so the request just
            // passes through.
            if (Provider != null)
            {
                // The feature is set by the request localization middleware. It is null when that
                // middleware has not run earlier in the pipeline, and then no cookie is written.
                var feature = context.Features.Get<IRequestCultureFeature>();

                if (feature != null)
                {
                    // HttpOnly, Secure and Strict SameSite mean the cookie travels only over
                    // HTTPS, only to this site, and cannot be read from script.
                    context.Response.Cookies.Append(
                        Provider.CookieName,
                        CookieRequestCultureProvider.MakeCookieValue(feature.RequestCulture),
                        new CookieOptions
                        {
                            Expires = DateTimeOffset.UtcNow.AddYears(1),
                            HttpOnly = true,
                            SameSite = SameSiteMode.Strict,
                            Secure = true,
                        });
                }
            }

            await next(context);
        }
    }
}
