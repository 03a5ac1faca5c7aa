/*
 * Builds two bordered iTextSharp tables for the earthquake scenario report, exposed as read-only
 * properties of the partial PDFContent class. Both getters read from
 * dinamicText.Escenario_SISMO.reporteEscenario. Each one adds a header row, then one row per
 * result item, and returns the table wrapped in a Paragraph. Tabla_SISMO_1 has eight columns of
 * per-state figures and ends with a totals row. Tabla_SISMO_2 has nine columns of per-policy
 * figures and has no totals row. Nothing is cached, so every property read builds new objects from
 * whatever data the report holds at that moment.
 */
using iTextSharp.text;
using iTextSharp.text.pdf;
using iTextSharp.text.pdf.draw;
using System.Drawing.Drawing2D;
using NorroRo.PDF.Reporte;

using System.IO;
using System.Net;
using Image = iTextSharp.text.Image;
using System.Runtime.CompilerServices;
using NorroRo.Locale;
using static System.Net.Mime.MediaTypeNames;
using static System.Net.WebRequestMethods;
using File = System.IO.File;
using PdfWriter = iTextSharp.text.pdf.PdfWriter;

namespace NorroRo.PDF.Reporte
{
    public partial class PDFContent
    {
        #region GENERAR TABLA ESCENARIO SISMO 1: ACUMULACIÓN POR ESTADO
        /// <summary>
        /// Read-only property whose getter builds the whole per-state table on each access, so two
        /// reads give two separate Paragraph objects.
        /// </summary>
        public Paragraph Tabla_SISMO_1
        {
            get
            {
                // Rows appear in the order this sequence enumerates. The getter does no sorting or
                // filtering. If the sequence is null, the foreach further down throws a
                // NullReferenceException.
                var p = dinamicText.Escenario_SISMO.reporteEscenario.ResultadoPorEstado;

                Paragraph paragraph = new Paragraph
                {
                    
                };
                // AddCell fills cells left to right and wraps to a new row after eight, so every
                // row below must add exactly eight cells. One missing or extra cell would shift
                // all later cells into the wrong columns. HeaderRows = 1 repeats the first row at
                // the top of each page when the table splits. ExtendLastRow = false keeps the last
                // row from being stretched to the bottom of the page.
                PdfPTable table = new PdfPTable(8)
                {
                    WidthPercentage = 100,
                    ExtendLastRow = false,
                    HeaderRows = 1,
                };
                // Shared top and bottom padding, in points, for every header, data and totals
                // cell, so all rows use the same spacing.
                float padding = 2;
                // Relative widths whose count must match the eight columns. Because all eight
                // values are equal, each column gets 2/16, or 12.5 %, of the table width.
                table.SetWidths(new float[] { 2, 2, 2, 2, 2, 2, 2, 2 });

                
                // Cabecera 
                table.AddCell(new PdfPCell(new Phrase("ESTADO", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 1,
                    BorderWidthRight = 1,
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom = padding,
                    PaddingTop = padding
                });
                // From this cell on, the left width is 0 and only the right width is set. Each
                // vertical line is then drawn once, by the cell to its left, instead of twice
                // where neighbours meet.
                table.AddCell(new PdfPCell(new Phrase("REGISTROS", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom=padding,
                    PaddingTop = padding
                });
                // Header cells for the amounts are right-aligned (Element.ALIGN_RIGHT), matching
                // the right-aligned figures below them. Element.ALIGN_MIDDLE centres the text
                // vertically, so wrapped and single-line headers share a middle line.
                table.AddCell(new PdfPCell(new Phrase("VALOR ASEGURABLE ("+dinamicText.Moneda.ToString()+")", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom=padding,
                    PaddingTop=padding
                });

                // Each currency header adds the text of dinamicText.Moneda in parentheses, so the
                // column labels name the same currency used for the figures below.
                table.AddCell(new PdfPCell(new Phrase("VALOR ASEGURADO ("+dinamicText.Moneda.ToString()+")", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom = padding,
                    PaddingTop= padding
                });

                table.AddCell(new PdfPCell(new Phrase("VALOR RETENIDO ("+dinamicText.Moneda.ToString()+")", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom = padding,
                    PaddingTop = padding
                });
                table.AddCell(new PdfPCell(new Phrase("PÉRDIDA TOTAL ("+dinamicText.Moneda.ToString()+")", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom=padding,
                    PaddingTop= padding
                });
                table.AddCell(new PdfPCell(new Phrase("PÉRDIDA RETENIDA ("+dinamicText.Moneda.ToString()+")", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom= padding,
                    PaddingTop = padding
                });
                // The percentage header has no currency suffix because its column holds relative
                // values, not amounts.
                table.AddCell(new PdfPCell(new Phrase("% REL. PÉRDIDA RETENIDA TOTAL", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom = padding,
                    PaddingTop = padding
                });

                //Contenido de la tabla.
                foreach (ResultadoEstado a in p)
                {
                    // Border = Rectangle.TOP_BORDER keeps only the top edge, so each data row
                    // draws a line above itself. Only the first cell adds left and right widths to
                    // close the outer left edge. The later cells set only the right width.
                    table.AddCell(new PdfPCell(new Phrase(a.Estado, Font7))
                    {
                        Border = Rectangle.TOP_BORDER,
                        BorderWidthLeft = 1,
                        PaddingTop = padding,
                        BorderWidthRight = 1,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_CENTER,
                    });
                    // Every field is used as given, so any number formatting must already be in
                    // the row object. The getter adds no formatting to per-row values.
                    table.AddCell(new PdfPCell(new Phrase(a.TotalRegistros, Font7))
                    {
                        Border = Rectangle.TOP_BORDER,
                        BorderWidthRight = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_CENTER,
                    });
                    // The "$" is added here to the field text, and the currency amount cells are
                    // right-aligned so figures line up on their last digit.
                    table.AddCell(new PdfPCell(new Phrase("$" + a.ValorAsegurable, Font7))
                    {
                        Border = Rectangle.TOP_BORDER,
                        BorderWidthRight = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_RIGHT,
                    });
                    table.AddCell(new PdfPCell(new Phrase("$" + a.ValorAsegurado, Font7))
                    {
                        Border = Rectangle.TOP_BORDER,
                        BorderWidthRight = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_RIGHT,
                    });
                    table.AddCell(new PdfPCell(new Phrase("$" + a.ValorRetenido, Font7))
                    {
                        Border = Rectangle.TOP_BORDER,
                        BorderWidthRight = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_RIGHT,
                    });
                    table.AddCell(new PdfPCell(new Phrase("$" + a.ValorPerdidaTotal, Font7))
                    {
                        Border = Rectangle.TOP_BORDER,
                        BorderWidthRight = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_RIGHT,
                    });
                    table.AddCell(new PdfPCell(new Phrase("$" + a.ValorPerdidaRetenida, Font7))
                    {
                        Border = Rectangle.TOP_BORDER,
                        BorderWidthRight = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_RIGHT,
                    });
                    // The percentage text gets no "$" prefix and is printed exactly as the row
                    // object supplies it.
                    table.AddCell(new PdfPCell(new Phrase(a.Porcentaje, Font7))
                    {
                        Border = Rectangle.TOP_BORDER,
                        BorderWidthRight = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_RIGHT,
                    });
                }

                // Final de acumulaciones
                table.AddCell(new PdfPCell(new Phrase("TOTAL", Font7))
                {
                    Border = Rectangle.TOP_BORDER,
                    PaddingTop = padding,
                    PaddingBottom = padding,
                    BorderWidthBottom = 1,
                    BorderWidthLeft = 1,
                    BorderWidthRight = 1,
                    HorizontalAlignment = Element.ALIGN_CENTER,
                });
                // Unlike the per-row cells, the totals row formats numbers itself. ToString("N0")
                // uses the current culture, adds group separators and rounds to no decimals, so
                // 1234567.6 becomes "1,234,568" under an en-US culture. The totals cells set
                // BorderWidthBottom = 1 because the data rows only draw lines above themselves,
                // and this row is the only one that closes the table's bottom edge.
                table.AddCell(new PdfPCell(new Phrase((dinamicText.Escenario_SISMO.reporteEscenario.Total_Incisos_Perdidas_Real).ToString("N0"), Font7))
                {
                    Border = Rectangle.TOP_BORDER,
                    PaddingTop = padding,
                    PaddingBottom = padding,
                    BorderWidthBottom = 1,
                    BorderWidthRight = 1,
                    HorizontalAlignment = Element.ALIGN_CENTER,
                });
                // The insurable and insured totals read ValorAsegurable and ValorAsegurado, while
                // the count, retained value and loss totals read the *_Real members. A change to
                // one source needs checking against the others.
                table.AddCell(new PdfPCell(new Phrase("$" + dinamicText.Escenario_SISMO.reporteEscenario.ValorAsegurable.ToString("N0"), Font7))
                {
                    Border = Rectangle.TOP_BORDER,
                    PaddingTop = padding,
                    PaddingBottom = padding,
                    BorderWidthBottom = 1,
                    BorderWidthRight = 1,
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                });
                table.AddCell(new PdfPCell(new Phrase("$" + dinamicText.Escenario_SISMO.reporteEscenario.ValorAsegurado.ToString("N0"), Font7))
                {
                    Border = Rectangle.TOP_BORDER,
                    PaddingTop = padding,
                    PaddingBottom = padding,
                    BorderWidthBottom = 1,
                    BorderWidthRight = 1,
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                });
                // These totals come from separate report members and are not summed from the rows
                // above. The totals row therefore shows whatever the report holds, even when the
                // row list is empty; in that case the table has only the header and this row.
                table.AddCell(new PdfPCell(new Phrase("$" + dinamicText.Escenario_SISMO.reporteEscenario.ValorRetenido_Real.ToString("N0"), Font7))
                {
                    Border = Rectangle.TOP_BORDER,
                    PaddingTop = padding,
                    PaddingBottom = padding,
                    BorderWidthBottom = 1,
                    BorderWidthRight = 1,
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                });
                table.AddCell(new PdfPCell(new Phrase("$" + dinamicText.Escenario_SISMO.reporteEscenario.ValorPerdidaTotal_Real.ToString("N0"), Font7))
                {
                    Border = Rectangle.TOP_BORDER,
                    PaddingTop = padding,
                    PaddingBottom = padding,
                    BorderWidthBottom = 1,
                    BorderWidthRight = 1,
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                });
                table.AddCell(new PdfPCell(new Phrase("$" + dinamicText.Escenario_SISMO.reporteEscenario.ValorPerdidaRetenida_Real.ToString("N0"), Font7))
                {
                    Border = Rectangle.TOP_BORDER,
                    PaddingTop = padding,
                    PaddingBottom = padding,
                    BorderWidthBottom = 1,
                    BorderWidthRight = 1,
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                });
                // The percentage total is the fixed text "100.0%" and is not computed from the row
                // percentages.
                table.AddCell(new PdfPCell(new Phrase("100.0%", Font7))
                {
                    Border = Rectangle.TOP_BORDER,
                    PaddingTop = padding,
                    PaddingBottom = padding,
                    BorderWidthBottom = 1,
                    BorderWidthRight = 1,
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                });
                // The table is wrapped in a Paragraph, so the caller receives a Paragraph and not
                // a bare PdfPTable.
                paragraph.Add(table);
                // SetLeading takes a fixed leading of 1 point plus 1 times the font size. This
                // sets the line spacing of the wrapping paragraph, not of the table cells.
                paragraph.SetLeading(1f, 1f);
                return paragraph;
            }

        }
        #endregion

        #region GENERAR TABLA ESCENARIO SISMO 2: MAYORES ACUMULACIÓNES
        /// <summary>
        /// Read-only property whose getter builds the largest-records table on each access. It has
        /// no totals row, so the table ends after the last data row.
        /// </summary>
        public Paragraph Tabla_SISMO_2
        {
            get
            {
                // Rows follow the order in which ResultadoTop enumerates. This getter does not
                // sort or cut the list, so any ranking or limit must already be applied to that
                // sequence.
                var p = dinamicText.Escenario_SISMO.reporteEscenario.ResultadoTop;

                Paragraph paragraph = new Paragraph
                {
                    
                };
                // Nine cells per row: five descriptive columns and four currency columns. Compared
                // with the first table, this one has no insured-value column and no percentage
                // column. As before, every row must add exactly nine cells, or the later cells
                // shift into the wrong columns.
                PdfPTable table = new PdfPTable(9)
                {
                    WidthPercentage = 100,
                    ExtendLastRow = false,
                    HeaderRows = 1,
                };
                float padding = 2;
                // Relative widths summing to 18 for the nine columns. PÓLIZA and TIPO CONSTRUCCIÓN
                // each get 3/18 (about 16.7 %), USO and PISOS each get 1/18 (about 5.6 %), and the
                // rest get 2/18 (about 11.1 %).
                table.SetWidths(new float[] { 3, 2,3,1,1,2,2,2,2 });
                // Header cells in this table also set BorderWidthBottom = 1. Data rows here draw
                // lines under themselves rather than above, so the header must close its own
                // bottom edge.
                table.AddCell(new PdfPCell(new Phrase("PÓLIZA", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 1,
                    BorderWidthRight = 1,
                    BorderWidthBottom=1,
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom = padding,
                    PaddingTop = padding
                });
                
                // Cabecera 
                table.AddCell(new PdfPCell(new Phrase("ESTADO", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    BorderWidthBottom = 1,
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom = padding,
                    PaddingTop = padding
                });
                // Construction type gets a wider column than the other descriptive fields. Long
                // text still wraps inside the cell, and ALIGN_MIDDLE keeps shorter headers centred
                // beside it.
                table.AddCell(new PdfPCell(new Phrase("TIPO CONSTRUCCIÓN", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    BorderWidthBottom = 1,
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom = padding,
                    PaddingTop = padding
                });
                table.AddCell(new PdfPCell(new Phrase("USO", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    BorderWidthBottom = 1,
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom = padding,
                    PaddingTop = padding
                });
                table.AddCell(new PdfPCell(new Phrase("PISOS", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    BorderWidthBottom = 1,
                    HorizontalAlignment = Element.ALIGN_CENTER,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom = padding,
                    PaddingTop = padding
                });
                
                // Currency headers again add the text of dinamicText.Moneda and are right-aligned
                // to match the "$" amounts below.
                table.AddCell(new PdfPCell(new Phrase("VALOR ASEGURABLE (" + dinamicText.Moneda.ToString() + ")", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    BorderWidthBottom = 1,
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom = padding,
                    PaddingTop = padding
                });

                table.AddCell(new PdfPCell(new Phrase("VALOR RETENIDO (" + dinamicText.Moneda.ToString() + ")", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    BorderWidthBottom = 1,
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom = padding,
                    PaddingTop = padding
                });
                table.AddCell(new PdfPCell(new Phrase("PÉRDIDA TOTAL (" + dinamicText.Moneda.ToString() + ")", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    BorderWidthBottom = 1,
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom = padding,
                    PaddingTop = padding
                });
                table.AddCell(new PdfPCell(new Phrase("PÉRDIDA RETENIDA (" + dinamicText.Moneda.ToString() + ")", Font6Bold))
                {
                    BorderWidthTop = 1,
                    BorderWidthLeft = 0,
                    BorderWidthRight = 1,
                    BorderWidthBottom= 1,
                    HorizontalAlignment = Element.ALIGN_RIGHT,
                    VerticalAlignment = Element.ALIGN_MIDDLE,
                    PaddingBottom = padding,
                    PaddingTop = padding
                });
                

                //Contenido de la tabla.
                foreach (ResultadoRegistrosTop a in p)
                {
                    // Border = Rectangle.NO_BORDER clears every edge first, then the bottom and right widths draw a
                    // grid line under each row. The first cell also adds the left edge, so the
                    // table closes on the left without a separate closing row.
                    table.AddCell(new PdfPCell(new Phrase(a.NumPoliza, Font7))
                    {
                        Border = Rectangle.NO_BORDER,
                        BorderWidthLeft = 1,
                        BorderWidthBottom = 1,
                        PaddingTop = padding,
                        BorderWidthRight = 1,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_CENTER,
                    });
                    // Set Border before the widths in each initializer. Setting Border afterwards
                    // would replace the sides turned on by the width setters and remove the grid
                    // lines.
                    table.AddCell(new PdfPCell(new Phrase(a.Estado, Font7))
                    {
                        Border = Rectangle.NO_BORDER,
                        BorderWidthRight = 1,
                        BorderWidthBottom = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_CENTER,
                    });
                    table.AddCell(new PdfPCell(new Phrase(a.Tipo_Construccion, Font7))
                    {
                        Border = Rectangle.NO_BORDER,
                        BorderWidthRight = 1,
                        BorderWidthBottom = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_CENTER,
                    });
                    table.AddCell(new PdfPCell(new Phrase(a.Uso, Font7))
                    {
                        Border = Rectangle.NO_BORDER,
                        BorderWidthRight = 1,
                        BorderWidthBottom = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_CENTER,
                    });
                    // Descriptive fields, including the floor count, are printed as given and
                    // centred. Only the four amount columns get a "$" prefix and right alignment.
                    table.AddCell(new PdfPCell(new Phrase(a.Pisos, Font7))
                    {
                        Border = Rectangle.NO_BORDER,
                        BorderWidthRight = 1,
                        BorderWidthBottom = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_CENTER,
                    });
                    // Amount text is the "$" prefix joined with the row object's field, so
                    // formatting such as separators or decimals comes from that field.
                    table.AddCell(new PdfPCell(new Phrase("$" + a.ValorAsegurable , Font7))
                    {
                        Border = Rectangle.NO_BORDER,
                        BorderWidthRight = 1,
                        BorderWidthBottom = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_RIGHT,
                    });
                    table.AddCell(new PdfPCell(new Phrase("$" + a.ValorRetenido, Font7))
                    {
                        Border = Rectangle.NO_BORDER,
                        BorderWidthRight = 1,
                        BorderWidthBottom = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_RIGHT,
                    });
                    table.AddCell(new PdfPCell(new Phrase("$" + a.ValorPerdidaTotal, Font7))
                    {
                        Border = Rectangle.NO_BORDER,
                        BorderWidthRight = 1,
                        BorderWidthBottom = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_RIGHT,
                    });
                    // This is the ninth cell, which completes the row. With an empty ResultadoTop,
                    // the table has only the header row.
                    table.AddCell(new PdfPCell(new Phrase("$" + a.ValorPerdidaRetenida, Font7))
                    {
                        Border = Rectangle.NO_BORDER,
                        BorderWidthRight = 1,
                        BorderWidthBottom = 1,
                        PaddingTop = padding,
                        PaddingBottom = padding,
                        HorizontalAlignment = Element.ALIGN_RIGHT,
                    });
                }

                
                // The table is wrapped in a Paragraph with the same leading as the first table, so
                // both scenario tables are placed in the document the same way.
                paragraph.Add(table);
                paragraph.SetLeading(1f, 1f);
                return paragraph;
            }
        }
        #endregion

    }
}
