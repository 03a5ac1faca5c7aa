/*
 * Normalizes state names taken from map data and turns amounts into Spanish-style text for the
 * report. Corrige_Estado maps several spellings of some states to one display name. FormatNumber
 * splits a number into millions, thousands and a two-decimal remainder, then appends a localized
 * currency word.
 */
using System;
using System.Linq;
using GeoAPI.Geometries;
using DotSpatial.Data;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using NorroRo.Common;
using NorroRo.Locale;
namespace NorroRo.PDF.Reporte
{
    public class DataBuild
    {
        /// <summary>
        /// The checks run top to bottom and return on the first substring match, so an input
        /// containing any listed fragment anywhere gets the canonical name. Unmatched input comes
        /// back unchanged, and a null Estado throws at the first Contains call.
        /// </summary>
        public static string Corrige_Estado(string Estado)
        {
            if (Estado.Contains("Distrito Federal")) return "CDMX";
            else if (Estado.Contains("M?xico") || Estado.Contains("MÃ©xico") || Estado.Contains("MÃƒÂ©xico")) return "México";
            else if (Estado.Contains("Michoac?n") || Estado.Contains("MichoacÃ¡n") || Estado.Contains("MichoacÃƒÂ¡n")) return "Michoacán";
            else if (Estado.Contains("Quer?taro") || Estado.Contains("QuerÃ©taro") || Estado.Contains("QuerÃƒÂ©taro")) return "Querétaro";
            else if (Estado.Contains("Potos?") || Estado.Contains("PotosÃ\xAD")|| Estado.Contains("PotosÃ\xAD-") || Estado.Contains("PotosÃƒÂ\xAD")) return "San Luis Potosí";
            else if (Estado.Contains("Le?n") || Estado.Contains("LeÃ³n") || Estado.Contains("LeÃƒÂ³n")) return "Nuevo León";
            else if (Estado.Contains("Yucat?n") || Estado.Contains("YucatÃ¡n") || Estado.Contains("YucatÃƒÂ¡n")) return "Yucatán";
            else return Estado;
        }

        /// <summary>
        /// Example: 2,345,678.9 in pesos gives 2 millones, then 345 mil, then the remainder 678.9
        /// shown as 678.90, followed by the lowercased Pesos resource.
        /// </summary>
        public static string FormatNumber(double number, TIPO_MONEDA moneda = TIPO_MONEDA.PESOS)
        {
            string output = "";
            Int64 millones = 0;
            if (number >= 1000000)
            {
                // The cast applies before the division, so this is integer division: 2,345,678.9
                // gives 2.
                millones = (Int64)number / 1000000;
                if (millones == 1)
                    output = millones.ToString() + " millón ";
                else
                {
                    if (millones < 1000)
                        output = millones.ToString() + " millones ";
                    else
                        output = millones.ToString("N0") + " millones ";
                }
            }
            Int64 miles = 0;
            if (millones > 0)
            {
                miles = (Int64)number - (millones * 1000000);
            }

            if (miles > 0)
            {
                miles = miles / 1000;
                // Below a millions part, thousands are zero-padded to three digits, so 1,005,003
                // reads 1 millón 005 mil.
                string str_miles = millones > 0 ? miles.ToString().PadLeft(3, '0') : miles.ToString();
                output = output + str_miles + " mil ";
            }

            if (number < 1000000 && number >= 1000)
            {
                miles = (Int64)number / 1000;
                string str_miles = (millones > 0 || miles > 10000) ? miles.ToString().PadLeft(3, '0') : miles.ToString();
                output = output + str_miles + " mil ";
            }

            // The remainder below 1000 keeps two decimals. When thousands are shown it is padded
            // to six characters, so 3 becomes 003.00. N2 uses the current culture's separators.
            if (number >= 1000)
                output += (Math.Round(number % 1000, 2).ToString("N2").PadLeft(6, '0'));
            else
                output += (Math.Round(number % 1000, 2).ToString("N2"));

            if (moneda == TIPO_MONEDA.PESOS)
            {
                output += string.Format(" {0}", CultureHelper.GetValue("Pesos").ToLower());
            }

            else
            {
                output += string.Format(" {0}", CultureHelper.GetValue("Dolares").ToLower());
            }

            return output;
        }

    }
}
