/*
 * Builds the parts of the portfolio report that show the premium standard deviation and the
 * top-ranked policies and records, each as an iTextSharp Paragraph holding a sentence, a numbered
 * caption and a table. The properties read their figures from dinamicText and share the
 * indice_tabla counter. Each getter that writes a caption advances the counter by one, so the
 * order in which the getters are read sets the table numbers, and reading one twice uses up two
 * numbers. Sentences that mix text and values go through BuildString, which swaps each '?' in a
 * template for the next Chunk in a list so each value keeps its own font.
 */
using iTextSharp.text;
using iTextSharp.text.pdf;

namespace NorroRo.PDF.Reporte
{
    public partial class PDFContent
    {
        /// <summary>
        /// Returns a new paragraph each time it is read: an intro sentence, a spacer, the numbered
        /// caption and a three-column table. Because the caption uses indice_tabla++, every read
        /// uses up one table number.
        /// </summary>
        public Paragraph Parrafo_15
        {
            get
            {
                Paragraph text = new Paragraph();
                text.Add(new Paragraph("La desviación estándar correspondiente a las primas total y retenida de la cartera, se muestra en la siguiente tabla.", Font10));
                text.Add(new Paragraph(" ", Font10));
                string sentence = "? Desviación estándar de la cartera.";
                // The template starts with '?', so BuildString skips the empty first piece and the
                // "Tabla N" chunk comes first. The counter is read before it is incremented: with
                // indice_tabla at 3 the caption reads "Tabla 3" and the counter becomes 4.
                text.Add(BuildString(sentence, Font9, new System.Collections.Generic.List<Chunk>() { new Chunk("Tabla " + indice_tabla++.ToString(), Font9Bold) }, Element.ALIGN_CENTER));
                
                
                text.Add(new Paragraph(" ", Font7));
                // HeaderRows = 1 makes the first row, the merged portfolio-name cell, the header
                // that iTextSharp repeats if the table splits across pages. ExtendLastRow = false
                // keeps the last row at its natural height instead of stretching it to the bottom
                // of the page.
                PdfPTable table = new PdfPTable(3)
                {
                    ExtendLastRow = false,
                    HeaderRows = 1,
                };
                float padding = 3;

                sentence = "Cartera ?";
                // Only the portfolio name uses the red bold font; the word before it stays bold
                // black.
                Paragraph name = BuildString(sentence, Font9Bold, new System.Collections.Generic.List<Chunk>() { new Chunk(dinamicText.Nombre_Cartera, Font9BoldRed) }, Element.ALIGN_CENTER);
                // Colspan = 3 makes this one cell fill the whole first row. Border = NO_BORDER
                // turns every side off, and the width-1 top and bottom values then draw only those
                // two rules around the name.
                table.AddCell(new PdfPCell(name) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 1, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER, Colspan = 3 });

                // The second row is the column heading. The empty corner cell carries the 0.5
                // right rule that, repeated on the first cell of each row, draws the vertical line
                // between labels and values.
                table.AddCell(new PdfPCell(new Phrase(" ", Font9)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Total", Font9)) { Border = Rectangle.NO_BORDER,  BorderWidthBottom = 0.5f ,Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Retenida", Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });

                table.AddCell(new PdfPCell(new Phrase("Pérdida Anual Esperada", Font9)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_LEFT });
                // C0 formats with the current culture's currency symbol and no decimals, so
                // 1234567.6 becomes "$1,234,568" under a culture that uses "$" and comma grouping.
                // The deviation values below are already strings and are placed as given.
                table.AddCell(new PdfPCell(new Phrase(dinamicText.sumasAsegurables.Totales.PR_T_Real.ToString("C0"), Font9)) { Border = Rectangle.NO_BORDER, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(dinamicText.sumasAsegurables.Totales.PR_R_Real.ToString("C0"), Font9)) { Border = Rectangle.NO_BORDER, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });

                // Only this last row gives all three cells a 0.5 bottom rule, which closes the
                // table.
                table.AddCell(new PdfPCell(new Phrase("Desviación Estándar", Font9)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 0.5f, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_LEFT });
                table.AddCell(new PdfPCell(new Phrase(dinamicText.desviacion.Total, Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase(dinamicText.desviacion.Retenida, Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });

                text.Add(table);

                return text;
            }
        }

        /// <summary>
        /// Has the same layout as Parrafo_16_Incisos but takes its data from dinamicText.top and is
        /// keyed by policy number. Both properties advance indice_tabla, so the order they are read
        /// in sets their table numbers.
        /// </summary>
        public Paragraph Parrafo_16_Polizas
        {
            get
            {
                Paragraph text = new Paragraph();
                // The sentence names the table with indice_tabla before the caption below
                // increments it, so the body text and the caption agree. At 5, both say "Tabla 5"
                // and the counter ends at 6. Moving the caption above this line would make the two
                // numbers differ by one.
                string sentence = "El ranking de los ? registros que tuvieron la mayor aportación a la prima total de la cartera, se presenta en la Tabla " + indice_tabla.ToString() + ", en conjunto suman ? de prima asegurada y ? de prima retenida, este monto equivale al ? ? del valor total de la prima retenida de esa cartera.";

                System.Collections.Generic.List<Chunk> values = new System.Collections.Generic.List<Chunk>();
                values.Add(new Chunk(dinamicText.top.items.Count.ToString(), Font10Bold));
                values.Add(new Chunk(dinamicText.top.Total, Font10BoldRed));
                values.Add(new Chunk(dinamicText.top.Retenida, Font10BoldRed));
                // N2 gives two decimals with the culture's group separators.
                values.Add(new Chunk(dinamicText.top.Porcentaje.ToString("N2"), Font10BoldRed));
                values.Add(Por_Ciento); // % sign
                // The template has five '?' and gets five chunks, in this order: count, total,
                // retained, percentage, then the percent sign. That puts the sign right after the
                // number, as in "12.34 %".
                text.Add(BuildString(sentence, Font10, values, Element.ALIGN_JUSTIFIED));

                text.Add(new Paragraph(" ", Font10));

                sentence = "? Top ? de pólizas con mayor monto en prima retenida de la cartera";

                // The template has two placeholders and gets two chunks: the table label, then the
                // item count in regular weight.
                text.Add(BuildString(sentence, Font9, new System.Collections.Generic.List<Chunk>() { new Chunk("Tabla " + indice_tabla++.ToString(), Font9Bold), new Chunk(dinamicText.top.items.Count.ToString(), Font9) }, Element.ALIGN_CENTER));

                text.Add(new Paragraph(" ", Font7));
                text.Add(new Paragraph(" ", Font7));

                // WidthPercentage = 100 stretches the table to the full text width. HeaderRows = 1
                // repeats the column titles on every page the ranking spans.
                PdfPTable table = new PdfPTable(7)
                {
                    ExtendLastRow = false,
                    HeaderRows = 1,
                    WidthPercentage = 100

                };

                float[] widths;
                widths = new float[]{
                        3,
                        3,
                        1,
                        3,
                        1,
                        2,
                        2
                        };

                // SetWidths takes one relative weight per column, so the array needs exactly seven
                // entries. The weights sum to 15, so the policy column gets 3/15, a fifth of the
                // table, and Pisos and Uso get 1/15 each.
                table.SetWidths(widths);
                float padding = 3;

                // Header cells carry a top rule of 1 and a bottom rule of 0.5. Only the first cell
                // gets a right rule, which matches the divider drawn on the first cell of each
                // data row.
                table.AddCell(new PdfPCell(new Phrase("Póliza", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, BorderWidthRight = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Zona", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Pisos", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Tipo Estructural", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Uso", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Prima Total", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Prima Retenida", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });

                // Adds one row per ranked item, in list order. If the list is empty, only the
                // header row is emitted and the table gets no closing rule.
                for (int i = 0; i < dinamicText.top.items.Count; i++)
                {
                    // The bottom rule is 1 only on the last row (index Count - 1) and 0 elsewhere,
                    // so the rows run without separators and one thick line closes the table. The
                    // Zona column is filled from Estado.
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.top.items[i].Num_Poliza, Font9)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 0.5f, BorderWidthBottom = i == dinamicText.top.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.top.items[i].Estado, Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = i == dinamicText.top.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.top.items[i].Num_Pisos, Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = i == dinamicText.top.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.top.items[i].Tipo_Construc, Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = i == dinamicText.top.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.top.items[i].Uso_Inmueb, Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = i == dinamicText.top.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                    // Premiums use C2, which gives two decimals and the culture's currency symbol,
                    // unlike the whole-unit C0 used in Parrafo_15.
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.top.items[i].Total.ToString("C2"), Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = i == dinamicText.top.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.top.items[i].Retenida.ToString("C2"), Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = i == dinamicText.top.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                }

                text.Add(table);

                return text;
            }
        }

        /// <summary>
        /// Builds the same sentence, caption and seven-column table as Parrafo_16_Polizas, but from
        /// dinamicText.topIncisos, with Num_Reg in the first column.
        /// </summary>
        public Paragraph Parrafo_16_Incisos
        {
            
            get
            {

                Paragraph text = new Paragraph();
                // As in the policy version, the table number here must be read before the
                // caption's increment so that both show the same number.
                string sentence = "El ranking de los ? incisos que tuvieron la mayor aportación a la prima total de la cartera, se presenta en la Tabla " + indice_tabla.ToString() + ", en conjunto suman ? de prima asegurada y ? de prima retenida, este monto equivale al ? ? del valor total de la prima retenida de esa cartera.";

                System.Collections.Generic.List<Chunk> values = new System.Collections.Generic.List<Chunk>();
                values.Add(new Chunk(dinamicText.topIncisos.items.Count.ToString(), Font10Bold));
                values.Add(new Chunk(dinamicText.topIncisos.Total, Font10BoldRed));
                values.Add(new Chunk(dinamicText.topIncisos.Retenida, Font10BoldRed));
                values.Add(new Chunk(dinamicText.topIncisos.Porcentaje.ToString("N2"), Font10BoldRed));
                values.Add(Por_Ciento); // % sign
                text.Add(BuildString(sentence, Font10, values, Element.ALIGN_JUSTIFIED));

                text.Add(new Paragraph(" ", Font10));

                sentence = "? Top ? de incisos con mayor monto en prima retenida de la cartera";

                text.Add(BuildString(sentence, Font9, new System.Collections.Generic.List<Chunk>() { new Chunk("Tabla " + indice_tabla++.ToString(), Font9Bold), new Chunk(dinamicText.topIncisos.items.Count.ToString(), Font9) }, Element.ALIGN_CENTER));

                text.Add(new Paragraph(" ", Font7));
                text.Add(new Paragraph(" ", Font7));

                PdfPTable table = new PdfPTable(7)
                {
                    ExtendLastRow = false,
                    HeaderRows = 1,
                    WidthPercentage = 100

                };

                float[] widths;
                // The first weight is 2 rather than 3, so the record-number column takes 2/14 of
                // the width instead of 3/15.
                widths = new float[]{
                        2,
                        3,
                        1,
                        3,
                        1,
                        2,
                        2
                        };

                table.SetWidths(widths);
                float padding = 3;

                table.AddCell(new PdfPCell(new Phrase("Número de registro", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, BorderWidthRight = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Zona", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Pisos", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Tipo Estructural", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Uso", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Prima Total", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                table.AddCell(new PdfPCell(new Phrase("Prima Retenida", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthTop = 1, BorderWidthBottom = 0.5f, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });

                for (int i = 0; i < dinamicText.topIncisos.items.Count; i++)
                {
                    // Uses the same last-row rule as the policy table: only index Count - 1 gets a
                    // bottom border of 1.
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.topIncisos.items[i].Num_Reg, Font9)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 0.5f, BorderWidthBottom = i == dinamicText.topIncisos.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.topIncisos.items[i].Estado, Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = i == dinamicText.topIncisos.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.topIncisos.items[i].Num_Pisos, Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = i == dinamicText.topIncisos.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.topIncisos.items[i].Tipo_Construc, Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = i == dinamicText.topIncisos.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.topIncisos.items[i].Uso_Inmueb, Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = i == dinamicText.topIncisos.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.topIncisos.items[i].Total.ToString("C2"), Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = i == dinamicText.topIncisos.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                    table.AddCell(new PdfPCell(new Phrase(dinamicText.topIncisos.items[i].Retenida.ToString("C2"), Font9)) { Border = Rectangle.NO_BORDER, BorderWidthBottom = i == dinamicText.topIncisos.items.Count - 1 ? 1 : 0, Padding = padding, HorizontalAlignment = Element.ALIGN_CENTER });
                }

                text.Add(table);

                return text;
            }
        }

        /// <summary>
        /// Splits a template on '?' and interleaves the text pieces, set in the given font, with
        /// the chunks in values, so inserted values keep their own fonts. As a result a template
        /// cannot contain a literal question mark. values needs at least as many chunks as there
        /// are '?', or the List indexer throws ArgumentOutOfRangeException; extra chunks are
        /// ignored.
        /// </summary>
        Paragraph BuildString(string originalString, Font font, System.Collections.Generic.List<Chunk> values, int format = Element.ALIGN_JUSTIFIED)
        {
            Paragraph paragraph = new Paragraph();
            string[] Split = originalString.Split('?');
            // A template with no '?' gives one piece. The else branch then returns the plain
            // string with a fixed leading of 1 and no alignment, so format is not applied there.
            if (Split.Length > 1)
            {

                // With n placeholders, Split has n + 1 pieces and limit is n - 1, so a value
                // follows every piece except the last. For "Cartera ?" the pieces are "Cartera "
                // and "", and limit is 0. At i = 0 the loop adds the text and then values[0]; at i
                // = 1 it skips the empty piece and adds nothing.
                int limit = Split.Length - 2;
                int indx = 0;
                for (int i = 0; i < Split.Length; i++)
                {
                    // Empty pieces come from a '?' at the start, at the end, or doubled. They are
                    // skipped to avoid empty chunks, but the value that follows them is still
                    // inserted.
                    if (!string.IsNullOrEmpty(Split[i]))
                    {
                        Chunk chunk_Text = new Chunk(Split[i], font);
                        paragraph.Add(chunk_Text);
                    }
                    if (indx <= limit)
                    {
                        paragraph.Add(values[indx++]);
                    }
                }

                paragraph.Alignment = format;
                
                // KeepTogether asks iTextSharp not to split this paragraph across pages.
                paragraph.KeepTogether = true;
                // SetLeading(1, 1) sets the line spacing to 1 point plus 1 times the largest font
                // size on the line.
                paragraph.SetLeading(1, 1);

                return paragraph;
            }
            else
                return new Paragraph(originalString, font) { Leading = 1f };
        }
    }
}
