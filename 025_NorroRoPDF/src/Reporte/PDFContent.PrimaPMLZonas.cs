/*
 * Builds four report sections as iText Paragraphs from the shared dinamicText data. Two are text
 * paragraphs: one on expected annual loss, and one on retained premium by state. The other two are
 * tables: the insured and retained risk premium for each state, and the retained probable maximum
 * loss for each grouping zone over seven return periods. Highlighted values come from a template
 * with ? markers plus an ordered chunk list passed to BuildString; in every call here the chunk
 * count equals the marker count, and the chunks follow the marker order. The getters share the
 * indice_tabla counter. Each read of Tabla_4 or Table_PML uses the current number for its caption
 * and then advances it, so a paragraph citing a table must be read before that table.
 */
using iTextSharp.text;
using iTextSharp.text.pdf;
using NorroRo.Common;
using NorroRo.Common.PDF;
using NorroRo.Locale;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection.PortableExecutable;

namespace NorroRo.PDF.Reporte
{
    public partial class PDFContent
    {

        /// <summary>
        /// Two-part paragraph. It first defines expected annual loss, then states the total and
        /// retained risk premium with their rates per thousand; the wording of the second part
        /// depends on the line of business.
        /// </summary>
        public Paragraph Parrafo_13
        {
            get
            {
                Paragraph paragraph = new Paragraph();
                // This template has a single ? marker, matching the single bold chunk in the list
                // below.
                string input = "Se denomina ? al valor promedio de la pérdida que se tendría en un año cualquiera, y que las estructuras dañadas se les restituye su resistencia inmediatamente después de cada evento.";
                List<Chunk> toBold = new List<Chunk>()
                {
                    new Chunk("Pérdida anual esperada", Font10Bold),
                };

                paragraph.Add(BuildString(input, Font10, toBold, Element.ALIGN_JUSTIFIED));
                // A paragraph holding one space works as a blank line between the definition and
                // the figures.
                paragraph.Add(new Paragraph(" ", Font10));

                // Only RAMO.SISMO gets the seismic wording; every other Ramo value gets the
                // hydrometeorological text. Both templates have nine markers and share the same
                // chunk list built below.
                if(dinamicText.Ramo == RAMO.SISMO)
                    input = "La ? o ? por amenaza sísmica para la ? fue de ? lo que corresponde al ? ? y para la parte retenida el valor obtenido fue de ?, correspondiente al ? ?.";
                else
                    input = "La ? o ? por fenómenos hidrometeorológicos para la ? fue de ? lo que corresponde al ? ? y para la parte retenida el valor obtenido fue de ?, correspondiente al ? ?.";
                // Retained rate per thousand is retained risk premium over retained sum, times
                // 1000. For example, 2,500 over 1,000,000 gives 2.5, printed as "2.500" by the N3
                // format below.
                double tasaAlMillar = dinamicText.sumasAsegurables.Totales.PR_R_Real / dinamicText.sumasAsegurables.Totales.SumaRetenida_Real * 1000;
                // When both retained totals are zero, the division 0/0 gives NaN, so the rate is
                // shown as 0 instead.
                if (double.IsNaN(tasaAlMillar))
                    tasaAlMillar = 0;
                // The chunks follow the nine markers in order: the two terms, "cartera total", the
                // formatted total premium, its rate per thousand with unit, then the retained
                // premium and its rate with unit. The total rate is computed inline as total risk
                // premium over total insured sum, times 1000, with three decimals.
                toBold = new List<Chunk>()
                {
                    new Chunk("Pérdida Anual Esperada", Font10Bold),
                    new Chunk("Prima de Riesgo", Font10Bold),
                     new Chunk("cartera total", Font10Bold),
                     new Chunk(dinamicText.sumasAsegurables.Totales.PR_T, Font10BoldRed),
                    new Chunk((dinamicText.sumasAsegurables.Totales.PR_T_Real / dinamicText.sumasAsegurables.Totales.SumaAsegurada_Real * 1000).ToString("N3"), Font10BoldRed),
                    Al_Millar,
                    new Chunk(dinamicText.sumasAsegurables.Totales.PR_R, Font10BoldRed),
                    new Chunk(tasaAlMillar.ToString("N3"), Font10BoldRed),
                    Al_Millar,
                };

                // The second part goes into the same paragraph, after the spacer.
                paragraph.Add(BuildString(input, Font10, toBold, Element.ALIGN_JUSTIFIED));
                // Leading is 1 point fixed plus 1 times the font size.
                paragraph.SetLeading(1f, 1f);
                return paragraph;
            }
        }
        /// <summary>
        /// Text that cites the next table and figure. It names the three states with the largest
        /// retained premium and their combined share of the portfolio's total retained premium.
        /// </summary>
        public Paragraph Parrafo_14
        {
            get
            {
                // States sorted by retained premium, largest first; the first three entries are
                // the ones named in the text.
                List<SumasAsegurables> ordered = dinamicText.sumasAsegurables.SumasAsegurables.OrderByDescending(i => i.PR_R_Real).ToList();

                Paragraph paragraph = new Paragraph();
                // The figure number is indice_figura + 1 and the table number is indice_tabla as
                // it stands. Neither counter is advanced here, so when this is read just before
                // Tabla_4, the text names the number that Tabla_4 uses for its caption.
                string input = "En la ? y Figura " + (indice_figura + 1).ToString() + " se muestra la distribución por estado de la prima retenida correspondiente a la cartera ?, en dichos elementos se observa que ?, ? y ?; presentan el mayor monto en prima retenida, quienes juntas aportan el ? ? de la prima total retenida de esa cartera.";
                // With fewer than three states, the missing names become empty strings and Take(3)
                // sums only the states present. The share is rounded to a whole percent before N2
                // formatting: 612 out of 1,000 gives 61.2, rounds to 61 and prints as "61.00".
                List<Chunk> toBold = new List<Chunk>()
                    {
                        new Chunk("Tabla " + indice_tabla, Font10),
                        new Chunk(dinamicText.Nombre_Cartera, Font10BoldRed),
                        new Chunk(ordered.Count > 0 ? ordered[0].Estado : "", Font10BoldRed),
                        new Chunk(ordered.Count > 1 ? ordered[1].Estado : "", Font10BoldRed),
                        new Chunk(ordered.Count > 2 ? ordered[2].Estado : "", Font10BoldRed),
                        new Chunk(Math.Round((ordered.Take(3).Sum(i => i.PR_R_Real) / dinamicText.sumasAsegurables.Totales.PR_R_Real * 100)).ToString("N2"), Font10BoldRed),
                        Por_Ciento
                    };

                paragraph.Add(BuildString(input, Font10, toBold, Element.ALIGN_JUSTIFIED));

                return paragraph;
            }
        }

        /// <summary>
        /// Caption plus a six-column table: each state's key and name, then the premium columns
        /// from the shared helpers, and a totals row at the bottom.
        /// </summary>
        public Paragraph Tabla_4
        {
            get
            {
                // Uses the same descending order by retained premium as Parrafo_14, so the top
                // rows are the states that paragraph highlights.
                List<SumasAsegurables> ordered = dinamicText.sumasAsegurables.SumasAsegurables.OrderByDescending(i => i.PR_R_Real).ToList();
                var paragraph = new Paragraph();
                string inputText_16 = "? Distribución estatal de la prima de riesgo asegurada y retenida de la cartera ordenados de mayor a menor prima retenida ?.";
                // The caption uses the current table number and then increments it, so every read
                // of this property uses up one table number.
                List<Chunk> toBold = new List<Chunk>()
                {
                    new Chunk("Tabla " + indice_tabla++, Font9Bold),
                    new Chunk("(Valores " + dinamicText.Moneda.ToString() + ")", Font9)
                };
                // Alignment value 1 is Element.ALIGN_CENTER in iText, the same centring the PML
                // caption uses.
                paragraph.Add(BuildString(inputText_16, Font9, toBold,1));
                paragraph.Add(new Paragraph(" ", Font7));
                // HeaderRows = 1 makes iText repeat the first row on each page the table spans.
                // ExtendLastRow = false keeps the last row at its natural height instead of
                // stretching it to the page bottom.
                var SumasAsegurablesTable = new PdfPTable(6)
                {
                    WidthPercentage = 100,
                    ExtendLastRow = false,
                    HeaderRows = 1
                };
                // Equal relative widths, so each of the six columns gets one sixth of the table
                // width.
                SumasAsegurablesTable.SetWidths(new float[] { 2, 2, 2, 2, 2, 2 });

                // The header cells draw only a top rule.
                SumasAsegurablesTable.AddCell(new PdfPCell(new Phrase("Clave", Font8Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 0,
                    HorizontalAlignment = Element.ALIGN_CENTER
                });

                // The right rule on the Estado header separates the state identifiers from the
                // amount columns; the body and total rows repeat it.
                SumasAsegurablesTable.AddCell(new PdfPCell(new Phrase("Estado", Font8Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    HorizontalAlignment = Element.ALIGN_CENTER
                });

                // The header row is Clave, Estado and the cells AddHeaderPrimaTable adds. With six
                // columns, every row stays aligned only while the helpers add four cells per row.
                AddHeaderPrimaTable(ref SumasAsegurablesTable);

                // Vertical padding shared by the body and total cells.
                float PaddingCell = 3;

                // One row per state: borderless key and name cells (the name keeps the right
                // rule), then that state's amounts from AddBodyPrimaTable.
                for (int i = 0; i < ordered.Count; i++)
                {
                    SumasAsegurablesTable.AddCell(new PdfPCell(new Phrase(ordered[i].CVE, Font7))
                    {
                        Border = PdfPCell.NO_BORDER,
                        PaddingTop = PaddingCell,
                        PaddingBottom = PaddingCell,
                        HorizontalAlignment = Element.ALIGN_CENTER
                    });

                    SumasAsegurablesTable.AddCell(new PdfPCell(new Phrase(ordered[i].Estado, Font7))
                    {
                        Border = PdfPCell.NO_BORDER,
                        BorderWidthRight = 1,
                        PaddingTop = PaddingCell,
                        PaddingBottom = PaddingCell,
                        HorizontalAlignment = Element.ALIGN_CENTER
                    });

                    AddBodyPrimaTable(ref SumasAsegurablesTable, ordered[i], false);
                }

                // Totals row: an empty cell under Clave and "Total" under Estado. Both carry a
                // bottom rule that closes the table.
                SumasAsegurablesTable.AddCell(new PdfPCell(new Phrase("", Font7))
                {
                    Border = PdfPCell.NO_BORDER,
                    PaddingTop = PaddingCell,
                    PaddingBottom = PaddingCell,
                    BorderWidthBottom = 1,
                    HorizontalAlignment = Element.ALIGN_CENTER
                });

                SumasAsegurablesTable.AddCell(new PdfPCell(new Phrase("Total", Font7Bold))
                {
                    Border = PdfPCell.NO_BORDER,
                    BorderWidthRight = 1,
                    PaddingTop = PaddingCell,
                    PaddingBottom = PaddingCell,
                    BorderWidthBottom = 1,
                    HorizontalAlignment = Element.ALIGN_CENTER
                });

                // The totals for the amount columns come from AddFooterPrimaTable, completing the
                // row started above.
                AddFooterPrimaTable(ref SumasAsegurablesTable);
                paragraph.Add(SumasAsegurablesTable);
                paragraph.SetLeading(1f, 1f);
                return paragraph;
            }
        }

        /// <summary>
        /// Introductory sentence, caption and an eight-column table of retained PML by zone, with
        /// one column per return period.
        /// </summary>
        public Paragraph Table_PML
        {
            get
            {
                Paragraph paragraph = new Paragraph();
                // The sentence uses indice_tabla before the caption below increments it, so both
                // show the same table number.
                paragraph.Add(new Paragraph("La siguiente Tabla " + indice_tabla + ", presenta los valores de PML Retenido, correspondientes a la cartera, para siete periodos de retorno (50, 100, 200, 500, 1000, 1500 y 2500) por zona de agrupación.", Font10));
                paragraph.Add(new Paragraph(" ", Font10));
                string inputText_16 = "? Pérdida Máxima Probable para distintos periodos de retorno de la cartera por zona de agrupación ?.";
                List<Chunk> toBold = new List<Chunk>()
                {
                    new Chunk("Tabla " + indice_tabla++, Font9Bold),
                    new Chunk("(Valores " + dinamicText.Moneda.ToString() + ")", Font9)
                };
                // The caption is centred, unlike the justified body text.
                paragraph.Add(BuildString(inputText_16, Font9, toBold, Element.ALIGN_CENTER));
                paragraph.Add(new Paragraph(" ", Font7));

                PdfPTable PMLTable = new PdfPTable(8)
                {
                    WidthPercentage = 100,
                    ExtendLastRow = false,
                    HeaderRows = 1
                };
                // The relative widths 3 plus seven 2s sum to 17. The zone column therefore takes
                // 3/17 of the width and each period column 2/17.
                PMLTable.SetWidths(new float[] { 3, 2, 2, 2, 2, 2, 2, 2 });

                float PaddingCell = 3;

                //ESTADO, 50, 100, 200, 500, 1000, 1500, 2500
                PMLTable.AddCell(new PdfPCell(new Phrase("Zona", Font6Bold))
                {
                    Border = PdfPCell.NO_BORDER,
                    BorderWidthTop = 1,
                    BorderWidthRight = 0.5f,
                    BorderWidthBottom = 0.5f,
                    Padding = PaddingCell,
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                // The period headers have no right rule; only the Zona header has one, matching
                // the zone cells in the body.
                PMLTable.AddCell(new PdfPCell(new Phrase("50", Font6Bold))
                {
                    Border = PdfPCell.NO_BORDER,
                    BorderWidthTop = 1,
                    BorderWidthBottom = 0.5f,
                    Padding = PaddingCell,
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                PMLTable.AddCell(new PdfPCell(new Phrase("100", Font6Bold))
                {
                    Border = PdfPCell.NO_BORDER,
                    BorderWidthTop = 1,
                    BorderWidthBottom = 0.5f,
                    Padding = PaddingCell,
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                PMLTable.AddCell(new PdfPCell(new Phrase("200", Font6Bold))
                {
                    Border = PdfPCell.NO_BORDER,
                    BorderWidthTop = 1,
                    BorderWidthBottom = 0.5f,
                    Padding = PaddingCell,
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                PMLTable.AddCell(new PdfPCell(new Phrase("500", Font6Bold))
                {
                    Border = PdfPCell.NO_BORDER,
                    BorderWidthTop = 1,
                    BorderWidthBottom = 0.5f,
                    Padding = PaddingCell,
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                PMLTable.AddCell(new PdfPCell(new Phrase("1000", Font6Bold))
                {
                    Border = PdfPCell.NO_BORDER,
                    BorderWidthTop = 1,
                    BorderWidthBottom = 0.5f,
                    Padding = PaddingCell,
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                PMLTable.AddCell(new PdfPCell(new Phrase("1500", Font6Bold))
                {
                    Border = PdfPCell.NO_BORDER,
                    BorderWidthTop = 1,
                    BorderWidthBottom = 0.5f,
                    Padding = PaddingCell,
                    HorizontalAlignment = Element.ALIGN_CENTER
                });
                PMLTable.AddCell(new PdfPCell(new Phrase("2500", Font6Bold))
                {
                    Border = PdfPCell.NO_BORDER,
                    BorderWidthTop = 1,
                    BorderWidthBottom = 0.5f,
                    Padding = PaddingCell,
                    HorizontalAlignment = Element.ALIGN_CENTER
                });

                // One row per entry in Pml_zonas, in list order; with an empty list, only the
                // header row is drawn.
                for (int i = 0; i < dinamicText.Pml_zonas.Count; i++)
                {
                    // The zone name comes from Estado. A bottom rule of width 1 is set only on the
                    // cells of the last row, closing the table; earlier rows have none.
                    PMLTable.AddCell(new PdfPCell(new Phrase(dinamicText.Pml_zonas[i].Estado, Font6))
                    {
                        Border = PdfPCell.NO_BORDER,
                        PaddingTop = PaddingCell,
                        PaddingBottom = PaddingCell,
                        BorderWidthRight = 0.5f,
                        BorderWidthBottom = i == dinamicText.Pml_zonas.Count - 1 ? 1 : 0,
                        HorizontalAlignment = Element.ALIGN_CENTER
                    });
                    // Each period cell takes the entry of Valores whose Anio equals that column's
                    // period, so the columns do not depend on the order of Valores. Values are
                    // printed with plain ToString, without the N formats used in the text
                    // paragraphs.
                    PMLTable.AddCell(new PdfPCell(new Phrase(dinamicText.Pml_zonas[i].Valores.FirstOrDefault(x => x.Anio == 50).Value.ToString(), Font6))
                    {
                        Border = PdfPCell.NO_BORDER,
                        PaddingTop = PaddingCell,
                        PaddingBottom = PaddingCell,
                        BorderWidthBottom = i == dinamicText.Pml_zonas.Count - 1 ? 1 : 0,
                        HorizontalAlignment = Element.ALIGN_RIGHT
                    });
                    PMLTable.AddCell(new PdfPCell(new Phrase(dinamicText.Pml_zonas[i].Valores.FirstOrDefault(x => x.Anio == 100).Value.ToString(), Font6))
                    {
                        Border = PdfPCell.NO_BORDER,
                        PaddingTop = PaddingCell,
                        PaddingBottom = PaddingCell,
                        BorderWidthBottom = i == dinamicText.Pml_zonas.Count - 1 ? 1 : 0,
                        HorizontalAlignment = Element.ALIGN_RIGHT
                    });
                    PMLTable.AddCell(new PdfPCell(new Phrase(dinamicText.Pml_zonas[i].Valores.FirstOrDefault(x => x.Anio == 200).Value.ToString(), Font6))
                    {
                        Border = PdfPCell.NO_BORDER,
                        PaddingTop = PaddingCell,
                        PaddingBottom = PaddingCell,
                        BorderWidthBottom = i == dinamicText.Pml_zonas.Count - 1 ? 1 : 0,
                        HorizontalAlignment = Element.ALIGN_RIGHT
                    });
                    PMLTable.AddCell(new PdfPCell(new Phrase(dinamicText.Pml_zonas[i].Valores.FirstOrDefault(x => x.Anio == 500).Value.ToString(), Font6))
                    {
                        Border = PdfPCell.NO_BORDER,
                        PaddingTop = PaddingCell,
                        PaddingBottom = PaddingCell,
                        BorderWidthBottom = i == dinamicText.Pml_zonas.Count - 1 ? 1 : 0,
                        HorizontalAlignment = Element.ALIGN_RIGHT
                    });
                    PMLTable.AddCell(new PdfPCell(new Phrase(dinamicText.Pml_zonas[i].Valores.FirstOrDefault(x => x.Anio == 1000).Value.ToString(), Font6))
                    {
                        Border = PdfPCell.NO_BORDER,
                        PaddingTop = PaddingCell,
                        PaddingBottom = PaddingCell,
                        BorderWidthBottom = i == dinamicText.Pml_zonas.Count - 1 ? 1 : 0,
                        HorizontalAlignment = Element.ALIGN_RIGHT
                    });
                    PMLTable.AddCell(new PdfPCell(new Phrase(dinamicText.Pml_zonas[i].Valores.FirstOrDefault(x => x.Anio == 1500).Value.ToString(), Font6))
                    {
                        Border = PdfPCell.NO_BORDER,
                        PaddingTop = PaddingCell,
                        PaddingBottom = PaddingCell,
                        BorderWidthBottom = i == dinamicText.Pml_zonas.Count - 1 ? 1 : 0,
                        HorizontalAlignment = Element.ALIGN_RIGHT
                    });
                    // Last period column, which also closes each row at eight cells, the table's
                    // column count.
                    PMLTable.AddCell(new PdfPCell(new Phrase(dinamicText.Pml_zonas[i].Valores.FirstOrDefault(x => x.Anio == 2500).Value.ToString(), Font6))
                    {
                        Border = PdfPCell.NO_BORDER,
                        PaddingTop = PaddingCell,
                        PaddingBottom = PaddingCell,
                        BorderWidthBottom = i == dinamicText.Pml_zonas.Count - 1 ? 1 : 0,
                        HorizontalAlignment = Element.ALIGN_RIGHT
                    });
                }

                // The table is appended after the intro sentence and caption, so all three render
                // as one block.
                paragraph.Add(PMLTable);
                paragraph.SetLeading(1f, 1f);
                return paragraph;

            }
        }

    }
}
