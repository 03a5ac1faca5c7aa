namespace NorroRo.Common
{
    using NorroRo.Locale;
    /// <summary>
    /// Format strings are built as "{0:Cn}" using the current culture's currency symbol.
    /// </summary>
    public class CurrencyHelper
    {
        /// <summary>
        /// decimales sets the number of decimal places;
        /// 0 keeps the current culture's default precision.
        /// </summary>
        public static string FormatCurrency(object value_, TIPO_MONEDA moneda, int decimales = 0)
        {
            if (moneda == TIPO_MONEDA.DOLARES)
                return string.Format("{0:C" + (decimales > 0 ? decimales.ToString() : "") + "}", value_) + " " + CultureHelper.GetValue("USD");
            else
                return string.Format("{0:C" + (decimales > 0 ? decimales.ToString() : "") + "}", value_) + " " + CultureHelper.GetValue("MXN");
        }

        public static string FormatCurrency(object value_, int decimales = 0)
        {
            return string.Format("{0:C" + (decimales > 0 ? decimales.ToString() : "") + "}", value_);
        }
    }
}
