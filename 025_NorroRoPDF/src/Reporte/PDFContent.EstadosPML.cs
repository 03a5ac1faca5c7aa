/*
 * Builds the portfolio evaluation sections of the PDF report: a per-state table of insured sums,
 * the PML and return-period definitions with a table of ruin probabilities and a chart, the
 * 200-year PML summary with a table of PML per return period, and the lead-in text for the PML
 * curve figures. Each property getter builds fresh iTextSharp elements from the shared dinamicText
 * data. Text templates use "?" markers, and each is paired with a chunk list passed to BuildString
 * in the same order as its markers. Several getters read or advance the shared indice_tabla and
 * indice_figura counters, so the order in which the properties are read fixes the table and figure
 * numbers printed in the document.
 */
using iTextSharp.text;
using iTextSharp.text.pdf;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace NorroRo.PDF.Reporte
{
    public partial class PDFContent
    {

        #region Parrafos
        public Paragraph Table_3
        {
            get
            {
                // Each read of this property advances indice_tabla once, so reading it twice gives
                // two captions with different table numbers.
                var Parrafo_27 = new Paragraph();
                var P2_titulo = "? Distribución de registros evaluados, sumas y promedio de asegurables de la Cartera.";
                // The caption uses the counter's current value and then advances it through the
                // post-increment: if indice_tabla is 4, the caption reads "Tabla 4" and the
                // counter becomes 5.
                Parrafo_27.Add(BuildString(P2_titulo, Font9, new List<Chunk>() { new Chunk("Tabla " + (indice_tabla++).ToString(), Font9Bold) }, Element.ALIGN_CENTER));
                // A single-space paragraph in the small font serves as a short vertical gap
                // between the caption and the table.
                Parrafo_27.Add(new Paragraph(" ", Font7));

                // The nine columns are Clave, Estado and seven more; the two fixed header cells
                // below fill only two of them.
                var table2 = new PdfPTable(9);
                table2.WidthPercentage = 100;
                table2.ExtendLastRow = false;
                // HeaderRows = 1 makes iTextSharp repeat the first row at the top of each page
                // when the table breaks across pages.
                table2.HeaderRows = 1;
                // The widths are relative, not absolute: they sum to 22, so a width-2 column takes
                // 2/22 of the page width because WidthPercentage is 100.
                table2.SetWidths(new float[] { 2, 3, 2, 3, 2, 3, 2, 3, 2 });

                table2.AddCell(new PdfPCell(new Phrase("Clave", Font7Bold)) { BorderWidthTop = 1, BorderWidthLeft = 0, BorderWidthRight = 0, HorizontalAlignment = Element.ALIGN_CENTER });
                table2.AddCell(new PdfPCell(new Phrase("Estado", Font7Bold)) { BorderWidthTop = 1, BorderWidthLeft = 0, BorderWidthRight = 1, HorizontalAlignment = Element.ALIGN_CENTER });

                // PdfPTable fills cells row by row, so AddHeaderTable has to add exactly seven
                // cells to close the nine-cell header row. Otherwise the data cells below would
                // shift into the header.
                AddHeaderTable(ref table2);

                var paddingTop = 3f;
                // With an empty SumasAsegurables list, the table holds only the header row and the
                // total row.
                for (var i = 0; i < dinamicText.sumasAsegurables.SumasAsegurables.Count; i++)
                {

                    table2.AddCell(new PdfPCell(new Phrase(dinamicText.sumasAsegurables.SumasAsegurables[i].CVE, Font7)) { Border = Rectangle.NO_BORDER, PaddingTop = paddingTop, PaddingBottom = paddingTop, HorizontalAlignment = Element.ALIGN_CENTER });
                    // The right border on the Estado cell draws the vertical rule that separates
                    // the key columns from the numeric columns in every row.
                    table2.AddCell(new PdfPCell(new Phrase(dinamicText.sumasAsegurables.SumasAsegurables[i].Estado, Font7)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1, PaddingTop = paddingTop, PaddingBottom = paddingTop, HorizontalAlignment = Element.ALIGN_CENTER });
                    // AddBody has to add the other seven cells of the row for this entry, keeping
                    // the grid aligned at nine cells per row.
                    AddBody(ref table2, dinamicText.sumasAsegurables.SumasAsegurables[i]);
                }
                // The total row begins with an empty cell under Clave and a "Total" label under
                // Estado. Their bottom borders start the closing rule, and AddFooterTable supplies
                // the seven remaining cells.
                table2.AddCell(new PdfPCell(new Phrase("", Font6)) { Border = Rectangle.NO_BORDER, PaddingTop = paddingTop, PaddingBottom = paddingTop, BorderWidthBottom = 1, HorizontalAlignment = Element.ALIGN_CENTER });
                table2.AddCell(new PdfPCell(new Phrase("Total", Font6Bold)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1, PaddingTop = paddingTop, PaddingBottom = paddingTop, BorderWidthBottom = 1, HorizontalAlignment = Element.ALIGN_CENTER });

                AddFooterTable(ref table2);
                Parrafo_27.Add(table2);
                // SetLeading(1, 1) sets line spacing to a fixed 1 point plus 1 times the font
                // size.
                Parrafo_27.SetLeading(1, 1);
                return Parrafo_27;
            }
        }

        #region 8
        public Paragraph Parrafo_10
        {
            get
            {
                // Contenido collects the whole section, while Parrafo_28 is recreated for each
                // justified block so that each keeps its own alignment and leading.
                var Contenido = new Paragraph();
                var Parrafo_28 = new Paragraph();
                Contenido.Add(new Paragraph("Definiciones:", Font10));
                Contenido.Add(new Paragraph(" ", Font10));
                var P3 = new Phrase();
                P3.Add(new Chunk("Pérdida máxima probable (PML): ", Font10Bold));
                P3.Add(new Chunk("es un estimador de las pérdidas que podrían acontecer después de un evento catastrófico. Usualmente se define como la pérdida asociada a un periodo de retorno predeterminado.", Font10));
                Parrafo_28.Add(P3);
                Parrafo_28.Alignment = Element.ALIGN_JUSTIFIED;
                Parrafo_28.SetLeading(1, 1);
                Contenido.Add(Parrafo_28);

                Parrafo_28 = new Paragraph();
                P3 = new Phrase();
                Contenido.Add(new Paragraph(" ", Font10));
                P3.Add(new Chunk("Periodo de retorno: ", Font10Bold));
                P3.Add(new Chunk("Indica el tiempo promedio que debe transcurrir para que se exceda un valor de pérdida dado. El PML, de acuerdo con su definición, representa de la magnitud de las pérdidas probablemente excedidas en una cartera expuesta a la ocurrencia de un fenómeno natural extraordinario durante un lapso de tiempo. Al asociar el PML a un periodo de retorno de Tr años; que es una excedencia cada Tr años; se produce un riesgo tolerable, y aun cuando no puede saberse el instante de ocurrencia del próximo evento, sí es posible determinar la probabilidad de que en los próximos Te años (lapso de exposición) ocurra al menos un evento con pérdidas superiores al valor del PML, es decir, lo que en análisis probabilista se conoce como la “probabilidad de ruina”, PR.", Font10));
                Parrafo_28.Add(P3);
                Parrafo_28.Alignment = Element.ALIGN_JUSTIFIED;
                Parrafo_28.SetLeading(1, 1);
                Contenido.Add(Parrafo_28);

                Contenido.Add(new Paragraph(" ", Font10));
                Contenido.Add(new Paragraph(" ", Font7));

                Parrafo_28 = new Paragraph();
                var P4 = "?, se muestra la información correspondiente a la ?. ";
                // This sentence names the current table number without advancing indice_tabla. The
                // two chunks fill the two "?" markers in order.
                var list = new List<Chunk> { new Chunk("Tabla " + indice_tabla.ToString(), Font9Bold), new Chunk("probabilidad de ruina ", Font9Bold) };
                Parrafo_28.Add(BuildString(P4, Font9, list, Element.ALIGN_JUSTIFIED));
                Contenido.Add(Parrafo_28);

                Contenido.Add(new Paragraph(" ", Font7));


                var table2 = new PdfPTable(5);
                table2.WidthPercentage = 100;
                table2.ExtendLastRow = false;
                // The five header cells below form one row, and HeaderRows marks the first two
                // rows as the repeating header.
                table2.HeaderRows = 2;
                table2.SetWidths(new float[] { 1, 1, 1, 1, 1 });

                table2.AddCell(new PdfPCell(new Phrase("Periodo de Retorno", Font8Bold)) { Padding = 3, BorderWidthTop = 0, BorderWidthLeft = 0, BorderWidthRight = .5f, BorderWidthBottom = .5f, HorizontalAlignment = Element.ALIGN_CENTER });
                table2.AddCell(new PdfPCell(new Phrase("PML Total %", Font8Bold)) { Padding = 3, BorderWidthTop = 0, BorderWidthRight = 0, BorderWidthLeft = 0, BorderWidthBottom = .5f, HorizontalAlignment = Element.ALIGN_CENTER });
                table2.AddCell(new PdfPCell(new Phrase("50", Font8Bold)) { Padding = 3, BorderWidthTop = 0, BorderWidthRight = 0, BorderWidthLeft = 0, BorderWidthBottom = .5f, HorizontalAlignment = Element.ALIGN_CENTER });
                table2.AddCell(new PdfPCell(new Phrase("150", Font8Bold)) { Padding = 3, BorderWidthTop = 0, BorderWidthRight = 0, BorderWidthLeft = 0, BorderWidthBottom = .5f, HorizontalAlignment = Element.ALIGN_CENTER });
                table2.AddCell(new PdfPCell(new Phrase("500", Font8Bold)) { Padding = 3, BorderWidthTop = 0, BorderWidthRight = 0, BorderWidthLeft = 0, BorderWidthBottom = .5f, HorizontalAlignment = Element.ALIGN_CENTER });

                // Each probabilidad_Ruina entry yields one row of five cells, which matches the
                // five-column grid.
                for (var i = 0; i < dinamicText.probabilidad_Ruina.Count; i++)
                {

                    // The bottom border is 1 only on the last row, which closes the table with a
                    // rule. An empty list gives no closing rule.
                    table2.AddCell(new PdfPCell(new Phrase(dinamicText.probabilidad_Ruina[i].Anio.ToString("N0"), Font8)) { Padding = 3, BorderWidthTop = 0, BorderWidthLeft = 0, BorderWidthRight = .5f, BorderWidthBottom = i == dinamicText.probabilidad_Ruina.Count - 1 ? 1 : 0, HorizontalAlignment = Element.ALIGN_CENTER });
                    // The "P2" format multiplies by 100 and prints two decimals with the culture's
                    // percent sign: 0.0123 prints as about "1.23 %".
                    table2.AddCell(new PdfPCell(new Phrase(dinamicText.probabilidad_Ruina[i].PMLTotal.ToString("P2"), Font8)) { Padding = 3, BorderWidthTop = 0f, BorderWidthRight = 0f, BorderWidthLeft = 0f, BorderWidthBottom = i == dinamicText.probabilidad_Ruina.Count - 1 ? 1 : 0, HorizontalAlignment = Element.ALIGN_CENTER });
                    table2.AddCell(new PdfPCell(new Phrase(dinamicText.probabilidad_Ruina[i].Get50.ToString("P2"), Font8)) { Padding = 3, BorderWidthTop = 0f, BorderWidthRight = 0f, BorderWidthLeft = 0f, BorderWidthBottom = i == dinamicText.probabilidad_Ruina.Count - 1 ? 1 : 0, HorizontalAlignment = Element.ALIGN_CENTER });
                    table2.AddCell(new PdfPCell(new Phrase(dinamicText.probabilidad_Ruina[i].Get150.ToString("P2"), Font8)) { Padding = 3, BorderWidthTop = 0f, BorderWidthRight = 0f, BorderWidthLeft = 0f, BorderWidthBottom = i == dinamicText.probabilidad_Ruina.Count - 1 ? 1 : 0, HorizontalAlignment = Element.ALIGN_CENTER });
                    table2.AddCell(new PdfPCell(new Phrase(dinamicText.probabilidad_Ruina[i].Get500.ToString("P2"), Font8)) { Padding = 3, BorderWidthTop = 0f, BorderWidthRight = 0f, BorderWidthLeft = 0f, BorderWidthBottom = i == dinamicText.probabilidad_Ruina.Count - 1 ? 1 : 0, HorizontalAlignment = Element.ALIGN_CENTER });
                }

                Contenido.Add(table2);

                Contenido.Add(new Paragraph(" ", Font10));

                // The direct cast throws InvalidCastException if GraficaPML_PQ is not a
                // MemoryStream. ToArray copies the whole buffer whatever the stream's current
                // position.
                var ms = (MemoryStream)dinamicText.GraficaPML_PQ;
                var imagen = iTextSharp.text.Image.GetInstance(ms.ToArray());
                float newWidth = 0f;
                // The chart is scaled to a target height of 500 with the width kept in proportion,
                // then both are halved. For an 800 by 600 image, heightPercent is 500/600 ≈ 0.833,
                // newWidth ≈ 666.7, and the image is drawn at about 333.3 by 250.
                float newHeight = 500f;
                float heightPercent = newHeight / imagen.Height;
                newWidth = imagen.Width * heightPercent;
                imagen.BorderWidth = 0f;
                imagen.ScaleAbsolute(newWidth / 2f, newHeight / 2f);
                imagen.Alignment = (Element.ALIGN_CENTER);

                Paragraph Parrafo_39 = null;
                P4 = "? Gráfica representando las pérdidas para 50,150 y 500 años.";
                // The figure caption takes the current figure number and then advances
                // indice_figura by one.
                Parrafo_39 = BuildString(P4, Font9, new List<Chunk> { new Chunk($"Figura {indice_figura++}", Font9Bold) }, Element.ALIGN_JUSTIFIED);

                // The chart and its caption sit as two borderless, centered rows of a one-column
                // table, which stacks the caption directly under the image.
                var table = new PdfPTable(1);
                var imageCell = new PdfPCell(imagen);
                var paradesc = new PdfPCell(Parrafo_39);
                imageCell.HorizontalAlignment = Element.ALIGN_CENTER; paradesc.HorizontalAlignment = Element.ALIGN_CENTER;
                imageCell.Border = Rectangle.NO_BORDER; paradesc.Border = Rectangle.NO_BORDER;
                table.AddCell(imageCell);
                table.AddCell(paradesc);

                Contenido.Add(table);
                Contenido.Add(new Paragraph(" ", Font10));
                P4 = "Los resultados que se muestran en esta sección corresponden a la evaluación de la Cartera ? proporcionada por ? con fecha de corte al ?.";
                // The comma is appended inside the portfolio-name chunk, so it prints in the same
                // bold red font. The three chunks fill the three markers as portfolio, company and
                // cut-off date.
                Contenido.Add(BuildString(P4, Font10, new List<Chunk> { new Chunk(this.dinamicText.Nombre_Cartera + ",", Font10BoldRed), new Chunk(this.dinamicText.Nombre_Empresa, Font10BoldRed), new Chunk(this.dinamicText.Fecha_Corte, Font10BoldRed) }, Element.ALIGN_JUSTIFIED));
                return Contenido;
            }
        }

        #endregion

        #region 9
        public Paragraph Parrafo_11
        {
            get
            {
                // The summary sentence needs the entry whose Anio is 200. If Pml has no such
                // entry, FirstOrDefault returns the type's default value and the member reads
                // below can fail, so Pml is expected to contain a 200-year entry.
                var PML_200 = dinamicText.Pml.FirstOrDefault((i) => i.Anio == 200);
                var contenido = new Paragraph();
                // The sentence names the current indice_tabla value. The caption added below
                // increments the counter only after using that same value, so the sentence and the
                // caption refer to the same table number. The template has eight "?" markers,
                // matching the eight chunks in order.
                var P4 = "La evaluación de la cartera de ?, arrojó para el PML con ? años de periodo de retorno, una pérdida máxima probable de ? a valores totales, que equivale al ? ? de la suma asegurada total de esta cartera, en tanto que la pérdida máxima probable a valores retenidos resultó de ?, que equivale al ? ? de la suma retenida total de la cartera. La Tabla " + indice_tabla.ToString() + " presenta los PML de la cartera, para nueve periodos de retorno.";
                // The literal "200" chunk has to match the Anio filter above, or the sentence
                // would cite a period that differs from the figures shown.
                var list = new List<Chunk>()
                {
                   new Chunk(dinamicText.Nombre_Empresa, Font10BoldRed),
                   new Chunk("200", Font10BoldRed),
                   new Chunk(DataBuild.FormatNumber(PML_200.PML_Total_Real, this.dinamicText.Moneda), Font10BoldRed),
                   new Chunk(Math.Round( PML_200.PML_Total_P*100,2).ToString("N2"), Font10BoldRed),
                   Por_Ciento,
                   new Chunk(DataBuild.FormatNumber(PML_200.PML_Retenida_Real, this.dinamicText.Moneda), Font10BoldRed),
                   new Chunk(Math.Round( PML_200.PML_Retenida_P*100,2).ToString("N2"), Font10BoldRed),
                   Por_Ciento
                };
                contenido.Add(BuildString(P4, Font10, list, Element.ALIGN_JUSTIFIED));
                contenido.Add(new Paragraph(" ", Font10));
                //table de resultados;
                P4 = "? Pérdida Máxima Probable para distintos periodos de retorno de la cartera ?."; ;
                // The caption also states the currency from dinamicText.Moneda, in the regular
                // font rather than bold.
                contenido.Add(BuildString(P4, Font9, new List<Chunk>() { new Chunk("Tabla " + (indice_tabla++).ToString(), Font9Bold), new Chunk($"(Valores {dinamicText.Moneda.ToString()})", Font9) }, Element.ALIGN_CENTER));
                contenido.Add(new Paragraph(" ", Font7));


                var table2 = new PdfPTable(5);
                table2.WidthPercentage = 100;
                table2.ExtendLastRow = false;
                // The table has a full-width title row and a column-heading row, so HeaderRows = 2
                // repeats both when the table continues on a new page.
                table2.HeaderRows = 2;
                table2.SetWidths(new float[] { 1, 1, 1, 1, 1 });

                // Colspan = 5 makes this one cell fill the entire first row.
                table2.AddCell(new PdfPCell(new Phrase("PML - CARTERA", Font8Bold)) { Padding = 3, BorderWidthTop = 1f, BorderWidthBottom = .5f, BorderWidthLeft = 0f, BorderWidthRight = 0, HorizontalAlignment = Element.ALIGN_CENTER, Colspan = 5 });
                table2.AddCell(new PdfPCell(new Phrase("Periodo de Retorno", Font8Bold)) { Padding = 3, BorderWidthTop = 0, BorderWidthLeft = 0, BorderWidthRight = .5f, BorderWidthBottom = .5f, HorizontalAlignment = Element.ALIGN_CENTER });
                table2.AddCell(new PdfPCell(new Phrase("PML Total", Font8Bold)) { Padding = 3, BorderWidthTop = 0, BorderWidthRight = 0, BorderWidthLeft = 0, BorderWidthBottom = .5f, HorizontalAlignment = Element.ALIGN_CENTER });
                table2.AddCell(new PdfPCell(new Phrase("PML Total %", Font8Bold)) { Padding = 3, BorderWidthTop = 0, BorderWidthRight = 0, BorderWidthLeft = 0, BorderWidthBottom = .5f, HorizontalAlignment = Element.ALIGN_CENTER });
                table2.AddCell(new PdfPCell(new Phrase("PML Retenida", Font8Bold)) { Padding = 3, BorderWidthTop = 0, BorderWidthRight = 0, BorderWidthLeft = 0, BorderWidthBottom = .5f, HorizontalAlignment = Element.ALIGN_CENTER });
                table2.AddCell(new PdfPCell(new Phrase("PML Retenida %", Font8Bold)) { Padding = 3, BorderWidthTop = 0, BorderWidthRight = 0, BorderWidthLeft = 0, BorderWidthBottom = .5f, HorizontalAlignment = Element.ALIGN_CENTER });

                for (var i = 0; i < dinamicText.Pml.Count; i++)
                {

                    // As in the ruin table, only the last row gets a bottom border of 1. With an
                    // empty Pml list, the lookup above has already required a 200-year entry.
                    table2.AddCell(new PdfPCell(new Phrase(dinamicText.Pml[i].Anio.ToString(), Font8)) { Padding = 3, BorderWidthTop = 0, BorderWidthLeft = 0, BorderWidthRight = .5f, BorderWidthBottom = i == dinamicText.Pml.Count - 1 ? 1 : 0, HorizontalAlignment = Element.ALIGN_CENTER });
                    // PML_Total and PML_Retenida go straight into a Phrase, so they are
                    // preformatted strings. The percentage columns are numbers formatted here with
                    // "P2".
                    table2.AddCell(new PdfPCell(new Phrase(dinamicText.Pml[i].PML_Total, Font8)) { Padding = 3, BorderWidthTop = 0, BorderWidthRight = 0, BorderWidthLeft = 0, BorderWidthBottom = i == dinamicText.Pml.Count - 1 ? 1 : 0, HorizontalAlignment = Element.ALIGN_CENTER });
                    table2.AddCell(new PdfPCell(new Phrase(dinamicText.Pml[i].PML_Total_P.ToString("P2"), Font8)) { Padding = 3, BorderWidthTop = 0f, BorderWidthRight = 0f, BorderWidthLeft = 0f, BorderWidthBottom = i == dinamicText.Pml.Count - 1 ? 1 : 0, HorizontalAlignment = Element.ALIGN_CENTER });
                    table2.AddCell(new PdfPCell(new Phrase(dinamicText.Pml[i].PML_Retenida, Font8)) { Padding = 3, BorderWidthTop = 0f, BorderWidthRight = 0f, BorderWidthLeft = 0f, BorderWidthBottom = i == dinamicText.Pml.Count - 1 ? 1 : 0, HorizontalAlignment = Element.ALIGN_CENTER });
                    table2.AddCell(new PdfPCell(new Phrase(dinamicText.Pml[i].PML_Retenida_P.ToString("P2"), Font8)) { Padding = 3, BorderWidthTop = 0f, BorderWidthRight = 0f, BorderWidthLeft = 0f, BorderWidthBottom = i == dinamicText.Pml.Count - 1 ? 1 : 0, HorizontalAlignment = Element.ALIGN_CENTER });
                }

                contenido.Add(table2);
                contenido.SetLeading(1, 1);
                return contenido;
            }
        }

        public Paragraph Parrafo_12
        {
            get
            {
                var Parrafo_17 = new Paragraph();
                // The text names the current figure number and the one after it without advancing
                // indice_figura. If indice_figura is 3, it reads "Figura 3 y Figura 4".
                var P4 = "En la Figura " + indice_figura.ToString() + " y Figura " + (indice_figura + 1).ToString() + " se presentan las curvas de PML Total y Retenido, obtenidos en las evaluaciones de las carteras de ? ?, en valor total y en porcentaje.";
                var list = new List<Chunk>();
                list.Add(new Chunk(dinamicText.Nombre_Empresa, Font10BoldRed));
                // The two chunks fill the "? ?" markers in order: company name, then portfolio
                // name.
                list.Add(new Chunk(dinamicText.Nombre_Cartera, Font10BoldRed));
                Parrafo_17 = BuildString(P4, Font10, list, Element.ALIGN_JUSTIFIED);
                Parrafo_17.SetLeading(1, 1);
                return Parrafo_17;
            }
        }
        #endregion
        #endregion

    }
}
