/*
 * Checks that texts from CultureHelper, a catalogue and an evaluation result follow
 * CultureInfo.CurrentUICulture. Each case sets the culture, and the finally block restores both
 * cultures so later tests keep theirs.
 */
using System.Globalization;
using NorroRo.Common;
using NorroRo.Locale;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// NorroRo.Locale answers in the current UI culture: Spanish for es-MX, English otherwise, as
    /// the catalogues (020) read it.
    /// </summary>
    public class CultureHelperTests
    {
        [Theory]
        [InlineData("es-MX", "Valor no asignado", "2.5 al millar")]
        [InlineData("en-US", "Value not assigned", "2.5 per mille")]
        public void TextsFollowTheUICulture(string cultura, string noAsignado, string cuota)
        {
            var antes = CultureInfo.CurrentUICulture;
            var antesC = CultureInfo.CurrentCulture;
            try
            {
                CultureInfo.CurrentUICulture = new CultureInfo(cultura);
                // CurrentCulture is pinned to invariant so number formatting can't vary, leaving
                // only the UI culture to pick the language.
                CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
                Assert.Equal(cultura, CultureHelper.GetCurrentUICultureName());
                Assert.Equal(noAsignado, new NorroRo.Common.Plus.Catalogos.TB_Cat_Piso().GetInfoValue(-99));
                // A premium of 2500 over an insurable value of 1,000,000 is 0.0025, which reads as
                // 2.5 per mille.
                Assert.Equal(cuota, new NorroRo.Common.Resultados.ResultadoEvaluacion { Prima_Total = 2500, ValorAsegurable = 1_000_000 }.CuotaTecnicaTotal);
                // A key with no text comes back unchanged.
                Assert.Equal("No_Existe", CultureHelper.GetValue("No_Existe"));
            }
            finally
            {
                CultureInfo.CurrentUICulture = antes;
                CultureInfo.CurrentCulture = antesC;
            }
        }
    }
}
