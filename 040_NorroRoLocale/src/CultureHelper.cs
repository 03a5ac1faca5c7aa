// NorroRo.Locale: the project's missing culture helper, written from its callers in parts 019-025.
using System.Globalization;
using System.Resources;

namespace NorroRo.Locale
{
    /// <summary>
    /// Texts of the web platform in the current UI culture: Resources/Strings.resx (English) and
    /// Resources/Strings.es-MX.resx (Spanish). A key without a text is returned as it is.
    /// </summary>
    public static class CultureHelper
    {
        private static readonly ResourceManager Textos = new ResourceManager("NorroRo.Locale.Resources.Strings", typeof(CultureHelper).Assembly) { IgnoreCase = true };

        public static CultureInfo GetCurrentUICulture()
        {
            return CultureInfo.CurrentUICulture;
        }

        public static string GetCurrentUICultureName()
        {
            return CultureInfo.CurrentUICulture.Name;
        }

        public static string GetValue(string key)
        {
            if (string.IsNullOrEmpty(key)) return key;
            return Textos.GetString(key, CultureInfo.CurrentUICulture) ?? key;
        }
    }
}
