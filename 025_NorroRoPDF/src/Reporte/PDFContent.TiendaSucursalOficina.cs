/*
 * Builds the report sections that describe how a portfolio splits by the TIENDA, SUCURSAL and
 * OFICINA groupings from dinamicText.OtrosConceptos. Each property returns one iTextSharp
 * Paragraph that holds narrative text, a centered caption and a table. Values are dropped into the
 * '?' marks of a template through BuildString. The shared indice_tabla counter is read for the
 * narrative and then post-incremented in the caption, so each property consumes exactly one table
 * number and the order the properties are read decides the numbering. The table rows come from the
 * Add*Table helpers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using iTextSharp.text;
using iTextSharp.text.pdf;
using NorroRo.Common.PDF;

namespace NorroRo.PDF.Reporte
{
    public partial class PDFContent
    {
        /// <summary>
        /// Retained-premium section for the TIENDA grouping. It expects an entry named "TIENDA"
        /// with at least two SumasAsegurables items. A missing entry makes prima null, so the next
        /// line throws. Fewer than two items makes DataList[1] throw.
        /// </summary>
        public Paragraph Parrafo_Tienda_Prima
        {
            get
            {
                var prima = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "TIENDA");
                // Sorts largest retained premium first, so DataList[0] and DataList[1] are the top
                // two contributors named in the text, and the table rows come out in the same
                // order. OrderByDescending is stable, so tied items keep their stored order.
                var DataList = prima.SumasAsegurables.OrderByDescending(i => i.PR_R_Real).ToList();
                Paragraph Parrafo = new();
                // The template has five '?' marks and MyChunkOption has five chunks in matching
                // order; adding or removing a mark means changing the list to match. The table
                // number is read here without incrementing it, so the text cites the same number
                // the caption prints below.
                string Texto = "En la Tabla " + indice_tabla.ToString() + " se muestra la distribución por Tienda de la prima retenida correspondiente a la cartera ?, en dichos elementos se observa que ? y ?; presentan el mayor monto en prima retenida, quienes juntas aportan el ? ? de la prima total retenida de esa cartera.";
                // The fourth chunk is the combined share of the top two entries in the portfolio's
                // total retained premium, rounded and formatted with two decimals and culture
                // group separators. Example: 300 + 200 over a total of 1000 gives 500 / 1000 * 100
                // = 50, shown as "50.00", followed by the Por_Ciento chunk.
                List<Chunk> MyChunkOption = new List<Chunk>() { new Chunk(dinamicText.Nombre_Cartera, Font10BoldRed),
                                                                    new Chunk(DataList[0].Value_Filtro, Font10BoldRed),
                                                                    new Chunk(DataList[1].Value_Filtro, Font10BoldRed),
                                                                    new Chunk(Math.Round((DataList[0].PR_R_Real + DataList[1].PR_R_Real) / dinamicText.sumasAsegurables.Totales.PR_R_Real * 100, 2).ToString("N2"), Font10BoldRed),
                                                                    Por_Ciento
                };
                Parrafo.Add(BuildString(Texto, Font10, MyChunkOption, Element.ALIGN_JUSTIFIED));
                // A single-space paragraph acts as a blank line between the narrative and the
                // caption.
                Parrafo.Add(new Paragraph(" ", Font10));
                //Este es el segundo parrafo, que aparece antes de la tabla
                Texto = "? Distribución por Tienda de la prima de riesgo asegurada y retenida de la cartera ordenados de mayor a menor prima retenida ? ";
                // "Tabla " + indice_tabla++ uses the current number and then advances the counter,
                // so the next section gets the following number.
                MyChunkOption = new List<Chunk>
                            {
                                new Chunk("Tabla " + indice_tabla++, Font9Bold),
                                new Chunk("(Valores " + dinamicText.Moneda.ToString() + ")", Font9)
                            };
                Parrafo.Add(BuildString(Texto, Font9, MyChunkOption, Element.ALIGN_CENTER));
                Parrafo.Add(new Paragraph(" ", Font7));
                PdfPTable table;
                // Five equal columns (each width 2 out of 10, so 20% each). ExtendLastRow = false
                // keeps the last row at its natural height instead of stretching it to the page
                // bottom.
                table = new PdfPTable(5) { WidthPercentage = 100, ExtendLastRow = false };
                table.SetWidths(new float[] { 2, 2, 2, 2, 2 });
                // Cells fill left to right and wrap after five, so this label cell must be added
                // before AddHeaderPrimaTable to take the first column. The helper is then left to
                // fill the other four header cells. The left border width of 0 turns off that
                // side.
                table.AddCell(new PdfPCell(new Phrase(prima.Label, Font8Bold)) { BorderWidthTop = 1, BorderWidthLeft = 0, BorderWidthRight = 1, HorizontalAlignment = Element.ALIGN_CENTER });
                AddHeaderPrimaTable(ref table);
                // Despite the name, this is the top and bottom cell padding of 3 points for body
                // and total rows.
                var fontSize = 3f;
                for (int i = 0; i < DataList.Count; i++)
                {
                    // Border = NO_BORDER first clears every side, then BorderWidthRight = 1 turns
                    // the right side back on, drawing a vertical rule after the label column. The
                    // initializer order matters. Each row starts with this cell, so
                    // AddBodyPrimaTable has to supply exactly four cells to keep rows aligned.
                    table.AddCell(new PdfPCell(new Phrase(DataList[i].Value_Filtro, Font7)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1, PaddingTop = fontSize, PaddingBottom = fontSize, HorizontalAlignment = Element.ALIGN_CENTER });
                    AddBodyPrimaTable(ref table, DataList[i], true);
                };
                // The total row adds a bottom border of 1 to close the table under the label
                // column. AddFooterPrimaTable completes the row's remaining four cells.
                table.AddCell(new PdfPCell(new Phrase("Total", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1, PaddingTop = fontSize, PaddingBottom = fontSize, BorderWidthBottom = 1, HorizontalAlignment = Element.ALIGN_CENTER });
                AddFooterPrimaTable(ref table);
                Parrafo.Add(table);

                return Parrafo;
            }
        }

        /// <summary>
        /// Record-count and sum section for the SUCURSAL grouping. It relies on values already
        /// computed on the entry: the top two names (Value_Filtro, Value_Filtro_2), their shares
        /// (Porcentaje, Porcentaje_2) and their record totals (Total_Filtro_1, Total_Filtro_2). It
        /// throws if no entry named "SUCURSAL" exists.
        /// </summary>
        public Paragraph Parrafo_Sucursal
        {
            get
            {
                var sucursal = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "SUCURSAL");
                Paragraph MyParagraph = new();
                string Texto = "De acuerdo al campo Sucursal asignado por ? en los inmuebles que conforman la cartera, existen ? tipos cuya sucursal “?” reporta el mayor valor en suma retenida, esta sucursal acumula el ? ? del valor total retenido, en segundo lugar, se encuentra la sucursal “?”, acumulando el ? ? de la suma retenida total.";
                // There are eight chunks for the eight '?' marks, in order. The count of
                // SumasAsegurables is reported as the number of distinct branches. The two
                // percentages are only rounded and formatted here, not recomputed.
                List<Chunk> MyChunkOption = new List<Chunk>()
                            {
                                new Chunk(dinamicText.Nombre_Empresa, Font10BoldRed),
                                new Chunk(sucursal.SumasAsegurables.Count.ToString(), Font10BoldRed),
                                new Chunk(sucursal.Value_Filtro, Font10BoldRed),
                                new Chunk(Math.Round(sucursal.Porcentaje,2).ToString("N2"), Font10BoldRed),
                                Por_Ciento,
                                new Chunk(sucursal.Value_Filtro_2, Font10BoldRed),
                                new Chunk(Math.Round(sucursal.Porcentaje_2,2).ToString("N2"), Font10BoldRed),
                                Por_Ciento
                            };
                MyParagraph.Add(BuildString(Texto, Font10, MyChunkOption, Element.ALIGN_JUSTIFIED));
                MyParagraph.Add(new Paragraph(" ", Font10));
                //Aqui va el segundo parrafo antes de la tabla 
                Texto = "Respecto a la distribución del número de registros por sucursal, la cartera se conforma principalmente por “?” y “?”, en conjunto estas dos sucursales acumulan el ? ? del total de inmuebles de la cartera. En la Tabla " + indice_tabla.ToString() + " se presenta la distribución del número de registros, suma y promedio de asegurables, asegurados y retenidos de acuerdo a la sucursal, la distribución fue ordenada conforme a la contribución de cada sucursal a la suma retenida.";
                // The third chunk is the top two branches' share of all valued records. Example:
                // 40 + 20 records out of 200 gives 60 / 200 * 100 = 30, shown as "30.00". This
                // paragraph also reads indice_tabla before the caption increments it, so both cite
                // the same table.
                MyChunkOption = new List<Chunk>()
                            {
                                new Chunk(sucursal.Value_Filtro, Font10BoldRed),
                                new Chunk(sucursal.Value_Filtro_2, Font10BoldRed),
                                new Chunk(Math.Round((sucursal.Total_Filtro_1+sucursal.Total_Filtro_2) / dinamicText.Registros_Valuables_Real * 100, 2).ToString("N2"), Font10BoldRed),
                                Por_Ciento
                            };
                MyParagraph.Add(BuildString(Texto, Font10, MyChunkOption, Element.ALIGN_JUSTIFIED));
                MyParagraph.Add(new Paragraph(" ", Font10));
                //Aqui va el último para de la descripcion de la tabla
                Texto = "? Distribución de registros evaluados, suma y promedio asegurable, asegurado y retenido por sucursal, con orden de mayor a menor suma retenida ?.";
                MyChunkOption = new List<Chunk>
                            {
                                new Chunk("Tabla " + indice_tabla++, Font9Bold),
                                new Chunk("(Valores " + dinamicText.Moneda.ToString() + ")", Font9)
                            };
                MyParagraph.Add(BuildString(Texto, Font9, MyChunkOption, Element.ALIGN_CENTER));
                MyParagraph.Add(new Paragraph(" ", Font7));
                //Aqui se crea la tabla
                PdfPTable table = new PdfPTable(8) { WidthPercentage = 100, ExtendLastRow = false, HeaderRows = 1 };
                // Eight columns with relative widths summing to 21, so the label column gets 4/21,
                // about 19% of the page width. HeaderRows = 1 on the line above repeats the first
                // row at the top of each page if the table breaks.
                table.SetWidths(new float[] { 4, 2, 3, 2, 3, 2, 3, 2 });
                // This label fills the first header column, so AddHeaderTable has to add exactly
                // seven header cells.
                table.AddCell(new PdfPCell(new Phrase(sucursal.Label, Font7Bold)) { BorderWidthTop = 1, BorderWidthLeft = 0, BorderWidthRight = 1, HorizontalAlignment = Element.ALIGN_CENTER });
                AddHeaderTable(ref table);
                // Rows follow the stored order of SumasAsegurables. Nothing is sorted here, unlike
                // the prima sections. An empty list still yields a header and a total row.
                for (int i = 0; i < sucursal.SumasAsegurables.Count; i++)
                {
                    // The label is left-aligned here, while the prima tables center it. The right
                    // border acts as the column divider, as in the prima tables. AddBody must add
                    // seven cells per row.
                    table.AddCell(new PdfPCell(new Phrase(sucursal.SumasAsegurables[i].Value_Filtro, Font7)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1, PaddingTop = 3, PaddingBottom = 3, HorizontalAlignment = Element.ALIGN_LEFT });
                    AddBody(ref table, sucursal.SumasAsegurables[i]);
                }
                table.AddCell(new PdfPCell(new Phrase("Total", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1, PaddingTop = 3, PaddingBottom = 3, BorderWidthBottom = 1, HorizontalAlignment = Element.ALIGN_CENTER });
                AddFooterTable(ref table);
                MyParagraph.Add(table);
                // The leading is 1 point fixed plus 1 times the font size, which applies to the
                // paragraph's text lines.
                MyParagraph.SetLeading(1, 1);
                return MyParagraph;
            }
        }

        /// <summary>
        /// Same layout and preconditions as the TIENDA premium section, but built from the entry
        /// named "SUCURSAL". This table does not set HeaderRows, so its first row is not repeated
        /// across page breaks.
        /// </summary>
        public Paragraph Parrafo_Sucursal_Prima
        {
            get
            {
                var prima = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "SUCURSAL");
                // The sort here is by retained premium, not by the order used in Parrafo_Sucursal,
                // so the two branches named can differ between the two sections.
                var DataList = prima.SumasAsegurables.OrderByDescending(i => i.PR_R_Real).ToList();
                Paragraph Parrafo = new();
                string Texto = "En la Tabla " + indice_tabla.ToString() + " se muestra la distribución por Sucursal de la prima retenida correspondiente a la cartera ?, en dichos elementos se observa que ? y ?; presentan el mayor monto en prima retenida, quienes juntas aportan el ? ? de la prima total retenida de esa cartera.";
                List<Chunk> MyChunkOption = new List<Chunk>() { new Chunk(dinamicText.Nombre_Cartera, Font10BoldRed),
                                                                    new Chunk(DataList[0].Value_Filtro, Font10BoldRed),
                                                                    new Chunk(DataList[1].Value_Filtro, Font10BoldRed),
                                                                    new Chunk(Math.Round((DataList[0].PR_R_Real + DataList[1].PR_R_Real) / dinamicText.sumasAsegurables.Totales.PR_R_Real * 100, 2).ToString("N2"), Font10BoldRed),
                                                                    Por_Ciento
                };
                Parrafo.Add(BuildString(Texto, Font10, MyChunkOption, Element.ALIGN_JUSTIFIED));
                Parrafo.Add(new Paragraph(" ", Font10));
                //Este es el segundo parrafo, que aparece antes de la tabla
                Texto = "? Distribución por Sucursal de la prima de riesgo asegurada y retenida de la cartera ordenados de mayor a menor prima retenida ? ";
                MyChunkOption = new List<Chunk>
                            {
                                new Chunk("Tabla " + indice_tabla++, Font9Bold),
                                new Chunk("(Valores " + dinamicText.Moneda.ToString() + ")", Font9)
                            };
                Parrafo.Add(BuildString(Texto, Font9, MyChunkOption, Element.ALIGN_CENTER));
                Parrafo.Add(new Paragraph(" ", Font7));
                PdfPTable table;
                table = new PdfPTable(5) { WidthPercentage = 100, ExtendLastRow = false };
                table.SetWidths(new float[] { 2, 2, 2, 2, 2 });
                table.AddCell(new PdfPCell(new Phrase(prima.Label, Font8Bold)) { BorderWidthTop = 1, BorderWidthLeft = 0, BorderWidthRight = 1, HorizontalAlignment = Element.ALIGN_CENTER });
                AddHeaderPrimaTable(ref table);
                var fontSize = 3f;
                for (int i = 0; i < DataList.Count; i++)
                {
                    table.AddCell(new PdfPCell(new Phrase(DataList[i].Value_Filtro, Font7)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1, PaddingTop = fontSize, PaddingBottom = fontSize, HorizontalAlignment = Element.ALIGN_CENTER });
                    AddBodyPrimaTable(ref table, DataList[i], true);
                };
                table.AddCell(new PdfPCell(new Phrase("Total", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1, PaddingTop = fontSize, PaddingBottom = fontSize, BorderWidthBottom = 1, HorizontalAlignment = Element.ALIGN_CENTER });
                AddFooterPrimaTable(ref table);
                Parrafo.Add(table);

                return Parrafo;
            }
        }

        /// <summary>
        /// Record-count and sum section for the OFICINA grouping, with the same structure, chunk
        /// order and preconditions as Parrafo_Sucursal. It throws if no entry named "OFICINA"
        /// exists.
        /// </summary>
        public Paragraph Parrafo_Oficina
        {
            get
            {
                var oficina = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "OFICINA");
                Paragraph MyParagraph = new();
                string Texto = "De acuerdo al campo Oficina asignado por ? en los inmuebles que conforman la cartera, existen ? tipos cuya oficina “?” reporta el mayor valor en suma retenida, esta oficina acumula el ? ? del valor total retenido, en segundo lugar, se encuentra la oficina “?”, acumulando el ? ? de la suma retenida total.";
                // The eight chunks match the template's eight '?' marks: company name, office
                // count, top office, its share, then the second office and its share, each share
                // followed by Por_Ciento.
                List<Chunk> MyChunkOption = new List<Chunk>()
                            {
                                new Chunk(dinamicText.Nombre_Empresa, Font10BoldRed),
                                new Chunk(oficina.SumasAsegurables.Count.ToString(), Font10BoldRed),
                                new Chunk(oficina.Value_Filtro, Font10BoldRed),
                                new Chunk(Math.Round(oficina.Porcentaje,2).ToString("N2"), Font10BoldRed),
                                Por_Ciento,
                                new Chunk(oficina.Value_Filtro_2, Font10BoldRed),
                                new Chunk(Math.Round(oficina.Porcentaje_2,2).ToString("N2"), Font10BoldRed),
                                Por_Ciento
                            };
                MyParagraph.Add(BuildString(Texto, Font10, MyChunkOption, Element.ALIGN_JUSTIFIED));
                MyParagraph.Add(new Paragraph(" ", Font10));
                //Aqui va el segundo parrafo antes de la tabla 
                Texto = "Respecto a la distribución del número de registros por oficina, la cartera se conforma principalmente por “?” y “?”, en conjunto estas dos oficinas acumulan el ? ? del total de inmuebles de la cartera. En la Tabla " + indice_tabla.ToString() + " se presenta la distribución del número de registros, suma y promedio de asegurables, asegurados y retenidos de acuerdo a la oficina, la distribución fue ordenada conforme a la contribución de cada oficina a la suma retenida.";
                // The share of records held by the top two offices is computed the same way as for
                // branches: the sum of Total_Filtro_1 and Total_Filtro_2 over
                // Registros_Valuables_Real, times 100, rounded to two decimals.
                MyChunkOption = new List<Chunk>()
                            {
                                new Chunk(oficina.Value_Filtro, Font10BoldRed),
                                new Chunk(oficina.Value_Filtro_2, Font10BoldRed),
                                new Chunk(Math.Round((oficina.Total_Filtro_1+oficina.Total_Filtro_2) / dinamicText.Registros_Valuables_Real * 100, 2).ToString("N2"), Font10BoldRed),
                                Por_Ciento
                            };
                MyParagraph.Add(BuildString(Texto, Font10, MyChunkOption, Element.ALIGN_JUSTIFIED));
                MyParagraph.Add(new Paragraph(" ", Font10));
                //Aqui va el último para de la descripcion de la tabla
                Texto = "? Distribución de registros evaluados, suma y promedio asegurable, asegurado y retenido por oficina, con orden de mayor a menor suma retenida ?.";
                MyChunkOption = new List<Chunk>
                            {
                                new Chunk("Tabla " + indice_tabla++, Font9Bold),
                                new Chunk("(Valores "+dinamicText.Moneda.ToString()+")", Font9)
                            };
                MyParagraph.Add(BuildString(Texto, Font9, MyChunkOption, Element.ALIGN_CENTER));
                MyParagraph.Add(new Paragraph(" ", Font7));
                //Aqui se crea la tabla
                PdfPTable table = new PdfPTable(8) { WidthPercentage = 100, ExtendLastRow = false, HeaderRows = 1 };
                // The column widths match the branch table, so both eight-column tables line up
                // the same way across the document.
                table.SetWidths(new float[] { 4, 2, 3, 2, 3, 2, 3, 2 });
                table.AddCell(new PdfPCell(new Phrase(oficina.Label, Font7Bold)) { BorderWidthTop = 1, BorderWidthLeft = 0, BorderWidthRight = 1, HorizontalAlignment = Element.ALIGN_CENTER });
                AddHeaderTable(ref table);
                for (int i = 0; i < oficina.SumasAsegurables.Count; i++)
                {
                    table.AddCell(new PdfPCell(new Phrase(oficina.SumasAsegurables[i].Value_Filtro, Font7)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1, PaddingTop = 3, PaddingBottom = 3, HorizontalAlignment = Element.ALIGN_LEFT });
                    AddBody(ref table, oficina.SumasAsegurables[i]);
                }
                table.AddCell(new PdfPCell(new Phrase("Total", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1, PaddingTop = 3, PaddingBottom = 3, BorderWidthBottom = 1, HorizontalAlignment = Element.ALIGN_CENTER });
                // AddFooterTable completes the total row after the "Total" label, which must come
                // first to land in column one.
                AddFooterTable(ref table);
                MyParagraph.Add(table);
                MyParagraph.SetLeading(1, 1);
                return MyParagraph;
            }
        }

        /// <summary>
        /// Premium section for the OFICINA grouping, laid out like the TIENDA and SUCURSAL premium
        /// sections. It needs an "OFICINA" entry with at least two items, or the indexing into
        /// DataList throws.
        /// </summary>
        public Paragraph Parrafo_Oficina_Prima
        {
            get
            {
                var prima = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "OFICINA");
                // A descending retained-premium sort picks the two offices named in the text and
                // sets the table row order.
                var DataList = prima.SumasAsegurables.OrderByDescending(i => i.PR_R_Real).ToList();
                Paragraph Parrafo = new();
                string Texto = "En la Tabla " + indice_tabla.ToString() + " se muestra la distribución por Oficina de la prima retenida correspondiente a la cartera ?, en dichos elementos se observa que ? y ?; presentan el mayor monto en prima retenida, quienes juntas aportan el ? ? de la prima total retenida de esa cartera.";
                List<Chunk> MyChunkOption = new List<Chunk>() { new Chunk(dinamicText.Nombre_Cartera, Font10BoldRed),
                                                                    new Chunk(DataList[0].Value_Filtro, Font10BoldRed),
                                                                    new Chunk(DataList[1].Value_Filtro, Font10BoldRed),
                                                                    new Chunk(Math.Round((DataList[0].PR_R_Real + DataList[1].PR_R_Real) / dinamicText.sumasAsegurables.Totales.PR_R_Real * 100, 2).ToString("N2"), Font10BoldRed),
                                                                    Por_Ciento
                };
                Parrafo.Add(BuildString(Texto, Font10, MyChunkOption, Element.ALIGN_JUSTIFIED));
                Parrafo.Add(new Paragraph(" ", Font10));
                //Este es el segundo parrafo, que aparece antes de la tabla
                Texto = "? Distribución por Oficina de la prima de riesgo asegurada y retenida de la cartera ordenados de mayor a menor prima retenida ? ";
                MyChunkOption = new List<Chunk>
                            {
                                new Chunk("Tabla " + indice_tabla++, Font9Bold),
                                new Chunk("(Valores " + dinamicText.Moneda.ToString() + ")", Font9)
                            };
                Parrafo.Add(BuildString(Texto, Font9, MyChunkOption, Element.ALIGN_CENTER));
                Parrafo.Add(new Paragraph(" ", Font7));
                PdfPTable table;
                // Unlike the other two premium tables, HeaderRows = 1 is set here, so the label
                // and header row repeat if the table spans pages.
                table = new PdfPTable(5) { WidthPercentage = 100, ExtendLastRow = false, HeaderRows = 1 };
                table.SetWidths(new float[] { 2, 2, 2, 2, 2 });
                // The label is added before AddHeaderPrimaTable so it occupies the first of the
                // five columns.
                table.AddCell(new PdfPCell(new Phrase(prima.Label, Font8Bold)) { BorderWidthTop = 1, BorderWidthLeft = 0, BorderWidthRight = 1, HorizontalAlignment = Element.ALIGN_CENTER });
                AddHeaderPrimaTable(ref table);
                var fontSize = 3f;
                for (int i = 0; i < DataList.Count; i++)
                {
                    table.AddCell(new PdfPCell(new Phrase(DataList[i].Value_Filtro, Font7)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1, PaddingTop = fontSize, PaddingBottom = fontSize, HorizontalAlignment = Element.ALIGN_CENTER });
                    AddBodyPrimaTable(ref table, DataList[i], true);
                };
                // The closing total row uses the same padding and borders as the other premium
                // tables, ending the table with a bottom rule under the label column.
                table.AddCell(new PdfPCell(new Phrase("Total", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1, PaddingTop = fontSize, PaddingBottom = fontSize, BorderWidthBottom = 1, HorizontalAlignment = Element.ALIGN_CENTER });
                AddFooterPrimaTable(ref table);
                Parrafo.Add(table);

                return Parrafo;
            }
        }
    }
}
