/*
 * Builds four report sections, each returned as an iTextSharp Paragraph from a property getter:
 * one for use, one for structural type, and one for each of the two zone fields. Every getter
 * looks up its entry in dinamicText.OtrosConceptos by name. It fills Spanish sentence templates
 * whose ? marks line up, in order, with a list of styled chunks passed to BuildString, then lays
 * out an eight-column PdfPTable with one row per item of the entry's SumasAsegurables. Each getter
 * quotes the instance counter indice_tabla in its prose and caption and then increments it, so the
 * order in which the getters are read fixes the table numbers, and reading a getter twice advances
 * the counter again. After the first cell of each row, AddHeaderTable, AddBody and AddFooterTable
 * add the header, per-item and total cells.
 */
using iTextSharp.text;
using iTextSharp.text.pdf;
using System.Collections.Generic;
using System.Linq;

using NorroRoPDFData = NorroRo.Common.PDF;

namespace NorroRo.PDF.Reporte
{
    public partial class PDFContent
    {
        /// <summary>
        /// Section on the use classification: two prose blocks, a table with one row per use, and a
        /// closing note on the HIDRO branch only. Reading it increments indice_tabla by one.
        /// </summary>
        public iTextSharp.text.Paragraph Parrafo_USO
        {
            get
            {
                // The getter reads this entry without a null check and indexes
                // SumasAsegurables[0], so an entry named USO with at least one item must exist
                // before the property is read.
                var otroConceptoUso = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "USO");

                iTextSharp.text.Paragraph l_Paragraph = new iTextSharp.text.Paragraph();
                string Label_Indice = "";

                // Count picks singular or plural wording ("tipo"/"tipos"). Both templates carry
                // the same seven ? marks, so one chunk list serves either branch.
                if (otroConceptoUso.SumasAsegurables.Count > 1)
                    Label_Indice = "Los ? ? que integran la Cartera, se encuentran clasificados en sólo ? tipos de uso asignados por " + dinamicText.Nombre_Empresa + ", realizando la distribución de inmuebles de acuerdo a esos usos, se encontró que la categoría que reportó el mayor número de inmuebles de la cartera fue: el uso “?” reportando ? inmuebles, equivalente al ? ? del total de registros de esa cartera.";
                else
                    Label_Indice = "Los ? ? que integran la Cartera, se encuentran clasificados en sólo ? tipo de uso asignado por " + dinamicText.Nombre_Empresa + ", realizando la distribución de inmuebles de acuerdo a este uso, se encontró que la categoría que reportó el mayor número de inmuebles de la cartera fue: el uso “?” reportando ? inmuebles, equivalente al ? ? del total de registros de esa cartera.";

                // Chunks follow the ? order: record count, the Registros chunk, number of uses,
                // use name, records of the first SumasAsegurables item, percentage, and the
                // Por_Ciento chunk. Value_Filtro goes through int.Parse, which throws if it is not
                // an integer string, and GetUso's result is trimmed. The percentage is rounded to
                // two places and printed with plain ToString, so 37.5 shows as "37.5", not
                // "37.50".
                List<Chunk> Chunks = new List<Chunk>
                {
                    new Chunk(dinamicText.Registros_Valuables, Font10BoldRed),
                    Registros,
                    new Chunk(otroConceptoUso.SumasAsegurables.Count.ToString(), Font10BoldRed),
                    new Chunk(dinamicText.GetUso(int.Parse(otroConceptoUso.Value_Filtro)).Trim(), Font10BoldRed),
                    new Chunk(otroConceptoUso.SumasAsegurables[0].Numero_Registros, Font10BoldRed),
                    new Chunk(System.Math.Round(otroConceptoUso.Porcentaje, 2).ToString(), Font10BoldRed),
                    Por_Ciento
                };

                // BuildString merges the template with its chunks into one justified block that is
                // appended to the section.
                l_Paragraph.Add(BuildString(Label_Indice, Font10, Chunks, Element.ALIGN_JUSTIFIED));

                // A single-space Paragraph in Font10 acts as a blank line; the same spacer
                // separates every block in this file.
                l_Paragraph.Add(new iTextSharp.text.Paragraph(" ", Font10));

                // The table number is concatenated now, before the increment further down, so the
                // prose names the same number as the caption built later. Two ? marks remain in
                // these templates: the use count and the company name.
                if (otroConceptoUso.SumasAsegurables.Count > 1)
                    Label_Indice = "Referente a la distribución en los valores retenidos de acuerdo al tipo de uso, se encontró que sólo se utilizan ? tipos de uso. En la Tabla " + indice_tabla.ToString() + " se presenta la distribución de los registros, suma asegurable, asegurada y retenida de acuerdo al tipo de uso asignado por ?.";
                else
                    Label_Indice = "Referente a la distribución en los valores retenidos de acuerdo al tipo de uso, se encontró que sólo se utiliza ? tipo de uso. En la Tabla " + indice_tabla.ToString() + " se presenta la distribución de los registros, suma asegurable, asegurada y retenida de acuerdo al tipo de uso asignado por ?.";

                Chunks = new List<Chunk>();
                Chunks.Add(new Chunk(otroConceptoUso.SumasAsegurables.Count.ToString(), Font10BoldRed));
                Chunks.Add(new Chunk(dinamicText.Nombre_Empresa, Font10BoldRed));
                l_Paragraph.Add(BuildString(Label_Indice, Font10, Chunks, Element.ALIGN_JUSTIFIED));
                l_Paragraph.Add(new iTextSharp.text.Paragraph(" ", Font10));

                // Eight columns: the first holds each row's label cell, so every row needs that
                // cell plus seven more from the helper it is paired with to stay aligned.
                iTextSharp.text.pdf.PdfPTable l_PdfPTable = new iTextSharp.text.pdf.PdfPTable(8);
                l_PdfPTable.WidthPercentage = 100;
                l_PdfPTable.ExtendLastRow = false;
                // HeaderRows = 1 makes iTextSharp repeat the first row added, here the caption, on
                // each page the table spills onto; ExtendLastRow = false keeps the last row at its
                // natural height.
                l_PdfPTable.HeaderRows = 1;
                // Widths are relative and sum to 20, so the 3.0 label column gets 15% of the table
                // width and each 2.0 column gets 10%.
                l_PdfPTable.SetWidths(new float[8] { 3.0F, 2.0F, 3.0F, 2.0F, 3.0F, 2.0F, 3.0F, 2.0F });

                // The caption's first ? takes "Tabla N" in bold and its last ? takes the currency
                // label.
                Label_Indice = "? Distribución de Cartera por tipo de uso, con orden de mayor a menor de suma retenida ?";
                Chunks = new List<Chunk>();
                Chunks.Add(new Chunk("Tabla " + indice_tabla.ToString(), Font9Bold));
                // Incrementing right after the caption chunk is built means the prose above and
                // this caption both carry N, while the next section's table gets N + 1.
                indice_tabla++;
                Chunks.Add(new Chunk("(Valores " + dinamicText.Moneda.ToString() + ")", Font9));

                l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(BuildString(Label_Indice, Font9, Chunks, Element.ALIGN_JUSTIFIED)) { Colspan = 9, Border = Rectangle.NO_BORDER, HorizontalAlignment = Element.ALIGN_CENTER });

                // The concept's Label heads the first column; AddHeaderTable is called next, so
                // its cells continue this same row.
                l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(otroConceptoUso.Label, Font7Bold)) { BorderWidthTop = 1f, BorderWidthLeft = 0f, BorderWidthRight = 1f, HorizontalAlignment = Element.ALIGN_CENTER });

                AddHeaderTable(ref l_PdfPTable);
                // One row per SumasAsegurables item in list order, with no sorting here, so the
                // table shows the order the list already has. Each row starts with the item's
                // Value_Filtro, centered, and AddBody then appends that item's figures.
                for (int i = 0; i < otroConceptoUso.SumasAsegurables.Count; i++)
                {
                    l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(otroConceptoUso.SumasAsegurables[i].Value_Filtro, Font7)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1f, PaddingTop = 3f, PaddingBottom = 3f, HorizontalAlignment = Element.ALIGN_CENTER });
                    AddBody(ref l_PdfPTable, otroConceptoUso.SumasAsegurables[i]);
                }

                // The total row mirrors the data rows: a bold "Total" label cell with a bottom
                // border, then AddFooterTable for the remaining columns.
                l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase("Total", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1f, PaddingTop = 3f, PaddingBottom = 3f, BorderWidthBottom = 1f, HorizontalAlignment = Element.ALIGN_CENTER });
                AddFooterTable(ref l_PdfPTable);

                l_Paragraph.Add(l_PdfPTable);

                // Only the HIDRO branch gets this note, preceded by a blank line, pointing the
                // reader to the structural-type data for that hazard.
                if (dinamicText.Ramo == NorroRo.Common.RAMO.HIDRO)
                {
                    l_Paragraph.Add(new iTextSharp.text.Paragraph(" ", Font10));
                    l_Paragraph.Add(new iTextSharp.text.Paragraph("Nota: Para el peligro de Fenómenos Hidrometeorológicos este dato se encuentra en el tipo constructivo realizando el cálculo con dichos valores.", Font10));
                }
                // SetLeading(1, 1) gives the whole paragraph a fixed leading of 1 point plus 1 ×
                // the font size.
                l_Paragraph.SetLeading(1, 1);
                return l_Paragraph;
            }
        }

        /// <summary>
        /// Section on structural type. Unlike the use section it builds its own chunk lists per
        /// branch, because the plural template quotes a second type and percentage that the
        /// singular one omits. Reading it increments indice_tabla by one.
        /// </summary>
        public iTextSharp.text.Paragraph Parrafo_TIPO
        {
            get
            {
                // The entry named TIPO_ESTRUCTURAL must exist, since its members are read with no
                // null check.
                var otroConcepto = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "TIPO_ESTRUCTURAL");
                iTextSharp.text.Paragraph l_Paragraph = new Paragraph();
                string Label_Indice = "";
                List<Chunk> Chunks = null;
                // With more than one group the template names the first and second types by
                // retained sum (Value_Filtro, Value_Filtro_2) with their shares (Porcentaje,
                // Porcentaje_2). With a single group only the first type is quoted.
                if (otroConcepto.SumasAsegurables.Count > 1)
                {
                    Label_Indice = "Con base al tipo estructural asignado por ? en los inmuebles que conforman la cartera, existen ? grupos de inmuebles cuyo tipo estructural “?” reporta el mayor valor en suma retenida, este tipo estructural acumula el ? ? del valor total retenido, en segundo lugar, se encuentran los inmuebles cuyo tipo estructural es “?”, acumulando el ? ? de la suma retenida total.";
                    // Percentages are rounded and then formatted with "N2", which always shows two
                    // decimals plus group separators in the current culture, so 37.5 prints as
                    // "37.50".
                    Chunks = new List<Chunk>
                    {
                        new Chunk(dinamicText.Nombre_Empresa, Font10BoldRed),
                        new Chunk(otroConcepto.SumasAsegurables.Count.ToString(), Font10BoldRed),
                        new Chunk(otroConcepto.Value_Filtro, Font10BoldRed),
                        new Chunk(System.Math.Round(otroConcepto.Porcentaje,2).ToString("N2"), Font10BoldRed),
                        Por_Ciento,
                        new Chunk(otroConcepto.Value_Filtro_2, Font10BoldRed),
                        new Chunk(System.Math.Round(otroConcepto.Porcentaje_2,2).ToString("N2"), Font10BoldRed),
                        Por_Ciento
                    };
                }
                else
                {
                    Label_Indice = "De acuerdo al tipo estructural asignado por ? en los inmuebles que conforman la cartera, existe ? grupo de inmuebles cuyo tipo estructural “?” reporta el mayor valor en suma retenida, este tipo estructural acumula el ? ? del valor total retenido.";
                    Chunks = new List<Chunk>
                    {
                        new Chunk(dinamicText.Nombre_Empresa, Font10BoldRed),
                        new Chunk(otroConcepto.SumasAsegurables.Count.ToString(), Font10BoldRed),
                        new Chunk(otroConcepto.Value_Filtro, Font10BoldRed),
                        new Chunk(System.Math.Round(otroConcepto.Porcentaje, 2).ToString("N2"), Font10BoldRed),
                        Por_Ciento
                    };
                }
                l_Paragraph.Add(BuildString(Label_Indice, Font10, Chunks, Element.ALIGN_JUSTIFIED));
                l_Paragraph.Add(new iTextSharp.text.Paragraph(" ", Font10));

                // This paragraph ranks by record count, not by retained sum, so the two types it
                // names can differ from the two named in the paragraph above.
                if (otroConcepto.SumasAsegurables.Count > 1)
                {
                    Label_Indice = "Respecto a la distribución del número de registros por tipo estructural, la cartera se conforma por estructuras “?” y “?”, en conjunto estos dos tipos estructurales acumulan el ? ? del total de inmuebles de la cartera. En la Tabla " + indice_tabla.ToString() + " se presenta la distribución del número de registros, suma y promedio de asegurables, asegurados y retenidos de acuerdo al tipo estructural, la distribución fue ordenada conforme a la contribución de cada tipo estructural a la suma retenida.";

                    // OrderByDescending is a stable sort, so when Numero_Registros_Real values are
                    // equal the item earlier in the list comes first. Reading index [1] relies on
                    // the Count > 1 test that guards this branch.
                    var tiposPorRegistros = otroConcepto.SumasAsegurables.OrderByDescending(i => i.Numero_Registros_Real).ToList();
                    NorroRoPDFData.SumasAsegurables para1 = tiposPorRegistros[0];
                    NorroRoPDFData.SumasAsegurables para2 = tiposPorRegistros[1];

                    // Combined share of the two most numerous types: the casts make the division
                    // floating-point. With 120 and 80 records out of 400, it gives (120 + 80) /
                    // 400 × 100 = 50, which plain ToString prints as "50".
                    Chunks = new List<Chunk>
                    {
                        new Chunk(para1.Value_Filtro, Font10BoldRed),
                        new Chunk(para2.Value_Filtro, Font10BoldRed),
                        new Chunk( System.Math.Round(((double)para1.Numero_Registros_Real + (double)para2.Numero_Registros_Real) / (double)dinamicText.Registros_Valuables_Real * 100d,2).ToString(), Font10BoldRed),
                        Por_Ciento
                    };
                }
                else
                {
                    Label_Indice = "Respecto a la distribución del número de registros por tipo estructural, la cartera se conforma por estructuras “?”, este tipo estructural acumula el ? ? del total de inmuebles de la cartera. En la Tabla " + indice_tabla.ToString() + " se presenta la distribución del número de registros, suma y promedio de asegurables, asegurados y retenidos de acuerdo al tipo estructural, la distribución fue ordenada conforme a la contribución de cada tipo estructural a la suma retenida.";

                    // With a single group, the share is Total_Filtro_1 divided by
                    // Registros_Valuables_Real, times 100, rounded to two places.
                    Chunks = new List<Chunk>
                    {
                        new Chunk(otroConcepto.Value_Filtro, Font10BoldRed),
                        new Chunk(System.Math.Round(otroConcepto.Total_Filtro_1/dinamicText.Registros_Valuables_Real*100d,2).ToString(), Font10BoldRed),
                        Por_Ciento
                    };
                }
                l_Paragraph.Add(BuildString(Label_Indice, Font10, Chunks, Element.ALIGN_JUSTIFIED));

                l_Paragraph.Add(new iTextSharp.text.Paragraph(" ", Font10));

                iTextSharp.text.pdf.PdfPTable l_PdfPTable = new iTextSharp.text.pdf.PdfPTable(8);
                l_PdfPTable.WidthPercentage = 100;
                l_PdfPTable.ExtendLastRow = false;
                l_PdfPTable.HeaderRows = 1;
                // The label column is wider here than in the use table: 4 of 21 parts, about 19%,
                // which leaves room for structural-type names. Each 2.0 column shrinks to about
                // 9.5%.
                l_PdfPTable.SetWidths(new float[8] { 4.0F, 2.0F, 3.0F, 2.0F, 3.0F, 2.0F, 3.0F, 2.0F });

                Label_Indice = "? Distribución de registros evaluados, suma y promedio asegurable, asegurado y retenido por tipo estructural, con orden de mayor a menor suma retenida ?";
                Chunks = new List<Chunk>();
                Chunks.Add(new Chunk("Tabla " + indice_tabla.ToString(), Font9Bold));
                indice_tabla++;
                Chunks.Add(new Chunk("(Valores " + dinamicText.Moneda.ToString() + ")", Font9));

                l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(BuildString(Label_Indice, Font9, Chunks, Element.ALIGN_JUSTIFIED)) { Colspan = 9, Border = Rectangle.NO_BORDER, HorizontalAlignment = Element.ALIGN_CENTER });

                l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(otroConcepto.Label, Font7Bold)) { BorderWidthTop = 1f, BorderWidthLeft = 0f, BorderWidthRight = 1f, HorizontalAlignment = Element.ALIGN_CENTER });

                AddHeaderTable(ref l_PdfPTable);
                for (int i = 0; i < otroConcepto.SumasAsegurables.Count; i++)
                {
                    // Type names are left-aligned, unlike the centered use codes in the use table.
                    l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(otroConcepto.SumasAsegurables[i].Value_Filtro, Font7)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1f, PaddingTop = 3f, PaddingBottom = 3f, HorizontalAlignment = Element.ALIGN_LEFT });
                    AddBody(ref l_PdfPTable, otroConcepto.SumasAsegurables[i]);
                }

                // This Total label uses Font6Bold, one size smaller than the Font7Bold totals in
                // the other three sections.
                l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase("Total", Font6Bold)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1f, PaddingTop = 3f, PaddingBottom = 3f, BorderWidthBottom = 1f, HorizontalAlignment = Element.ALIGN_CENTER });
                AddFooterTable(ref l_PdfPTable);

                l_Paragraph.Add(l_PdfPTable);

                l_Paragraph.SetLeading(1, 1);

                return l_Paragraph;
            }
        }

        /// <summary>
        /// Section on the Zona_TEV field. Each of its paragraphs has one template and no singular
        /// variant, so it always quotes a second zone through Value_Filtro_2 and Porcentaje_2.
        /// Reading it increments indice_tabla by one.
        /// </summary>
        public iTextSharp.text.Paragraph Parrafo_TEV
        {
            get
            {
                // The entry named ZONA_TEV must exist, because its members are read without a null
                // check.
                var otroConcepto = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "ZONA_TEV");
                iTextSharp.text.Paragraph l_Paragraph = new iTextSharp.text.Paragraph();
                // The ? marks take, in order: company name, zone count, top zone, its share and
                // percent sign, then the second zone, its share and percent sign. These match the
                // eight chunks below.
                string Label_Indice = "De acuerdo al campo Zona_TEV asignado por ? en los inmuebles que conforman la cartera, existen ? tipos cuya zona “?” reporta el mayor valor en suma retenida, esta zona acumula el ? ? del valor total retenido, en segundo lugar, se encuentra la zona “?”, acumulando el ? ? de la suma retenida total.";
                List<Chunk> Chunks = new List<Chunk>
                {
                    new Chunk(dinamicText.Nombre_Empresa, Font10BoldRed),
                    new Chunk(otroConcepto.SumasAsegurables.Count.ToString(), Font10BoldRed),
                    new Chunk(otroConcepto.Value_Filtro, Font10BoldRed),
                    new Chunk(System.Math.Round(otroConcepto.Porcentaje,2).ToString("N2"), Font10BoldRed),
                    Por_Ciento,
                    new Chunk(otroConcepto.Value_Filtro_2, Font10BoldRed),
                    new Chunk(System.Math.Round(otroConcepto.Porcentaje_2,2).ToString("N2"), Font10BoldRed),
                    Por_Ciento
                };

                l_Paragraph.Add(BuildString(Label_Indice, Font10, Chunks, Element.ALIGN_JUSTIFIED));

                l_Paragraph.Add(new iTextSharp.text.Paragraph(" ", Font10));

                // The two zones named here are Value_Filtro and Value_Filtro_2 as the entry
                // supplies them, not re-ranked by record count as in the structural-type section.
                Label_Indice = "Respecto a la distribución del número de registros por zona, la cartera se conforma principalmente por “?” y “?”, en conjunto estas dos tiendas acumulan el ? ? del total de inmuebles de la cartera. En la Tabla " + indice_tabla.ToString() + " se presenta la distribución del número de registros, suma y promedio de asegurables, asegurados y retenidos de acuerdo a la tienda, la distribución fue ordenada conforme a la contribución de cada tienda a la suma retenida";
                // The combined share adds Total_Filtro_1 and Total_Filtro_2, and the cast on the
                // denominator keeps the division floating-point. For example, (30 + 20) / 200 ×
                // 100 = 25, shown with "N2" as "25.00".
                Chunks = new List<Chunk>
                {
                    new Chunk(otroConcepto.Value_Filtro, Font10BoldRed),
                    new Chunk(otroConcepto.Value_Filtro_2, Font10BoldRed),
                    new Chunk(System.Math.Round((otroConcepto.Total_Filtro_1 + otroConcepto.Total_Filtro_2) / (double)dinamicText.Registros_Valuables_Real * 100d,2).ToString("N2"), Font10BoldRed),
                    Por_Ciento
                };
                l_Paragraph.Add(BuildString(Label_Indice, Font10, Chunks, Element.ALIGN_JUSTIFIED));

                l_Paragraph.Add(new iTextSharp.text.Paragraph(" ", Font10));

                iTextSharp.text.pdf.PdfPTable l_PdfPTable = new iTextSharp.text.pdf.PdfPTable(8);
                l_PdfPTable.WidthPercentage = 100;
                l_PdfPTable.ExtendLastRow = false;
                l_PdfPTable.HeaderRows = 1;
                // Same proportions as the use table: a 3.0 label column, with value columns of 2.0
                // or 3.0, summing to 20.
                l_PdfPTable.SetWidths(new float[8] { 3.0F, 2.0F, 3.0F, 2.0F, 3.0F, 2.0F, 3.0F, 2.0F });

                Label_Indice = "? Distribución de registros evaluados, suma y promedio asegurable, asegurado y retenido por zona, con orden de mayor a menor suma retenida ?";
                Chunks = new List<Chunk>();
                Chunks.Add(new Chunk("Tabla " + indice_tabla.ToString(), Font9Bold));
                indice_tabla++;
                Chunks.Add(new Chunk("(Valores " + dinamicText.Moneda.ToString() + ")", Font9));

                l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(BuildString(Label_Indice, Font9, Chunks, Element.ALIGN_JUSTIFIED)) { Colspan = 9, Border = Rectangle.NO_BORDER, HorizontalAlignment = Element.ALIGN_CENTER });

                l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(otroConcepto.Label, Font7Bold)) { BorderWidthTop = 1f, BorderWidthLeft = 0f, BorderWidthRight = 1f, HorizontalAlignment = Element.ALIGN_CENTER });

                AddHeaderTable(ref l_PdfPTable);
                for (int i = 0; i < otroConcepto.SumasAsegurables.Count; i++)
                {
                    // Zone values are centered, as in the use table.
                    l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(otroConcepto.SumasAsegurables[i].Value_Filtro, Font7)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1f, PaddingTop = 3f, PaddingBottom = 3f, HorizontalAlignment = Element.ALIGN_CENTER });
                    AddBody(ref l_PdfPTable, otroConcepto.SumasAsegurables[i]);
                }

                l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase("Total", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1f, PaddingTop = 3f, PaddingBottom = 3f, BorderWidthBottom = 1f, HorizontalAlignment = Element.ALIGN_CENTER });
                AddFooterTable(ref l_PdfPTable);

                l_Paragraph.Add(l_PdfPTable);

                l_Paragraph.SetLeading(1, 1);
                return l_Paragraph;
            }
        }

        /// <summary>
        /// Section on the Zona_FHN field, built like the TEV section but with a wider, left-aligned
        /// label column and a centered caption. Reading it increments indice_tabla by one.
        /// </summary>
        public iTextSharp.text.Paragraph Parrafo_FHN
        {
            get
            {
                // The entry named ZONA_FHN must exist, for the same reason as in the other
                // sections.
                var otroConcepto = dinamicText.OtrosConceptos.FirstOrDefault(i => i.Name == "ZONA_FHN");
                iTextSharp.text.Paragraph l_Paragraph = new iTextSharp.text.Paragraph();
                string Label_Indice = "De acuerdo al campo Zona_FHN asignado por ? en los inmuebles que conforman la cartera, existen ? tipos cuya zona “?” reporta el mayor valor en suma retenida, esta zona acumula el ? ? del valor total retenido, en segundo lugar, se encuentra la zona “?”, acumulando el ? ? de la suma retenida total.";
                List<Chunk> Chunks = new List<Chunk>
                {
                    new Chunk(dinamicText.Nombre_Empresa, Font10BoldRed),
                    new Chunk(otroConcepto.SumasAsegurables.Count.ToString(), Font10BoldRed),
                    new Chunk(otroConcepto.Value_Filtro, Font10BoldRed),
                    new Chunk(System.Math.Round(otroConcepto.Porcentaje,2).ToString("N2"), Font10BoldRed),
                    Por_Ciento,
                    new Chunk(otroConcepto.Value_Filtro_2, Font10BoldRed),
                    new Chunk(System.Math.Round(otroConcepto.Porcentaje_2,2).ToString("N2"), Font10BoldRed),
                    Por_Ciento
                };

                l_Paragraph.Add(BuildString(Label_Indice, Font10, Chunks, Element.ALIGN_JUSTIFIED));

                l_Paragraph.Add(new iTextSharp.text.Paragraph(" ", Font10));

                Label_Indice = "Respecto a la distribución del número de registros por Zona, la cartera se conforma principalmente por “?” y “?”, en conjunto estas dos tiendas acumulan el ? ? del total de inmuebles de la cartera. En la Tabla " + indice_tabla.ToString() + " se presenta la distribución del número de registros, suma y promedio de asegurables, asegurados y retenidos de acuerdo a la zona, la distribución fue ordenada conforme a la contribución de cada zona a la suma retenida.";
                Chunks = new List<Chunk>
                {
                    new Chunk(otroConcepto.Value_Filtro, Font10BoldRed),
                    new Chunk(otroConcepto.Value_Filtro_2, Font10BoldRed),
                    new Chunk(System.Math.Round((otroConcepto.Total_Filtro_1 + otroConcepto.Total_Filtro_2) / (double)dinamicText.Registros_Valuables_Real * 100d,2).ToString("N2"), Font10BoldRed),
                    Por_Ciento
                };
                l_Paragraph.Add(BuildString(Label_Indice, Font10, Chunks, Element.ALIGN_JUSTIFIED));

                l_Paragraph.Add(new iTextSharp.text.Paragraph(" ", Font10));

                iTextSharp.text.pdf.PdfPTable l_PdfPTable = new iTextSharp.text.pdf.PdfPTable(8);
                l_PdfPTable.WidthPercentage = 100;
                l_PdfPTable.ExtendLastRow = false;
                l_PdfPTable.HeaderRows = 1;
                // Widths match the structural-type table: the label column takes 4 of 21 parts.
                l_PdfPTable.SetWidths(new float[8] { 4.0F, 2.0F, 3.0F, 2.0F, 3.0F, 2.0F, 3.0F, 2.0F });

                Label_Indice = "? Distribución de registros evaluados, suma y promedio asegurable, asegurado y retenido por zona, con orden de mayor a menor suma retenida ?.";
                Chunks = new List<Chunk>();
                Chunks.Add(new Chunk("Tabla " + indice_tabla.ToString(), Font9Bold));
                indice_tabla++;
                Chunks.Add(new Chunk("(Valores " + dinamicText.Moneda.ToString() + ")", Font9));

                // Here BuildString receives ALIGN_CENTER instead of ALIGN_JUSTIFIED, so this
                // caption's text is aligned differently from the other three, while the cell
                // itself is centered in all four.
                l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(BuildString(Label_Indice, Font9, Chunks, Element.ALIGN_CENTER)) { Colspan = 9, Border = Rectangle.NO_BORDER, HorizontalAlignment = Element.ALIGN_CENTER });

                l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(otroConcepto.Label, Font7Bold)) { BorderWidthTop = 1f, BorderWidthLeft = 0f, BorderWidthRight = 1f, HorizontalAlignment = Element.ALIGN_CENTER });

                AddHeaderTable(ref l_PdfPTable);
                for (int i = 0; i < otroConcepto.SumasAsegurables.Count; i++)
                {
                    // Zone names are left-aligned, like the structural-type labels.
                    l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase(otroConcepto.SumasAsegurables[i].Value_Filtro, Font7)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1f, PaddingTop = 3f, PaddingBottom = 3f, HorizontalAlignment = Element.ALIGN_LEFT });
                    AddBody(ref l_PdfPTable, otroConcepto.SumasAsegurables[i]);
                }

                l_PdfPTable.AddCell(new iTextSharp.text.pdf.PdfPCell(new iTextSharp.text.Phrase("Total", Font7Bold)) { Border = Rectangle.NO_BORDER, BorderWidthRight = 1f, PaddingTop = 3f, PaddingBottom = 3f, BorderWidthBottom = 1f, HorizontalAlignment = Element.ALIGN_CENTER });
                AddFooterTable(ref l_PdfPTable);

                l_Paragraph.Add(l_PdfPTable);

                l_Paragraph.SetLeading(1, 1);
                return l_Paragraph;
            }
        }
    }
}
