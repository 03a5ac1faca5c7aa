namespace NorroRo.Common
{
    using NorroRo.Locale;
    /// <summary>
    /// Format strings are built as "{n:C}" using the current culture's currency symbol.
    /// </summary>
    public class CurrencyHelper
    {
        /// <summary>
        /// Despite the parameter name, decimales picks the format argument index, not precision;
        /// any value but 0 makes string.Format throw FormatException.
        /// </summary>
        public static string FormatCurrency(object value_, TIPO_MONEDA moneda, int decimales = 0)
        {
            if (moneda == TIPO_MONEDA.DOLARES)
                return string.Format("{" + decimales.ToString() + ":C}", value_) + " " + CultureHelper.GetValue("USD");
            else
                return string.Format("{" + decimales.ToString() + ":C}", value_) + " " + CultureHelper.GetValue("MXN");
        }

        public static string FormatCurrency(object value_, int decimales = 0)
        {
            return string.Format("{" + decimales.ToString() + ":C}", value_);
        }
    }
}
