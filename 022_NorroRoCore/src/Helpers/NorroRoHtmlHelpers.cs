/*
 * Extension methods for Razor views that turn model metadata, ModelState errors and two enums into
 * localized text or HTML. Every displayed key is looked up through CultureHelper.GetValue.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using Microsoft.AspNetCore.Html;
using Microsoft.AspNetCore.Mvc.ModelBinding;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using NorroRo.Common;
using NorroRo.Locale;

namespace NorroRo.Core.Helpers
{
    public static class NorroRoHtmlHelpers
    {
        public static IHtmlContent DescriptionFor<TModel, TValue>(this IHtmlHelper<TModel> self, Expression<Func<TModel, TValue>> expression)
        {
            // The provider is resolved from the request's services and cast to the concrete
            // ModelExpressionProvider, so the cast throws if a different implementation is
            // registered.
            var _modelExpressionProvider = (ModelExpressionProvider)self.ViewContext.HttpContext.RequestServices.GetService(typeof(IModelExpressionProvider));
            ModelExpression modelExpression = _modelExpressionProvider.CreateModelExpression<TModel, TValue>(self.ViewData, expression);
            // With no Description nothing is rendered, and the display name is not looked up at
            // all.
            if (string.IsNullOrEmpty(modelExpression.Metadata.Description))
            {
                return new HtmlString("");
            }
            else
            {
                // Builds a div.description_info holding a div.title with the localized display
                // name and an info element with the localized description. Both are added through
                // AppendHtml, so their text is inserted without HTML encoding.
                TagBuilder title = new TagBuilder("div");
                title.MergeAttribute("class", "title");
                title.InnerHtml.AppendHtml(CultureHelper.GetValue(modelExpression.Metadata.DisplayName));

                TagBuilder info = new TagBuilder("info");
                info.MergeAttribute("class", "info");
                info.InnerHtml.AppendHtml(CultureHelper.GetValue(modelExpression.Metadata.Description));


                TagBuilder div = new TagBuilder("div");
                div.MergeAttribute("class", "description_info");
                div.InnerHtml.AppendHtml(title);
                div.InnerHtml.AppendHtml(info);
                return div;
            }
        }

        /// <summary>
        /// LanguageString is an alias for Lang, and both only return the CultureHelper value for
        /// the key.
        /// </summary>
        public static string LanguageString(this IHtmlHelper helper, string key)
        {
            return Lang(helper, key);
        }

        public static string Lang(this IHtmlHelper helper, string key)
        {
            return CultureHelper.GetValue(key);
        }

        public static IHtmlContent ModelStateErrors(this IHtmlHelper helper, ViewContext viewContext)
        {
            // Returns null when ModelState has no errors, so the view renders nothing. Each entry
            // with errors becomes a b element with its messages joined by ";" and encoded by
            // Append. A br follows each such entry whenever the total error count exceeds one,
            // including after the last entry. Example: one field with two errors gives ErrorCount
            // 2 and <b>A;B</b><br/>.
            if (viewContext.ViewData.ModelState.ErrorCount > 0)
            {
                var div = new TagBuilder("div");
                div.MergeAttribute("class", "alert alert-danger");

                foreach (var modelStateEntry in viewContext.ViewData.ModelState)
                {
                    if (modelStateEntry.Value.Errors.Any())
                    {
                        string list_errors = "";
                        if (string.IsNullOrEmpty(list_errors))
                            list_errors = string.Join(";", modelStateEntry.Value.Errors.Select(x => x.ErrorMessage));
                        else
                            list_errors += " | " + string.Join(";", modelStateEntry.Value.Errors.Select(x => x.ErrorMessage));


                        var bold = new TagBuilder("b");
                        bold.InnerHtml.Append(list_errors);
                        div.InnerHtml.AppendHtml(bold);
                        if (viewContext.ViewData.ModelState.ErrorCount > 1)
                            div.InnerHtml.AppendHtml("<br/>");
                    }
                }

                return div;
            }

            return null;
        }

        /// <summary>
        /// Each listed policy type maps to its resource key, and any other value yields an empty
        /// string without a lookup.
        /// </summary>
        public static string TipoPoliza(this IHtmlHelper helper, TIPO_POLIZA tipo)
        {
            switch (tipo)
            {
                case TIPO_POLIZA.AGRUPADA:
                    return CultureHelper.GetValue("Agrupada");
                case TIPO_POLIZA.SEMIAGRUPADA:
                    return CultureHelper.GetValue("Semi_Agrupada");
                case TIPO_POLIZA.INDEPENDIENTE:
                    return CultureHelper.GetValue("Individual");
                default:
                    return "";
            }
        }

        /// <summary>
        /// Same mapping for RAMO: the three listed values are localized, and anything else returns
        /// an empty string.
        /// </summary>
        public static string Ramo(this IHtmlHelper helper, RAMO tipo)
        {
            switch (tipo)
            {
                case RAMO.SISMO:
                    return CultureHelper.GetValue("Sismo");
                case RAMO.HIDRO:
                    return CultureHelper.GetValue("Hidro");
                case RAMO.AMBOS:
                    return CultureHelper.GetValue("Ambos");
                default:
                    return "";
            }
        }
    }
}
