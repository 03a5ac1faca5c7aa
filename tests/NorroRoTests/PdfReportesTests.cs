/*
 * Renders evaluation PDFs for both versions, PDF_Plus and PDF_Regulatorio, through the Reporte
 * helper, then reads their text back with PdfPig. Reporte switches to es-MX, sets a pesos currency
 * format, passes the custom-period results and the evaluation model to PDF_ReporteEvaluacion, and
 * returns the bytes of PDF(). The first test checks that each peril gets its own page holding its
 * own figures. The second checks that blank retained and ground-up strings for the flood custom
 * period still let the report render its total.
 */
using System.Globalization;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.Resultados;
using NorroRo.Common.ViewsModels;
using NorroRo.PDF;
using NorroRo.PDF.Actualizado;
using NorroRo.PDF.Regulatorio;
using UglyToad.PdfPig;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// The evaluation PDFs (025) as the report service makes them: SetCurrencyFormat,
    /// PDF_ReporteEvaluacion on a results model, PDF(); read back with PdfPig.
    /// </summary>
    public class PdfReportesTests
    {
        /// <summary>
        /// Each theory runs once per version string; Reporte sends any value other than "Plus" to
        /// PDF_Regulatorio.
        /// </summary>
        [Theory]
        [InlineData("Plus")]
        [InlineData("Regulatorio")]
        public void EvaluationReportHoldsTheModelsFiguresOnePagePerPeril(string version)
        {
            // The custom earthquake period is 300 years with a total of 777000. The assertions
            // expect both on the earthquake page and the total absent from the flood page.
            byte[] bytes = Reporte(version,
                new ResultadosGenerales { Pml_P = "300", Pml_T = "777000", Pml_R = "555000", Pml_G = "800000" },
                new ResultadosViewModel
                {
                    Ramo = RAMO.AMBOS,
                    Identificador = "COT-2024-17",
                    Moneda = TIPO_MONEDA.PESOS,
                    TipoCartera = TIPO_CARTERA.REGULATORIA,
                    ResumenResultados = new SimpleResultadosViewModel
                    {
                        SISMO = new ResultadoModel { ValorAsegurable = 12_345_678, PMLTotal = 432_100, CTT = "1.25 al millar" },
                        HIDRO = new ResultadoModel { ValorAsegurable = 8_765_432, PMLTotal = 98_700, CTT = "0.75 al millar" },
                    },
                    PeriodosSismo = new List<Periodo> { new(1, 100) { Total = 250_000 }, new(2, 500) { Total = 610_000 } },
                    PeriodosHidro = new List<Periodo> { new(1, 100) { Total = 45_000 } },
                    TecnicosSismo = new List<ItemTecnico>(),
                    TecnicosHidro = new List<ItemTecnico>(),
                });

            using var documento = PdfDocument.Open(bytes);
            // The title page, then one page for each peril.
            Assert.Equal(3, documento.NumberOfPages);
            // PdfPig numbers pages from 1, so pages 2 and 3 are the earthquake and flood pages
            // after the title page, in that order.
            string sismo = documento.GetPage(2).Text, hidro = documento.GetPage(3).Text;
            Assert.Contains("COT-2024-17", documento.GetPage(1).Text);
            // Under es-MX, 12_345_678 prints as "$12,345,678.00" and 432_100 as "$432,100.00".
            Assert.Contains("$12,345,678.00", sismo);
            Assert.Contains("$432,100.00", sismo);
            // The custom return period (300 years) among the earthquake PMLs.
            Assert.Contains("300", sismo);
            Assert.Contains("$777,000.00", sismo);
            // 610000 is the total of the second earthquake return period in PeriodosSismo.
            Assert.Contains("$610,000.00", sismo);
            Assert.Contains("$8,765,432.00", hidro);
            // The custom earthquake PML must not leak onto the flood page.
            Assert.DoesNotContain("$777,000.00", hidro);
        }

        [Theory]
        [InlineData("Plus")]
        [InlineData("Regulatorio")]
        public void FloodReportTakesABlankCustomPeriodAmountAsZero(string version)
        {
            // This test uses the 2-suffixed fields for a flood-only model, with Pml_R2 and Pml_G2
            // left as empty strings.
            byte[] bytes = Reporte(version,
                new ResultadosGenerales { Pml_P2 = "300", Pml_T2 = "54000", Pml_R2 = "", Pml_G2 = "" },
                new ResultadosViewModel
                {
                    Ramo = RAMO.HIDRO,
                    Identificador = "COT-2024-18",
                    Moneda = TIPO_MONEDA.PESOS,
                    TipoCartera = TIPO_CARTERA.REGULATORIA,
                    ResumenResultados = new SimpleResultadosViewModel { HIDRO = new ResultadoModel { ValorAsegurable = 8_765_432, PMLTotal = 98_700, CTT = "0.75 al millar" } },
                    PeriodosHidro = new List<Periodo> { new(1, 100) { Total = 45_000 } },
                    TecnicosHidro = new List<ItemTecnico>(),
                });

            using var documento = PdfDocument.Open(bytes);
            // All pages are joined, so the test does not depend on which page holds the figures.
            string texto = string.Concat(documento.GetPages().Select(p => p.Text));
            Assert.Contains("$8,765,432.00", texto);
            // 54000 comes from Pml_T2 and prints as "$54,000.00".
            Assert.Contains("$54,000.00", texto);
        }

        /// <summary>The report of one version (Plus or Regulatorio) in pesos, made under es-MX.</summary>
        private static byte[] Reporte(string version, ResultadosGenerales resultados, ResultadosViewModel evaluacion)
        {
            var antes = (CultureInfo.CurrentCulture, CultureInfo.CurrentUICulture);
            CultureInfo.CurrentCulture = CultureInfo.CurrentUICulture = new CultureInfo("es-MX");
            try
            {
                // The version string chooses the implementation; both are used through the same
                // interface.
                IRCloud_PDF pdf = version == "Plus" ? new PDF_Plus(NullLogger.Instance) : new PDF_Regulatorio(NullLogger.Instance);
                // The currency format is set before the report is built, as the report service
                // does.
                pdf.SetCurrencyFormat(new CurrencyFormat(TIPO_MONEDA.PESOS));
                pdf.PDF_ReporteEvaluacion(resultados, evaluacion);
                // PDF() runs inside the try block, so rendering still happens under es-MX.
                return pdf.PDF();
            }
            finally
            {
                (CultureInfo.CurrentCulture, CultureInfo.CurrentUICulture) = antes;
            }
        }
    }
}
