/*
 * Appends cells to iTextSharp tables in a fixed order to build two summary grids: a seven-column
 * sums grid (records, insurable sum, average, insured sum, average, retained sum, average) and a
 * four-column premium grid (total premium, per-mille rate, retained premium, per-mille rate). Each
 * grid has a header method with fixed labels, a body method that writes one row from a
 * SumasAsegurables passed in, and a footer method that reads the totals from the shared
 * dinamicText.sumasAsegurables.Totales. PdfPTable wraps cells into rows by its column count, so
 * the table must have exactly seven or four columns and the calls should run header, body rows,
 * then footer. Fonts come from fields of the partial class.
 */
using iTextSharp.text;
using iTextSharp.text.pdf;
using NorroRo.Common.PDF;

namespace NorroRo.PDF.Reporte
{
    public partial class PDFContent
    {
        /// <summary>
        /// Writes the seven column labels; the label order must match the value order in AddBody
        /// and AddFooterTable or values land under the wrong heading.
        /// </summary>
        private void AddHeaderTable(ref PdfPTable TablaTexto)
        {
            // Only this first label keeps its default left border; the rest clear left and right,
            // so the header shows an outer left edge and a 1-point top rule.
            TablaTexto.AddCell(new PdfPCell(new Phrase("Reg.", Font6Bold))
            {
                BorderWidthTop = 1,
                BorderWidthRight = 0,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase("Suma Asegurable", Font6Bold))
            {
                BorderWidthTop = 1,
                BorderWidthLeft = 0,
                BorderWidthRight = 0,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase("Promedio", Font6Bold))
            {
                BorderWidthTop = 1,
                BorderWidthLeft = 0,
                BorderWidthRight = 0,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase("Suma Asegurada", Font6Bold))
            {
                BorderWidthTop = 1,
                BorderWidthLeft = 0,
                BorderWidthRight = 0,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase("Promedio", Font6Bold))
            {
                BorderWidthTop = 1,
                BorderWidthLeft = 0,
                BorderWidthRight = 0,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase("Suma Retenida", Font6Bold))
            {
                BorderWidthTop = 1,
                BorderWidthLeft = 0,
                BorderWidthRight = 0,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase("Promedio", Font6Bold))
            {
                BorderWidthTop = 1,
                BorderWidthLeft = 0,
                BorderWidthRight = 0,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });
        }

        /// <summary>
        /// Writes one data row in the same seven-column order as the header; money values use the
        /// current culture's currency format with no decimals, so 1234567.8 prints as whole units.
        /// </summary>
        private void AddBody(ref PdfPTable TablaTexto, SumasAsegurables sumasAsegurables)
        {
            // Numero_Registros goes into the cell as given, without formatting, unlike the numeric
            // columns that follow.
            TablaTexto.AddCell(new PdfPCell(new Phrase(sumasAsegurables.Numero_Registros, Font6))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = 3,
                PaddingBottom = 3,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase(sumasAsegurables.SumaAsegurable_Real.ToString("C0"), Font6))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = 3,
                PaddingBottom = 3,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase(sumasAsegurables.AVGSumaAsegurabe_Real.ToString("C0"), Font6))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = 3,
                PaddingBottom = 3,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase(sumasAsegurables.SumaAsegurada_Real.ToString("C0"), Font6))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = 3,
                PaddingBottom = 3,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase(sumasAsegurables.AVGSumaAsegurada_Real.ToString("C0"), Font6))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = 3,
                PaddingBottom = 3,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase(sumasAsegurables.SumaRetenida_Real.ToString("C0"), Font6))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = 3,
                PaddingBottom = 3,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase(sumasAsegurables.AVGSumaRetenida_Real.ToString("C0"), Font6))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = 3,
                PaddingBottom = 3,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });
        }

        /// <summary>
        /// Totals row for the sums grid; it reads dinamicText.sumasAsegurables.Totales directly, so
        /// that object must be filled before this is called or the first access fails.
        /// </summary>
        private void AddFooterTable(ref PdfPTable TablaTexto)
        {
            float PaddingTop = 3;

            // The initializer runs in order: NO_BORDER clears every side, then setting
            // BorderWidthBottom turns on the bottom side alone, drawing a rule under the totals;
            // putting Border after it would remove that rule again.
            TablaTexto.AddCell(new PdfPCell(new Phrase(dinamicText.sumasAsegurables.Totales.Numero_Registros, Font6Bold))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = PaddingTop,
                PaddingBottom = PaddingTop,
                BorderWidthBottom = 1,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase(dinamicText.sumasAsegurables.Totales.SumaAsegurable_Real.ToString("C0"), Font6Bold))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = PaddingTop,
                PaddingBottom = PaddingTop,
                BorderWidthBottom = 1,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase(dinamicText.sumasAsegurables.Totales.AVGSumaAsegurabe_Real.ToString("C0"), Font6Bold))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = PaddingTop,
                PaddingBottom = PaddingTop,
                BorderWidthBottom = 1,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase(dinamicText.sumasAsegurables.Totales.SumaAsegurada_Real.ToString("C0"), Font6Bold))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = PaddingTop,
                PaddingBottom = PaddingTop,
                BorderWidthBottom = 1,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase(dinamicText.sumasAsegurables.Totales.AVGSumaAsegurada_Real.ToString("C0"), Font6Bold))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = PaddingTop,
                PaddingBottom = PaddingTop,
                BorderWidthBottom = 1,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase(dinamicText.sumasAsegurables.Totales.SumaRetenida_Real.ToString("C0"), Font6Bold))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = PaddingTop,
                PaddingBottom = PaddingTop,
                BorderWidthBottom = 1,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase(dinamicText.sumasAsegurables.Totales.AVGSumaRetenida_Real.ToString("C0"), Font6Bold))
            {
                // The last totals cell uses 4 as bottom padding while the other six use 3.
                Border = Rectangle.NO_BORDER,
                PaddingTop = PaddingTop,
                PaddingBottom = 4,
                BorderWidthBottom = 1,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });
        }

        /// <summary>
        /// Labels for the four-column premium grid, in the order AddBodyPrimaTable and
        /// AddFooterPrimaTable write their values; every cell clears its left and right sides,
        /// leaving only top and bottom rules.
        /// </summary>
        private void AddHeaderPrimaTable(ref PdfPTable TablaTexto)
        {
            TablaTexto.AddCell(new PdfPCell(new Phrase("Prima Total", Font8Bold))
            {
                BorderWidthTop = 1,
                BorderWidthLeft = 0,
                BorderWidthRight = 0,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase("Al Millar", Font8Bold))
            {
                BorderWidthTop = 1,
                BorderWidthLeft = 0,
                BorderWidthRight = 0,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase("Prima Retenida", Font8Bold))
            {
                BorderWidthTop = 1,
                BorderWidthLeft = 0,
                BorderWidthRight = 0,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase("Al Millar", Font8Bold))
            {
                BorderWidthTop = 1,
                BorderWidthLeft = 0,
                BorderWidthRight = 0,
                HorizontalAlignment = PdfPCell.ALIGN_CENTER
            });
        }

        /// <summary>
        /// Writes one premium row; decimals chooses between whole currency units ("C0") and two
        /// decimals ("C2") for the two premium amounts, while both rates always show three
        /// decimals.
        /// </summary>
        private void AddBodyPrimaTable(ref PdfPTable TablaTexto, SumasAsegurables sumasAsegurables, bool decimals = false)
        {
            double tasaAlMillar = 0.0;

            TablaTexto.AddCell(new PdfPCell(new Phrase(sumasAsegurables.PR_T_Real.ToString(decimals ? "C2" : "C0"), Font8))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = 3,
                PaddingBottom = 3,
                HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            });

            // Rate per thousand of insured sum: a premium of 2,500 over an insured sum of
            // 1,000,000 gives 2,500 / 1,000,000 * 1000 = 2.5, printed as "2.500".
            tasaAlMillar = sumasAsegurables.PR_T_Real / sumasAsegurables.SumaAsegurada_Real * 1000;

            // A premium of 0 over a sum of 0 gives NaN, which is shown as 0 instead; only NaN is
            // replaced here.
            if (double.IsNaN(tasaAlMillar))
                tasaAlMillar = 0;

            TablaTexto.AddCell(new PdfPCell(new Phrase(tasaAlMillar.ToString("N3"), Font8))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = 3,
                PaddingBottom = 3,
                HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase(sumasAsegurables.PR_R_Real.ToString(decimals ? "C2" : "C0"), Font8))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = 3,
                PaddingBottom = 3,
                HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            });

            // The retained rate divides the retained premium by the retained sum, not by the
            // insured sum, so the two rates in a row can differ even for the same premium.
            tasaAlMillar = sumasAsegurables.PR_R_Real / sumasAsegurables.SumaRetenida_Real * 1000;

            if (double.IsNaN(tasaAlMillar))
                tasaAlMillar = 0;

            TablaTexto.AddCell(new PdfPCell(new Phrase(tasaAlMillar.ToString("N3"), Font8))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = 3,
                PaddingBottom = 3,
                HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            });
        }

        /// <summary>
        /// Premium totals row, drawn from dinamicText.sumasAsegurables.Totales with the same
        /// bottom-rule border setup as AddFooterTable; unlike the body, its amounts are always
        /// whole currency units.
        /// </summary>
        private void AddFooterPrimaTable(ref PdfPTable TablaTexto)
        {
            float PaddingTop = 3;

            TablaTexto.AddCell(new PdfPCell(new Phrase($"{dinamicText.sumasAsegurables.Totales.PR_T_Real:C0}", Font8Bold))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = PaddingTop,
                PaddingBottom = PaddingTop,
                BorderWidthBottom = 1,
                HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            });

            // Total rate per thousand of insured sum, computed inline from the totals with the
            // same formula as the body row.
            TablaTexto.AddCell(new PdfPCell(new Phrase((dinamicText.sumasAsegurables.Totales.PR_T_Real / dinamicText.sumasAsegurables.Totales.SumaAsegurada_Real * 1000).ToString("N3"), Font8Bold))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = PaddingTop,
                PaddingBottom = PaddingTop,
                BorderWidthBottom = 1,
                HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            });

            TablaTexto.AddCell(new PdfPCell(new Phrase($"{dinamicText.sumasAsegurables.Totales.PR_R_Real:C0}", Font8Bold))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = PaddingTop,
                PaddingBottom = PaddingTop,
                BorderWidthBottom = 1,
                HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            });

            // Retained rate over the totals, with the same NaN-to-zero step as the body row for a
            // zero premium over a zero retained sum.
            double tasaAlMillar = dinamicText.sumasAsegurables.Totales.PR_R_Real / dinamicText.sumasAsegurables.Totales.SumaRetenida_Real * 1000;

            if (double.IsNaN(tasaAlMillar))
                tasaAlMillar = 0;

            TablaTexto.AddCell(new PdfPCell(new Phrase(tasaAlMillar.ToString("N3"), Font8Bold))
            {
                Border = Rectangle.NO_BORDER,
                PaddingTop = PaddingTop,
                PaddingBottom = PaddingTop,
                BorderWidthBottom = 1,
                HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            });
        }
    }
}
