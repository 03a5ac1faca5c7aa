/*
 * Builds five report blocks: retained premium by ZONA_TEV, by ZONA_FHN and by UEN, plus record and
 * sum distributions by UEN and by TIENDA. Each property runs an immediately invoked lambda on
 * every read. The lambda finds a named concept in dinamicText.OtrosConceptos, fills a narrative
 * template, adds a caption and then a table with a label column, one row per entry and a Total
 * row. The shared indice_tabla counter is read by the narrative and post-incremented by the
 * caption. The order in which callers read these properties therefore sets the table numbers, and
 * each extra read advances the counter again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NorroRo.Common.PDF;

namespace NorroRo.PDF.Reporte
{
    public partial class PDFContent
    {
        #region Texto_Dinamico

        #region Parrafo_TEV_Prima

        /// <summary>
        /// The property is a lambda invoked on each read, so every access rebuilds the whole block
        /// and increments indice_tabla once. It requires a ZONA_TEV concept with at least three
        /// entries, because the narrative indexes positions 0, 1 and 2 directly.
        /// </summary>
        public iTextSharp.text.Paragraph Parrafo_TEV_Prima => new Func<iTextSharp.text.Paragraph>(() =>
            {
                // The name must match exactly; if several concepts share it, the first in list
                // order is used.
                var conceptoPrima = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "ZONA_TEV");
                // Sorting by PR_R_Real from largest to smallest puts the three biggest retained
                // premiums at positions 0 to 2. The zones named in the narrative are therefore the
                // first three table rows. ToList fixes the order so indexing and Count see the
                // same sequence.
                var zonaTevs = conceptoPrima.SumasAsegurables.OrderByDescending(i => i.PR_R_Real).ToList();
                iTextSharp.text.Paragraph parrafo = new iTextSharp.text.Paragraph();

                // Each ? marks a slot filled by BuildString from the chunk list below.
                // indice_tabla is only read here, so the text cites the number that the caption
                // prints next.
                string parrafo_formato = $"En la Tabla {indice_tabla.ToString()} se muestra la distribución por Zona_TEV de la prima retenida correspondiente a la cartera ?, en dichos elementos se observa que ?, ? y ?; presentan el mayor monto en prima retenida, quienes juntas aportan el ? ? de la prima total retenida de esa cartera.";
                // There are six chunks for the six ? markers, in order: portfolio name, three zone
                // names, the combined share, and Por_Ciento right after the number (the "? ?"
                // pair). The share is the sum of the top three PR_R_Real divided by the portfolio
                // total from dinamicText.sumasAsegurables. It is multiplied by 100 and rounded to
                // two decimals; for example, a ratio of 0.4567 prints 45.67. A null zone name
                // becomes an empty chunk instead of a null text.
                List<iTextSharp.text.Chunk> result = new List<iTextSharp.text.Chunk>() { new iTextSharp.text.Chunk(dinamicText!.Nombre_Cartera!, Font10BoldRed), new iTextSharp.text.Chunk(zonaTevs[0].Value_Filtro ?? "", Font10BoldRed), new iTextSharp.text.Chunk(zonaTevs[1].Value_Filtro ?? "", Font10BoldRed), new iTextSharp.text.Chunk(zonaTevs[2].Value_Filtro ?? "", Font10BoldRed), new iTextSharp.text.Chunk(Math.Round((zonaTevs[0].PR_R_Real + zonaTevs[1].PR_R_Real + zonaTevs[2].PR_R_Real) / dinamicText.sumasAsegurables.Totales.PR_R_Real * 100d, 2).ToString("N2"), Font10BoldRed), Por_Ciento };

                parrafo.Add(BuildString(parrafo_formato, Font10, result, format: 3));
                // A paragraph holding one space acts as a blank line between the narrative and the
                // caption.
                parrafo.Add(new iTextSharp.text.Paragraph(" ", Font10));
                parrafo_formato = $"? Distribución por Zona_TEV de la prima de riesgo asegurada y retenida de la cartera ordenados de mayor a menor prima retenida ?.";
                // The post-increment prints the current number and then advances the counter. For
                // example, with indice_tabla at 4, both the narrative and this caption say Tabla
                // 4, and the next block gets 5.
                result = new List<iTextSharp.text.Chunk>() {
                new iTextSharp.text.Chunk("Tabla " + indice_tabla++.ToString(), Font9Bold),
                new iTextSharp.text.Chunk("(Valores " + dinamicText!.Moneda.ToString() + ")", Font9) };

                // The two chunks fill the caption's two ? markers: the bold table label at the
                // start and the currency note at the end.
                parrafo.Add(BuildString(parrafo_formato, Font9, result, format: 1));
                parrafo.Add(new iTextSharp.text.Paragraph(" ", Font7));

                // The table has five columns, and iTextSharp fills cells left to right. Each row
                // starts with the label cell added here, and the helper called next must complete
                // the row; otherwise later cells shift into the wrong row.
                var tabla = new iTextSharp.text.pdf.PdfPTable(5);
                tabla.WidthPercentage = 100;
                // With ExtendLastRow off, the final row keeps its natural height instead of
                // stretching to the bottom of the page.
                tabla.ExtendLastRow = false;
                // Widths are relative weights. Five equal weights give each column 20% of the
                // table width.
                tabla.SetWidths(new float[] { 2, 2, 2, 2, 2 });

                iTextSharp.text.pdf.PdfPCell celda;

                //Header
                celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(conceptoPrima.Label, Font8Bold));
                // The header label cell has a top rule and a right divider but no left border, so
                // the table is open on its left edge.
                celda.BorderWidthTop = 1;
                celda.BorderWidthLeft = 0;
                celda.BorderWidthRight = 1;
                celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER;
                tabla.AddCell(celda);
                // AddHeaderPrimaTable receives the table by ref and adds the rest of the header
                // row after the label cell.
                AddHeaderPrimaTable(ref tabla);

                //Body
                var paddingbody = 3;
                // Rows follow the sorted list, so the table ranking matches the three zones named
                // in the narrative.
                for (int i = 0; i < zonaTevs.Count; i++)
                {
                    celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(zonaTevs[i].Value_Filtro, Font7));
                    // Setting NO_BORDER clears all sides, and then only the right side is
                    // restored. Body rows therefore show just a vertical divider after the label
                    // column.
                    celda.Border = iTextSharp.text.Rectangle.NO_BORDER;
                    celda.BorderWidthRight = 1;
                    celda.PaddingTop = paddingbody;
                    celda.PaddingBottom = paddingbody;
                    celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER;
                    tabla.AddCell(celda);
                    // The value cells of this row come from AddBodyPrimaTable, using the same
                    // entry as the label.
                    AddBodyPrimaTable(ref tabla, zonaTevs[i],false);
                }

                //Footer
                celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase("Total", Font7Bold));
                // The Total row keeps the same right divider and adds a bottom rule that closes
                // the table.
                celda.Border = iTextSharp.text.Rectangle.NO_BORDER;
                celda.BorderWidthRight = 1;
                celda.PaddingTop = paddingbody;
                celda.PaddingBottom = paddingbody;
                celda.BorderWidthBottom = 1;
                celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER;
                tabla.AddCell(celda);
                // The footer figures come from AddFooterPrimaTable; nothing here sums the zonaTevs
                // rows.
                AddFooterPrimaTable(ref tabla);



                // The table is nested in the returned paragraph, after the narrative, the spacer
                // and the caption.
                parrafo.Add(tabla);
                return parrafo;
            })();

        #endregion

        #region Parrafo_FHN_Prima

        /// <summary>
        /// This block has the same structure as the ZONA_TEV block, applied to the ZONA_FHN
        /// concept. It needs at least three entries and advances indice_tabla once per read. It
        /// differs only in a wider, left-aligned name column.
        /// </summary>
        public iTextSharp.text.Paragraph Parrafo_FHN_Prima => new Func<iTextSharp.text.Paragraph>(() =>
        {
            var conceptoPrima = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "ZONA_FHN");
            // Sorting by retained premium puts the three largest entries first, and those are the
            // ones named in the narrative.
            var zonasFhn = conceptoPrima.SumasAsegurables.OrderByDescending(i => i.PR_R_Real).ToList();
            iTextSharp.text.Paragraph parrafo = new iTextSharp.text.Paragraph();

            string parrafo_formato = $"En la Tabla {indice_tabla.ToString()} se muestra la distribución por Zona_FHN de la prima retenida correspondiente a la cartera ?, en dichos elementos se observa que ?, ? y ?; presentan el mayor monto en prima retenida, quienes juntas aportan el ? ? de la prima total retenida de esa cartera.";
            // This fills the same six slots as the TEV text. The percentage is the sum of the top
            // three PR_R_Real divided by the portfolio total, times 100, rounded to two decimals
            // and formatted with N2.
            List<iTextSharp.text.Chunk> result = new List<iTextSharp.text.Chunk>() { new iTextSharp.text.Chunk(dinamicText!.Nombre_Cartera!, Font10BoldRed), new iTextSharp.text.Chunk(zonasFhn[0].Value_Filtro ?? "", Font10BoldRed), new iTextSharp.text.Chunk(zonasFhn[1].Value_Filtro ?? "", Font10BoldRed), new iTextSharp.text.Chunk(zonasFhn[2].Value_Filtro ?? "", Font10BoldRed), new iTextSharp.text.Chunk(Math.Round((zonasFhn[0].PR_R_Real + zonasFhn[1].PR_R_Real + zonasFhn[2].PR_R_Real) / dinamicText.sumasAsegurables.Totales.PR_R_Real * 100d, 2).ToString("N2"), Font10BoldRed), Por_Ciento };

            parrafo.Add(BuildString(parrafo_formato, Font10, result, format: 3));
            parrafo.Add(new iTextSharp.text.Paragraph(" ", Font10));
            parrafo_formato = $"? Distribución por Zona_FHN de la prima de riesgo asegurada y retenida de la cartera ordenados de mayor a menor prima retenida ?.";
            result = new List<iTextSharp.text.Chunk>() {
                new iTextSharp.text.Chunk("Tabla " + indice_tabla++.ToString(), Font9Bold),
                new iTextSharp.text.Chunk("(Valores " + dinamicText!.Moneda.ToString() + ")", Font9) };

            parrafo.Add(BuildString(parrafo_formato, Font9, result, format: 1));
            parrafo.Add(new iTextSharp.text.Paragraph(" ", Font7));

            var tabla = new iTextSharp.text.pdf.PdfPTable(5);
            tabla.WidthPercentage = 100;
            tabla.ExtendLastRow = false;
            // The weights sum to 11, so the name column gets 3/11, about 27% of the width, and
            // each value column gets about 18%.
            tabla.SetWidths(new float[] { 3, 2, 2, 2, 2 });

            iTextSharp.text.pdf.PdfPCell celda;

            //Header
            celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(conceptoPrima.Label, Font8Bold));
            celda.BorderWidthTop = 1;
            celda.BorderWidthLeft = 0;
            celda.BorderWidthRight = 1;
            celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER;
            tabla.AddCell(celda);
            AddHeaderPrimaTable(ref tabla);

            //Body
            var paddingbody = 3;
            for (int i = 0; i < zonasFhn.Count; i++)
            {
                celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(zonasFhn[i].Value_Filtro, Font7));
                celda.Border = iTextSharp.text.Rectangle.NO_BORDER;
                celda.BorderWidthRight = 1;
                celda.PaddingTop = paddingbody;
                celda.PaddingBottom = paddingbody;
                // Names are left-aligned here, unlike the centered zone names in the TEV table.
                celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT;
                tabla.AddCell(celda);
                AddBodyPrimaTable(ref tabla, zonasFhn[i], false);
            }

            //Footer
            celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase("Total", Font7Bold));
            celda.Border = iTextSharp.text.Rectangle.NO_BORDER;
            celda.BorderWidthRight = 1;
            celda.PaddingTop = paddingbody;
            celda.PaddingBottom = paddingbody;
            celda.BorderWidthBottom = 1;
            celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER;
            tabla.AddCell(celda);
            // The footer values come from the shared AddFooterPrimaTable helper, as in the other
            // premium tables.
            AddFooterPrimaTable(ref tabla);



            parrafo.Add(tabla);
            return parrafo;
        })();

        #endregion
        #region Parrafo_UEN

        /// <summary>
        /// This block describes the UEN concept by record counts and sums instead of premium. The
        /// entries are not re-sorted here. The top two UEN names and percentages come from fields
        /// already stored on the concept (Value_Filtro, Porcentaje, Value_Filtro_2, Porcentaje_2),
        /// and the table lists SumasAsegurables in their stored order. Each read advances
        /// indice_tabla once, in the caption.
        /// </summary>
        public iTextSharp.text.Paragraph Parrafo_UEN => new Func<iTextSharp.text.Paragraph>(() =>
            {
                var conceptoUEN = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "UEN");
                iTextSharp.text.Paragraph parrafo = new iTextSharp.text.Paragraph();

                // The template has eight ? slots: company name, number of UEN types, top UEN and
                // its share with a percent sign, then the second UEN and its share with a percent
                // sign.
                string parrafo_formato = "De acuerdo al campo UEN asignado por ? en los inmuebles que conforman la cartera, existen ? tipos cuyo UEN “?” reporta el mayor valor en suma retenida, este UEN acumula el ? ? del valor total retenido, en segundo lugar, se encuentra el UEN “?”, acumulando el ? ? de la suma retenida total.";
                // The type count is the number of entries in SumasAsegurables. Porcentaje and
                // Porcentaje_2 are used as ready-made percentages and are only rounded to two
                // decimals, never rescaled.
                List<iTextSharp.text.Chunk> result = new List<iTextSharp.text.Chunk>() { new iTextSharp.text.Chunk(dinamicText!.Nombre_Empresa!, Font10BoldRed), new iTextSharp.text.Chunk(conceptoUEN.SumasAsegurables.Count.ToString(), Font10BoldRed), new iTextSharp.text.Chunk(conceptoUEN.Value_Filtro, Font10BoldRed), new iTextSharp.text.Chunk(Math.Round(conceptoUEN.Porcentaje, 2).ToString("N2"), Font10BoldRed), Por_Ciento, new iTextSharp.text.Chunk(conceptoUEN.Value_Filtro_2, Font10BoldRed), new iTextSharp.text.Chunk(Math.Round(conceptoUEN.Porcentaje_2, 2).ToString("N2"), Font10BoldRed), Por_Ciento };

                parrafo.Add(BuildString(parrafo_formato, Font10, result, format: 3));
                parrafo.Add(new iTextSharp.text.Paragraph(" ", Font10));
                // The table number is read in this second narrative, not the first, so it sits
                // next to the sentence that introduces the table.
                parrafo_formato = $"Respecto a la distribución del número de registros por UEN, la cartera se conforma principalmente por “?” y “?”, en conjunto estos dos UEN acumulan el ? ? del total de inmuebles de la cartera. En la Tabla {indice_tabla.ToString()} se presenta la distribución del número de registros, suma y promedio de asegurables, asegurados y retenidos de acuerdo al campo UEN, la distribución fue ordenada conforme a la contribución de cada UEN a la suma retenida.";
                // The record share is (Total_Filtro_1 + Total_Filtro_2) divided by
                // dinamicText.Registros_Valuables_Real, the portfolio-wide count, times 100. For
                // example, a ratio of 0.3 prints 30.00. Por_Ciento fills the fourth slot.
                result = new List<iTextSharp.text.Chunk>() { new iTextSharp.text.Chunk(conceptoUEN.Value_Filtro, Font10BoldRed), new iTextSharp.text.Chunk(conceptoUEN.Value_Filtro_2, Font10BoldRed), new iTextSharp.text.Chunk(Math.Round(((conceptoUEN.Total_Filtro_1 + conceptoUEN.Total_Filtro_2) / dinamicText.Registros_Valuables_Real) * 100d, 2).ToString("N2"), Font10BoldRed), Por_Ciento };

                parrafo.Add(BuildString(parrafo_formato, Font10, result, format: 3));
                parrafo.Add(new iTextSharp.text.Paragraph(" ", Font10));
                parrafo_formato = $"? Distribución de registros evaluados, suma y promedio asegurable, asegurado y retenido por UEN, con orden de mayor a menor suma retenida ?.";
                result = new List<iTextSharp.text.Chunk>() {
                new iTextSharp.text.Chunk("Tabla " + indice_tabla++.ToString(), Font9Bold),
                new iTextSharp.text.Chunk("(Valores " + dinamicText!.Moneda.ToString() + ")", Font9) };
                parrafo.Add(BuildString(parrafo_formato, Font9, result, format: 1));
                parrafo.Add(new iTextSharp.text.Paragraph(" ", Font7));

                // The table has eight columns: the label plus seven value cells per row, which
                // must come from AddHeaderTable, AddBody and AddFooterTable to keep rows aligned.
                var tabla = new iTextSharp.text.pdf.PdfPTable(8);
                tabla.WidthPercentage = 100;
                tabla.ExtendLastRow = false;
                // HeaderRows = 1 makes iTextSharp repeat the first row at the top of each page
                // when the table breaks across pages. The premium tables do not set this.
                tabla.HeaderRows = 1;
                // The weights sum to 20, so the label column takes 15% and the pairs of columns
                // alternate between 15% and 10%.
                tabla.SetWidths(new float[] { 3, 2, 3, 2, 3, 2, 3, 2 });

                iTextSharp.text.pdf.PdfPCell celda;

                //Header
                celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(conceptoUEN.Label, Font7Bold));
                celda.BorderWidthTop = 1;
                celda.BorderWidthLeft = 0;
                celda.BorderWidthRight = 1;
                celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER;
                tabla.AddCell(celda);
                // AddHeaderTable fills the seven header cells after the label, which differs from
                // the premium tables' header helper.
                AddHeaderTable(ref tabla);

                //Body
                var paddingbody = 3;
                // Rows follow the stored order of SumasAsegurables. Any ranking by retained sum
                // has to be present in the data already, because nothing here sorts it.
                for (int i = 0; i < conceptoUEN.SumasAsegurables.Count; i++)
                {
                    celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(conceptoUEN.SumasAsegurables[i].Value_Filtro, Font7));
                    celda.Border = iTextSharp.text.Rectangle.NO_BORDER;
                    celda.BorderWidthRight = 1;
                    celda.PaddingTop = paddingbody;
                    celda.PaddingBottom = paddingbody;
                    celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT;
                    tabla.AddCell(celda);
                    // AddBody writes the seven value cells for this entry, completing the
                    // eight-cell row.
                    AddBody(ref tabla, conceptoUEN.SumasAsegurables[i]);
                }

                //Footer
                celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase("Total", Font7Bold));
                celda.Border = iTextSharp.text.Rectangle.NO_BORDER;
                celda.BorderWidthRight = 1;
                celda.PaddingTop = paddingbody;
                celda.PaddingBottom = paddingbody;
                celda.BorderWidthBottom = 1;
                celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER;
                tabla.AddCell(celda);
                // AddFooterTable supplies the seven totals after the Total label.
                AddFooterTable(ref tabla);



                parrafo.Add(tabla);

                // SetLeading(1, 1) sets the line spacing to a fixed 1 point plus one times the
                // font size.
                parrafo.SetLeading(1, 1);
                return parrafo;
            })();

        #endregion
        #region Parrafo_UEN_Prima

        /// <summary>
        /// This builds the UEN retained-premium block in the same layout as the zone blocks, but
        /// only the top two entries are named. The concept therefore needs at least two entries. It
        /// sorts its own copy, so its row order can differ from the stored order used by
        /// Parrafo_UEN.
        /// </summary>
        public iTextSharp.text.Paragraph Parrafo_UEN_Prima => new Func<iTextSharp.text.Paragraph>(() =>
        {

            var conceptoPrima = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "UEN");
            // The sort is local to this list and leaves conceptoPrima.SumasAsegurables unchanged.
            var uens = conceptoPrima.SumasAsegurables.OrderByDescending(i => i.PR_R_Real).ToList();
            iTextSharp.text.Paragraph parrafo = new iTextSharp.text.Paragraph();

            string parrafo_formato = $"En la Tabla {indice_tabla.ToString()} se muestra la distribución por UEN de la prima retenida correspondiente a la cartera ?, en dichos elementos se observa que ? y ?; presentan el mayor monto en prima retenida, quienes juntas aportan el ? ? de la prima total retenida de esa cartera.";
            // There are five chunks for five slots: portfolio name, two UEN names, the combined
            // share and Por_Ciento. The share is the top two PR_R_Real divided by the portfolio
            // total, times 100, rounded to two decimals.
            List<iTextSharp.text.Chunk> result = new List<iTextSharp.text.Chunk>() { new iTextSharp.text.Chunk(dinamicText!.Nombre_Cartera!, Font10BoldRed), new iTextSharp.text.Chunk(uens[0].Value_Filtro ?? "", Font10BoldRed), new iTextSharp.text.Chunk(uens[1].Value_Filtro ?? "", Font10BoldRed), new iTextSharp.text.Chunk(Math.Round((uens[0].PR_R_Real + uens[1].PR_R_Real ) / dinamicText.sumasAsegurables.Totales.PR_R_Real * 100d, 2).ToString("N2"), Font10BoldRed), Por_Ciento };

            parrafo.Add(BuildString(parrafo_formato, Font10, result, format: 3));
            parrafo.Add(new iTextSharp.text.Paragraph(" ", Font10));
            parrafo_formato = $"? Distribución por UEN de la prima de riesgo asegurada y retenida de la cartera ordenados de mayor a menor prima retenida ? ";
            result = new List<iTextSharp.text.Chunk>() {
                new iTextSharp.text.Chunk("Tabla " + indice_tabla++.ToString(), Font9Bold),
                new iTextSharp.text.Chunk("(Valores " + dinamicText!.Moneda.ToString() + ")", Font9) };

            parrafo.Add(BuildString(parrafo_formato, Font9, result, format: 1));
            parrafo.Add(new iTextSharp.text.Paragraph(" ", Font7));

            var tabla = new iTextSharp.text.pdf.PdfPTable(5);
            tabla.WidthPercentage = 100;
            tabla.ExtendLastRow = false;
            // Equal weights give each of the five columns 20% of the width.
            tabla.SetWidths(new float[] {  2, 2, 2, 2, 2 });

            iTextSharp.text.pdf.PdfPCell celda;

            //Header
            celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(conceptoPrima.Label, Font8Bold));
            celda.BorderWidthTop = 1;
            celda.BorderWidthLeft = 0;
            celda.BorderWidthRight = 1;
            celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER;
            tabla.AddCell(celda);
            AddHeaderPrimaTable(ref tabla);

            //Body
            var paddingbody = 3;
            for (int i = 0; i < uens.Count; i++)
            {
                celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(uens[i].Value_Filtro, Font7));
                celda.Border = iTextSharp.text.Rectangle.NO_BORDER;
                celda.BorderWidthRight = 1;
                celda.PaddingTop = paddingbody;
                celda.PaddingBottom = paddingbody;
                celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER;
                tabla.AddCell(celda);
                // The row's premium values come from the same helper and argument used by the zone
                // tables, so all three premium tables share one column layout.
                AddBodyPrimaTable(ref tabla, uens[i], false);
            }

            //Footer
            celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase("Total", Font7Bold));
            celda.Border = iTextSharp.text.Rectangle.NO_BORDER;
            celda.BorderWidthRight = 1;
            celda.PaddingTop = paddingbody;
            celda.PaddingBottom = paddingbody;
            celda.BorderWidthBottom = 1;
            celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER;
            tabla.AddCell(celda);
            AddFooterPrimaTable(ref tabla);



            parrafo.Add(tabla);
            return parrafo;
        })();

        #endregion       
        #region Parrafo_Tienda

        /// <summary>
        /// This block mirrors Parrafo_UEN for the TIENDA concept. It uses the concept's stored
        /// top-two fields, the stored row order and the eight-column record and sum table. Each
        /// read advances indice_tabla once, in the caption.
        /// </summary>
        public iTextSharp.text.Paragraph Parrafo_Tienda => new Func<iTextSharp.text.Paragraph>(() =>
            {
                var conceptoTienda = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "TIENDA");
                iTextSharp.text.Paragraph parrafo = new iTextSharp.text.Paragraph();

                string parrafo_formato = "De acuerdo al campo Tienda asignado por ? en los inmuebles que conforman la cartera, existen ? tipos cuya tienda “?” reporta el mayor valor en suma retenida, esta tienda acumula el ? ? del valor total retenido, en segundo lugar, se encuentra la tienda “?”, acumulando el ? ? de la suma retenida total.";
                // The eight chunks follow the eight ? markers in order: company, number of stores,
                // top store, its share, percent sign, second store, its share, percent sign.
                List<iTextSharp.text.Chunk> result = new List<iTextSharp.text.Chunk>() { new iTextSharp.text.Chunk(dinamicText!.Nombre_Empresa!, Font10BoldRed), new iTextSharp.text.Chunk(conceptoTienda.SumasAsegurables.Count.ToString(), Font10BoldRed), new iTextSharp.text.Chunk(conceptoTienda.Value_Filtro, Font10BoldRed), new iTextSharp.text.Chunk(Math.Round(conceptoTienda.Porcentaje, 2).ToString("N2"), Font10BoldRed), Por_Ciento, new iTextSharp.text.Chunk(conceptoTienda.Value_Filtro_2, Font10BoldRed), new iTextSharp.text.Chunk(Math.Round(conceptoTienda.Porcentaje_2, 2).ToString("N2"), Font10BoldRed), Por_Ciento };

                parrafo.Add(BuildString(parrafo_formato, Font10, result, format: 3));
                parrafo.Add(new iTextSharp.text.Paragraph(" ", Font10));
                parrafo_formato = $"Respecto a la distribución del número de registros por tienda, la cartera se conforma principalmente por “?” y “?”, en conjunto estas dos tiendas acumulan el ? ? del total de inmuebles de la cartera. En la Tabla {indice_tabla.ToString()} se presenta la distribución del número de registros, suma y promedio de asegurables, asegurados y retenidos de acuerdo a la tienda, la distribución fue ordenada conforme a la contribución de cada tienda a la suma retenida.";
                // The share of records held by the top two stores is their combined Total_Filtro
                // values divided by the portfolio's Registros_Valuables_Real, times 100, rounded
                // to two decimals.
                result = new List<iTextSharp.text.Chunk>() { new iTextSharp.text.Chunk(conceptoTienda.Value_Filtro, Font10BoldRed), new iTextSharp.text.Chunk(conceptoTienda.Value_Filtro_2, Font10BoldRed), new iTextSharp.text.Chunk(Math.Round(((conceptoTienda.Total_Filtro_1 + conceptoTienda.Total_Filtro_2) / dinamicText.Registros_Valuables_Real) * 100d, 2).ToString("N2"), Font10BoldRed), Por_Ciento };

                parrafo.Add(BuildString(parrafo_formato, Font10, result, format: 3));
                parrafo.Add(new iTextSharp.text.Paragraph(" ", Font10));
                parrafo_formato = $"? Distribución de registros evaluados, suma y promedio asegurable, asegurado y retenido por tienda, con orden de mayor a menor suma retenida ?.";
                result = new List<iTextSharp.text.Chunk>() {
                new iTextSharp.text.Chunk("Tabla " + indice_tabla++.ToString(), Font9Bold),
                new iTextSharp.text.Chunk("(Valores " + dinamicText!.Moneda.ToString() + ")", Font9) };
                parrafo.Add(BuildString(parrafo_formato, Font9, result, format: 1));
                parrafo.Add(new iTextSharp.text.Paragraph(" ", Font7));

                var tabla = new iTextSharp.text.pdf.PdfPTable(8);
                tabla.WidthPercentage = 100;
                tabla.ExtendLastRow = false;
                tabla.HeaderRows = 1;
                // The weights sum to 23, so the store name column gets 4/23, about 17%, leaving
                // more room for long store names than the UEN table's 15%.
                tabla.SetWidths(new float[] { 4, 2, 3, 2, 3, 2, 3, 2 });

                iTextSharp.text.pdf.PdfPCell celda;

                //Header
                celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(conceptoTienda.Label, Font7Bold));
                celda.BorderWidthTop = 1;
                celda.BorderWidthLeft = 0;
                celda.BorderWidthRight = 1;
                celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER;
                tabla.AddCell(celda);
                AddHeaderTable(ref tabla);

                //Body
                var paddingbody = 3;
                // As in the UEN table, rows are emitted in stored order, with no sorting.
                for (int i = 0; i < conceptoTienda.SumasAsegurables.Count; i++)
                {
                    celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(conceptoTienda.SumasAsegurables[i].Value_Filtro, Font7));
                    celda.Border = iTextSharp.text.Rectangle.NO_BORDER;
                    celda.BorderWidthRight = 1;
                    celda.PaddingTop = paddingbody;
                    celda.PaddingBottom = paddingbody;
                    celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT;
                    tabla.AddCell(celda);
                    AddBody(ref tabla, conceptoTienda.SumasAsegurables[i]);
                }

                //Footer
                celda = new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase("Total", Font7Bold));
                celda.Border = iTextSharp.text.Rectangle.NO_BORDER;
                celda.BorderWidthRight = 1;
                celda.PaddingTop = paddingbody;
                celda.PaddingBottom = paddingbody;
                celda.BorderWidthBottom = 1;
                celda.HorizontalAlignment = iTextSharp.text.Element.ALIGN_CENTER;
                tabla.AddCell(celda);
                // The closing row takes its seven totals from AddFooterTable, after the left-hand
                // Total label.
                AddFooterTable(ref tabla);

                parrafo.Add(tabla);
                // The same leading as the UEN block: 1 point fixed plus one times the font size.
                parrafo.SetLeading(1, 1);
                return parrafo;
            })();

        #endregion        
    }
    #endregion

}
