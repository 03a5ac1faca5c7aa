/*
 * Converts and formats amounts between pesos and dollars using one exchange rate, where dollars =
 * value / rate and value = dollars × rate. Each constructor sets either the rate or a TIPO_MONEDA
 * pair, and fields left unset keep their defaults. The formatting helpers treat a rate of 0 as "do
 * not convert". GetCurrency(string) and GetValue parse text, choose a branch by comparing the two
 * currencies, then call the conversion helpers. All text uses the current culture's currency
 * format "{0:C}".
 */
namespace NorroRo.Common
{
    public class CurrencyFormat
    {
        double Valor_tipo_cambio { get; set; }
        bool Cotizacion_Dolares { get; set; }
        TIPO_MONEDA MonedaOriginal { get; set; }
        TIPO_MONEDA MonedaCambio { get; set; }

        public CurrencyFormat(double valor_tipo_cambio, TIPO_MONEDA MonedaOriginal, TIPO_MONEDA MonedaCambio)
        {
            this.Valor_tipo_cambio = valor_tipo_cambio;
            this.MonedaOriginal = MonedaOriginal;
            this.MonedaCambio = MonedaCambio;
        }
        public CurrencyFormat(double valor_tipo_cambio, bool Cotizacion_Dolares = false)
        {
            this.Valor_tipo_cambio = valor_tipo_cambio;
            this.Cotizacion_Dolares = Cotizacion_Dolares;
        }

        /// <summary>
        /// Sets the rate to 0, so the formatting helpers print amounts unconverted.
        /// </summary>
        public CurrencyFormat(bool Cotizacion_Dolares = false)
        {
            this.Valor_tipo_cambio = 0;
            this.Cotizacion_Dolares = Cotizacion_Dolares;
        }

        public CurrencyFormat(TIPO_MONEDA MonedaOriginal)
        {
            this.Valor_tipo_cambio = 0;
            this.MonedaOriginal = MonedaOriginal;
        }


        /// <summary>
        /// Example: with rate 20, 1000 becomes 50.
        /// </summary>
        public double ValueToDollar(double value)
        {
            return value / Valor_tipo_cambio;
        }

        /// <summary>
        /// Example: with rate 20, 50 becomes 1000.
        /// </summary>
        public double DollarToValue(double dollar)
        {
            return Valor_tipo_cambio * dollar;
        }


        /// <summary>
        /// With a rate of 0 the amount is formatted as given but still labelled USD. For example,
        /// rate 20 and 1000 give "$50.00 USD" under en-US.
        /// </summary>
        public string ValueToDollarCurrency(double value)
        {
            if (Valor_tipo_cambio != 0)
                return string.Format("{0:C}", ValueToDollar(value)) + " USD";
            else
                return string.Format("{0:C}", value) + " USD";
        }

        public string DollarToValueCurrency(double dollar)
        {
            if (Valor_tipo_cambio != 0)
                return string.Format("{0:C}", DollarToValue(dollar));
            else
                return string.Format("{0:C}", dollar);
        }

        /// <summary>
        /// No conversion happens here: a nonzero rate only appends the " USD" suffix.
        /// </summary>
        public string GetCurrency(double value)
        {
            if (Valor_tipo_cambio != 0)
                return string.Format("{0:C}", value) + " USD";
            else
                return string.Format("{0:C}", value);
        }


        /// <summary>
        /// Text that fails to parse becomes 0. A NONE target lets the original currency decide the
        /// USD suffix, and equal currencies format the value as given. Otherwise, when convert is
        /// true, a DOLARES target divides by the rate and a PESOS target multiplies; any other
        /// target gives "-". Example: PESOS to DOLARES at rate 20 turns "1000" into 50 with a USD
        /// suffix.
        /// </summary>
        public string GetCurrency(string value, bool convert = true)
        {
            double valueDouble = 0;
            double.TryParse(value, out valueDouble);

            if (MonedaCambio != TIPO_MONEDA.NONE)
            {
                if (MonedaOriginal == MonedaCambio) 
                {
                    #region formato de moneda solicitado
                    if (MonedaOriginal == TIPO_MONEDA.DOLARES )
                        return string.Format("{0:C}", valueDouble) + " USD";
                    else
                        return string.Format("{0:C}", valueDouble);
                    #endregion
                }
                else
                {

                    if (MonedaCambio == TIPO_MONEDA.DOLARES)
                    {
                        if (convert)
                            return ValueToDollarCurrency(valueDouble);
                        else
                            return string.Format("{0:C}", valueDouble) + " USD";
                    }
                    else if (MonedaCambio == TIPO_MONEDA.PESOS)
                    {
                        if (convert)
                            return DollarToValueCurrency(valueDouble);
                        else
                            return string.Format("{0:C}", valueDouble);
                    }
                    else
                        return "-";
                }
            }
            else
            {
                if (MonedaOriginal == TIPO_MONEDA.DOLARES)
                    return string.Format("{0:C}", valueDouble) + " USD";
                else
                    return string.Format("{0:C}", valueDouble);
            }

        }

        /// <summary>
        /// This is the numeric form of GetCurrency(string), but without the NONE check. Equal
        /// currencies return the parsed number, and DOLARES or PESOS targets convert when convert
        /// is true. Any other target, or any exception, returns 0.
        /// </summary>
        public double GetValue(string value, bool convert = true)
        {
            try
            {

                double valueDouble = 0;
                double.TryParse(value, out valueDouble);

                if (MonedaOriginal == MonedaCambio)
                    return valueDouble;
                else
                {
                    if (MonedaCambio == TIPO_MONEDA.DOLARES)
                    {
                        if (convert)
                            return ValueToDollar(valueDouble);
                        return valueDouble;
                    }
                    else if (MonedaCambio == TIPO_MONEDA.PESOS)
                    {
                        if (convert)
                            return DollarToValue(valueDouble);
                        return valueDouble;
                    }
                    else
                        return 0;
                }

            }
            catch
            {
                return 0;
            }

        }
    }
}
