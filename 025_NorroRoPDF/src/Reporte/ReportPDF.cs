/*
 * Lays out a risk report for an insured property portfolio as a PDF. It takes text blocks, tables
 * and chart images that arrive prebuilt in a PDFContent and writes them into the Documento
 * inherited from PdfBaseEjecutivo. GenerateReporte hands that content to the writer's page-event
 * handler, then calls the section writers in a fixed order: cover, sections one to five, an
 * optional single-event loss section, and the index last. Each heading is a chunk with a generic
 * tag plus an anchor named destN, so the page event receives the tag and index entries can link to
 * the heading. The company and line of business decide which blocks appear.
 */
using iTextSharp.text;
using iTextSharp.text.exceptions;
using iTextSharp.text.html.simpleparser;
using iTextSharp.text.pdf;
using iTextSharp.text.pdf.draw;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using NorroRo.Common;

namespace NorroRo.PDF.Reporte
{
    /// <summary>
    /// Declares no fields of its own. Every method writes through members of the base class
    /// (Documento, pdfWriter, cb, url_logo, _h), so the methods depend on the document and writer
    /// that the base class sets up.
    /// </summary>
    public class ReportPDF : PdfBaseEjecutivo
    {
        /// <summary>
        /// Forwards every argument unchanged to the base constructor; the optional logo, file name,
        /// config and landscape flag are used there, not in this class.
        /// </summary>
        public ReportPDF(ILogger _logger, string? logo = null, string? name_file = null, PDFConfig customConfig = null, bool landscape = false) : base(_logger, logo, name_file, customConfig, landscape)
        {

        }

        /// <summary>
        /// Entry point that writes the whole report in one pass. Content runs on without breaks
        /// inside each group: the summary, sections one and two and the sums insured share pages,
        /// then a page break; PML, premium, deviation and ranking share pages, then another break.
        /// </summary>
        public void GenerateReporte(PDFContent pdfContent)
        {
            // The cast throws InvalidCastException when the writer's page event is some other
            // type, so an ITextEvents handler has to be installed on pdfWriter before this runs.
            var EventHandler = (ITextEvents)pdfWriter.PageEvent;
            // The content is stored on the handler before any section is written, so anything the
            // handler does per page or per generic tag can read the same PDFContent.
            EventHandler.pdf_content = pdfContent;

            // The cover goes first, and the NewPage after it keeps the summary off the cover page.
            PDFPortada(pdfContent);
            Documento.NewPage();
            PDFPrimeraSeccion(pdfContent);
            PDFSegundaSeccion(pdfContent);
            PDFTerceraSeccion(pdfContent);
            Documento.NewPage();
            PDFCuartaSeccion(pdfContent);
            PDFQuintaSeccion(pdfContent);
            PDFSextaSeccion(pdfContent);
            Documento.NewPage();

            // Either scenario being set leads to PDF_Escenario, but that method writes only when
            // Escenario_SISMO is set. With only Escenario_HIDRO present it adds nothing, and
            // iText's NewPage does not start another page while the current one is empty.
            if(pdfContent.dinamicText.Escenario_HIDRO!=null || pdfContent.dinamicText.Escenario_SISMO != null)
            {
                PDF_Escenario(pdfContent);
                Documento.NewPage();
            }

            // The index comes last, so getTOC is read only after every heading in the earlier
            // sections has been laid out. The index therefore fills the final pages instead of
            // following the cover.
            PDFIndice(pdfContent, EventHandler);
            Documento.NewPage();
        }

        #region ESCENARIO

        /// <summary>
        /// Writes section six, the loss from a single earthquake event, entirely from
        /// Escenario_SISMO. It covers the event data, a location chart, portfolio figures, a
        /// results table, a state chart, the table of top-loss locations and comments. When
        /// Escenario_SISMO is null it writes nothing.
        /// </summary>
        private void PDF_Escenario(PDFContent pdfContent)
        {
            if (pdfContent.dinamicText.Escenario_SISMO != null)
            {
                // The visible heading has three spaces after the number and the generic tag has
                // four, as in every numbered heading here. The printed text and the tag text are
                // separate strings that must be edited together.
                Chunk Chunk = new Chunk("6.   Pérdidas por evento", pdfContent.Font12Bold);
                Chunk.SetGenericTag("6.    Pérdidas por evento");
                Anchor Anchor = new Anchor(Chunk);
                // The anchor name dest27 turns this heading into a named destination, which a
                // chunk using SetLocalGoto with the same name can jump to.
                Anchor.Name = "dest27";
                Documento.Add(new Paragraph(Anchor));
                // The single-space paragraphs in Font10Red only add vertical space between blocks;
                // the gap is the line height of that font.
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

                Documento.Add(new Paragraph(pdfContent.dinamicText.Escenario_SISMO.Nombre, pdfContent.Font11) { Alignment = Element.ALIGN_CENTER });
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

                Documento.Add(new Paragraph("Características del evento", pdfContent.Font11));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                // Region, Fecha, Hora, Magnitud, Epicentro and Profundidad go into chunks exactly
                // as received, so they must already be formatted strings. Only latitude and
                // longitude are converted in this method.
                Documento.Add(new Paragraph(new Phrase { new Chunk("Región: ", pdfContent.Font10Bold), new Chunk(pdfContent.dinamicText.Escenario_SISMO.Region, pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });
                Documento.Add(new Paragraph(new Phrase { new Chunk("Fecha: ", pdfContent.Font10Bold), new Chunk(pdfContent.dinamicText.Escenario_SISMO.Fecha, pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });
                Documento.Add(new Paragraph(new Phrase { new Chunk("Hora: ", pdfContent.Font10Bold), new Chunk(pdfContent.dinamicText.Escenario_SISMO.Hora, pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });
                Documento.Add(new Paragraph(new Phrase { new Chunk("Magnitud: ", pdfContent.Font10Bold), new Chunk(pdfContent.dinamicText.Escenario_SISMO.Magnitud, pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });
                Documento.Add(new Paragraph(new Phrase { new Chunk("Epicentro: ", pdfContent.Font10Bold), new Chunk(pdfContent.dinamicText.Escenario_SISMO.Epicentro, pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });
                // Latitud and Longitud go through ToString with the current culture, so the
                // decimal separator depends on the machine; 19.43 can print as "19,43°". These
                // coordinate lines use the regular font and five leading spaces so they sit nested
                // under Epicentro.
                Documento.Add(new Paragraph(new Phrase { new Chunk("     Latitud: ", pdfContent.Font10), new Chunk(pdfContent.dinamicText.Escenario_SISMO.Latitud.ToString()+"°", pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });
                Documento.Add(new Paragraph(new Phrase { new Chunk("     Longitud: ", pdfContent.Font10), new Chunk(pdfContent.dinamicText.Escenario_SISMO.Longitud.ToString() + "°", pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });
                Documento.Add(new Paragraph(new Phrase { new Chunk("     Profundidad: ", pdfContent.Font10), new Chunk(pdfContent.dinamicText.Escenario_SISMO.Profundidad, pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });

                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                Documento.Add(pdfContent.Parrafo_EventoSismo_1);
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

                // The cast throws InvalidCastException when the chart stream is not a
                // MemoryStream. ToArray copies the whole buffer whatever the stream's position, so
                // the stream need not be rewound.
                MemoryStream ms = (MemoryStream)pdfContent.dinamicText.Grafica_EventoUbicaciones;
                Image image_banner = Image.GetInstance(ms.ToArray());
                float banner_width = 0, banner_height = 500;
                // The chart is scaled to a 500-point height with its aspect ratio kept, then both
                // sides are halved, so every chart ends 250 points tall. Example: a 1000×800 image
                // gives 500/800 = 0.625, width 625, final size 312.5 × 250.
                var percentage_scaled = banner_height / image_banner.Height;
                banner_width = image_banner.Width * percentage_scaled;
                image_banner.BorderWidth = 0;
                image_banner.ScaleAbsolute(banner_width / 2, banner_height / 2);
                image_banner.Alignment = Element.ALIGN_CENTER;

                Phrase Pie1 = pdfContent.PieImagen_6_Sismo;

                // A one-column table without borders holds the image and its caption
                // (PieImagen_6_Sismo) as two centred cells stacked in one element.
                PdfPTable Tabla1 = new PdfPTable(1);
                PdfPCell cell1 = new PdfPCell(image_banner);
                PdfPCell pieimage1 = new PdfPCell(Pie1);
                cell1.HorizontalAlignment = Element.ALIGN_CENTER;
                pieimage1.HorizontalAlignment = Element.ALIGN_CENTER;
                cell1.Border = Rectangle.NO_BORDER;
                pieimage1.Border = Rectangle.NO_BORDER;

                Tabla1.AddCell(cell1);
                Tabla1.AddCell(pieimage1);

                Documento.Add(Tabla1);
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

                Documento.Add(new Paragraph("Pérdida esperada de los valores retenidos", pdfContent.Font11));

                // This Font7 spacer, with 1 point of spacing before and after, makes a tighter gap
                // than the Font10Red spacers used elsewhere.
                Documento.Add(new Paragraph(" ", pdfContent.Font7) { SpacingAfter = 1 , SpacingBefore=1});
                Documento.Add(new Paragraph("Características de la cartera evaluada:", pdfContent.Font10));
                // The validity period shown is the report-wide Fecha_Corte, not a date taken from
                // the scenario.
                Documento.Add(new Paragraph(new Phrase { new Chunk("Vigencia: ", pdfContent.Font10Bold), new Chunk(pdfContent.dinamicText.Fecha_Corte, pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });
                Documento.Add(new Paragraph(new Phrase { new Chunk("Número de ubicaciones: ", pdfContent.Font10Bold), new Chunk(pdfContent.dinamicText.Escenario_SISMO.reporteEscenario.Total_Incisos, pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });
                // Money values get a literal "$" prefix and no other formatting here. Any
                // thousands separators or decimals must already be in ValorRetenido,
                // ValorPerdidaTotal and ValorPerdidaRetenida.
                Documento.Add(new Paragraph(new Phrase { new Chunk("Valor retenido: ", pdfContent.Font10Bold), new Chunk("$"+pdfContent.dinamicText.Escenario_SISMO.reporteEscenario.ValorRetenido, pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });
                Documento.Add(new Paragraph(new Phrase { new Chunk("Registros con pérdidas: ", pdfContent.Font10Bold), new Chunk(pdfContent.dinamicText.Escenario_SISMO.reporteEscenario.Total_Incisos_Perdidas, pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });
                Documento.Add(new Paragraph(new Phrase { new Chunk("Pérdida total: ", pdfContent.Font10Bold), new Chunk("$"+pdfContent.dinamicText.Escenario_SISMO.reporteEscenario.ValorPerdidaTotal, pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });
                Documento.Add(new Paragraph(new Phrase { new Chunk("Pérdida retenida: ", pdfContent.Font10Bold), new Chunk("$"+pdfContent.dinamicText.Escenario_SISMO.reporteEscenario.ValorPerdidaRetenida, pdfContent.Font10) }) { Alignment = Element.ALIGN_LEFT });

                Documento.Add(new Paragraph(" ", pdfContent.Font7));
                Documento.Add(new Paragraph("Resultados", pdfContent.Font10Bold));
                Documento.Add(pdfContent.Parrafo_EventoSismo_2);
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                // Tabla_SISMO_1 and Tabla_SISMO_2 are tables built elsewhere; this method only
                // places them among the paragraphs.
                Documento.Add(pdfContent.Tabla_SISMO_1);
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

                // The second chart reuses the locals from the first and gets the same
                // 250-point-height scaling, this time for Grafica_EventoEstados with the caption
                // PieImagen_7_Sismo.
                ms = (MemoryStream)pdfContent.dinamicText.Grafica_EventoEstados;
                image_banner = Image.GetInstance(ms.ToArray());
                banner_width = 0; banner_height = 500;
                percentage_scaled = banner_height / image_banner.Height;
                banner_width = image_banner.Width * percentage_scaled;
                image_banner.BorderWidth = 0;
                image_banner.ScaleAbsolute(banner_width / 2, banner_height / 2);
                image_banner.Alignment = Element.ALIGN_CENTER;

                Pie1 = pdfContent.PieImagen_7_Sismo;

                Tabla1 = new PdfPTable(1);
                cell1 = new PdfPCell(image_banner);
                pieimage1 = new PdfPCell(Pie1);
                cell1.HorizontalAlignment = Element.ALIGN_CENTER;
                pieimage1.HorizontalAlignment = Element.ALIGN_CENTER;
                cell1.Border = Rectangle.NO_BORDER;
                pieimage1.Border = Rectangle.NO_BORDER;

                Tabla1.AddCell(cell1);
                Tabla1.AddCell(pieimage1);

                Documento.Add(Tabla1);
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

                Documento.Add(new Paragraph("Ubicaciones con las mayores pérdidas", pdfContent.Font10Bold));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                Documento.Add(pdfContent.Parrafo_EventoSismo_3);
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                Documento.Add(pdfContent.Tabla_SISMO_2);
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

                // Unlike the headings above it, "Comentarios:" has no anchor and no generic tag.
                Documento.Add(new Paragraph("Comentarios:", pdfContent.Font10));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                Documento.Add(pdfContent.Parrafo_EventoSismo_4);
                Documento.Add(pdfContent.Parrafo_EventoSismo_5);
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            }
        }

        #endregion
        /// <summary>
        /// Builds the cover page. Unlike the rest of the report, it reads the logo from url_logo
        /// and its target height from _h, both from the base class, and it draws three rules
        /// directly on the canvas.
        /// </summary>
        public void PDFPortada(PDFContent pdfContent)
        {
            // The logo is scaled like the charts but against _h instead of 500. The width keeps
            // the aspect ratio and both sides are halved, so the logo ends _h/2 points tall.
            Image logo1 = Image.GetInstance(url_logo);
            float banner_width = 0, banner_height = _h;
            var percentage_scaled = banner_height / logo1.Height;
            banner_width = logo1.Width * percentage_scaled;
            logo1.BorderWidth = 0;

            logo1.ScaleAbsolute(banner_width / 2, _h / 2);
            logo1.Alignment = Element.ALIGN_CENTER;

            Documento.Add(pdfContent.Titulo_Documento);
            Documento.Add(new Paragraph(" ", pdfContent.PortadaFont));
            Documento.Add(new Paragraph(" ", pdfContent.PortadaFont));
            Documento.Add(pdfContent.Nombre_Cartera_Portada);
            // The company name and cut-off date come from dinamicText; the title, portfolio name
            // and "prepared by" blocks are prebuilt elements in PDFContent.
            Documento.Add(new Paragraph(pdfContent.dinamicText.Nombre_Empresa, pdfContent.PortadaFont16BOLDBLACK) { Alignment = Element.ALIGN_CENTER });
            Documento.Add(new Paragraph(pdfContent.dinamicText.Fecha_Corte, pdfContent.PortadaFont16RED) { Alignment = Element.ALIGN_CENTER });
            // Empty paragraphs serve only for their SpacingAfter and push the next elements down;
            // the four in a row below move the date further down the page.
            Documento.Add(new Paragraph("") { SpacingAfter = 10 });
            Documento.Add(logo1);
            Documento.Add(new Paragraph("", pdfContent.PortadaFont16RED) { Alignment = Element.ALIGN_CENTER, });
            Documento.Add(pdfContent.Elaborado_Por);
            Documento.Add(new Paragraph("", pdfContent.PortadaFont12Italic) { SpacingAfter = 10 });
            Documento.Add(new Paragraph("", pdfContent.PortadaFont12Italic) { SpacingAfter = 10 });
            Documento.Add(new Paragraph("", pdfContent.PortadaFont12Italic) { SpacingAfter = 10 });
            Documento.Add(new Paragraph("", pdfContent.PortadaFont12Italic) { SpacingAfter = 10 });
            // The month name follows the current culture and is upper-cased. It shows when the
            // report was generated, not Fecha_Corte.
            Documento.Add(new Paragraph(DateTime.Now.ToString("MMMM yyyy").ToUpper(), pdfContent.PortadaFont14RED) { Alignment = Element.ALIGN_CENTER, });

            //>>LINEAS
            cb.SetLineWidth(1f);
            // GetBottom(105) is 105 points above the bottom edge of the page. These strokes land
            // on the cover because GenerateReporte calls NewPage only after this method returns.
            // The first rule uses whatever stroke colour cb already has, since none is set before
            // it; the second is set to black.
            cb.MoveTo(40, Documento.PageSize.GetBottom(105));
            cb.LineTo(Documento.PageSize.Width - 40, Documento.PageSize.GetBottom(105));
            cb.Stroke();

            cb.SetColorStroke(new BaseColor(0, 0, 0));
            cb.SetLineWidth(1f);
            cb.MoveTo(40, Documento.PageSize.GetBottom(109));
            cb.LineTo(Documento.PageSize.Width - 40, Documento.PageSize.GetBottom(109));
            cb.Stroke();

            // This 2-point grey-green rule at 107 is stroked last and covers 106 to 108. It sits
            // centred between the 1-point rules at 105 and 109 with a half-point gap on each side.
            cb.SetColorStroke(new BaseColor(180, 191, 172));
            cb.SetLineWidth(2f);
            cb.MoveTo(40, Documento.PageSize.GetBottom(107));
            cb.LineTo(Documento.PageSize.Width - 40, Documento.PageSize.GetBottom(107));
            cb.Stroke();
        }
        /// <summary>
        /// Writes the index page from the entries that the page-event handler returns through
        /// getTOC. Each row is the entry's text, a dotted leader and a page number, and the text
        /// links to the heading's named destination.
        /// </summary>
        public void PDFIndice(PDFContent pdfContent, ITextEvents events)
        {
            int i = Documento.PageNumber;
            Chunk chunk = new Chunk("Índice", pdfContent.Font12Bold);
            // The index heading is registered with Page 0, which is the value the loop below
            // skips, so the index does not list itself.
            events.setTOC(new PageIndex { Name = "INDEX", Page = 0 });
            Paragraph p = new Paragraph(chunk) { Alignment = Element.ALIGN_CENTER };
            Documento.Add(p);


            List<PageIndex> items = events.getTOC();
            // A single DottedLineSeparator chunk is shared by every row; it fills the space
            // between the entry text and the page number.
            Chunk dottedLine = new Chunk(new DottedLineSeparator());
            foreach (PageIndex item in items)
            {
                // Any entry recorded with Page 0 is dropped, not only the INDEX entry.
                if (item.Page == 0)
                {
                    continue;
                }
                p = new Paragraph();
                // The entry text uses the default font, not one from pdfContent. SetLocalGoto
                // links it to the destination named in item.Name, so that name must match an
                // anchor name such as dest14 for the link to resolve.
                chunk = new Chunk(item.Text);
                chunk.SetLocalGoto(item.Name);

                p.Add(chunk);
                p.Add(dottedLine);
                // The printed page is item.Page plus one, so an entry recorded as 3 shows "4". The
                // number is added to the row as a nested paragraph after the leader.
                p.Add(new Paragraph(" " + (item.Page + 1).ToString()));
                Documento.Add(p);
            }

        }
        /// <summary>
        /// Writes the executive summary and the start of sections one and two. Which summary and
        /// background paragraphs appear depends on Ramo and on whether Errores reports any errors.
        /// </summary>
        public void PDFPrimeraSeccion(PDFContent pdfContent)
        {
            Chunk Chunk = new Chunk("Resumen Ejecutivo", pdfContent.Font12Bold);
            Chunk.SetGenericTag("Resumen Ejecutivo");
            // The chunk itself carries the dest0 destination, and this heading is centred, unlike
            // the numbered headings, which are left-aligned.
            Chunk.SetLocalDestination("dest0");
            Anchor Anchor = new Anchor(Chunk);
            Anchor.Name = "dest0";
            Documento.Add(new Paragraph(Chunk) { Alignment = Element.ALIGN_CENTER });
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

            Documento.Add(new Paragraph(pdfContent.reporteText.Portada_Titulo, pdfContent.Font12Bold) { Alignment = Element.ALIGN_CENTER });
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

            // RAMO.SISMO uses the _1 and _5 paragraph variants. Every other line of business uses
            // the H variants.
            if (pdfContent.dinamicText.Ramo == RAMO.SISMO)
            {
                Documento.Add(pdfContent.Parrafo_1);
            }
            else
            {
                Documento.Add(pdfContent.Parrafo_1H);
            }
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            Documento.Add(pdfContent.Parrafo_2);
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            // The && stops before Int32.Parse when Errores is null. Parse throws on a null or
            // non-numeric Total_Errores, and a value of "0" or below selects Parrafo_3_NOERRORES.
            // PDFSegundaSeccion repeats this test, so Parrafo_3 and the Registros No Evaluados
            // subsection always appear together.
            if (pdfContent.dinamicText.Errores != null && (Int32.Parse(pdfContent.dinamicText.Errores.Total_Errores) > 0))
            {
                Documento.Add(pdfContent.Parrafo_3);
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            }
            else
            {
                Documento.Add(pdfContent.Parrafo_3_NOERRORES);
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            }

            Documento.Add(pdfContent.Parrafo_4);
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

            // Numbered headings use Font12Bold and subsection headings Font11Bold. Subsection tags
            // start with seven spaces, which indents them against the numbered entries in the tag
            // text.
            Chunk chunk = new Chunk("1.   Generalidades de la Evaluación", pdfContent.Font12Bold);
            chunk.SetGenericTag("1.    Generalidades de la Evaluación");
            Anchor anchor = new Anchor(chunk);
            anchor.Name = "dest1";
            Documento.Add(new Paragraph(anchor));
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            chunk = new Chunk("Antecedentes", pdfContent.Font11Bold);
            chunk.SetGenericTag("       Antecedentes");
            anchor = new Anchor(chunk);
            anchor.Name = "dest2";
            Documento.Add(new Paragraph(anchor));
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            // The same SISMO test as in the summary picks Parrafo_5 or Parrafo_5H for the
            // background.
            if (pdfContent.dinamicText.Ramo == RAMO.SISMO)
            {
                Documento.Add(pdfContent.Parrafo_5);
            }
            else
            {
                Documento.Add(pdfContent.Parrafo_5H);
            }
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            Documento.Add(pdfContent.Parrafo_6);
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

            chunk = new Chunk("2.   Descripción y Análisis de la Cartera", pdfContent.Font12Bold);
            chunk.SetGenericTag("2.    Descripción y Análisis de la Cartera");
            anchor = new Anchor(chunk);
            anchor.Name = "dest3";
            Documento.Add(new Paragraph(anchor));
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            chunk = new Chunk("Distribución Geográfica de Inmuebles", pdfContent.Font11Bold);
            chunk.SetGenericTag("       Distribución Geográfica de Inmuebles");
            anchor = new Anchor(chunk);
            anchor.Name = "dest4";
            Documento.Add(new Paragraph(anchor));
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            Documento.Add(pdfContent.Parrafo_7);
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
        }
        /// <summary>
        /// Continues section two with the geographic distribution chart Grafica_1, captioned by
        /// PieImagen_1, and, when errors exist, the unevaluated-records subsection. No heading
        /// comes before the chart, so it follows Parrafo_7 from the previous method.
        /// </summary>
        public void PDFSegundaSeccion(PDFContent pdfContent)
        {
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            //MY_IMAGEN 1
            MemoryStream ms = (MemoryStream)pdfContent.dinamicText.Grafica_1;
            Image image_banner = Image.GetInstance(ms.ToArray());
            float banner_width = 0, banner_height = 500;
            var percentage_scaled = banner_height / image_banner.Height;
            banner_width = image_banner.Width * percentage_scaled;
            image_banner.BorderWidth = 0;
            image_banner.ScaleAbsolute(banner_width / 2, banner_height / 2);
            image_banner.Alignment = Element.ALIGN_CENTER;

            Phrase Pie1 = pdfContent.PieImagen_1;



            PdfPTable Tabla1 = new PdfPTable(1);
            PdfPCell cell1 = new PdfPCell(image_banner);
            PdfPCell pieimage1 = new PdfPCell(Pie1);
            cell1.HorizontalAlignment = Element.ALIGN_CENTER;
            pieimage1.HorizontalAlignment = Element.ALIGN_CENTER;
            cell1.Border = Rectangle.NO_BORDER;
            pieimage1.Border = Rectangle.NO_BORDER;

            Tabla1.AddCell(cell1);
            Tabla1.AddCell(pieimage1);

            Documento.Add(Tabla1);
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            // dest5 is written only under this condition, so in a report without errors the anchor
            // names jump from dest4 to dest6.
            if(pdfContent.dinamicText.Errores != null && (Int32.Parse(pdfContent.dinamicText.Errores.Total_Errores) > 0))
            {
                Chunk chunk = new Chunk("Registros No Evaluados", pdfContent.Font11Bold);
                chunk.SetGenericTag("       Registros No Evaluados");
                Anchor anchor = new Anchor(chunk);
                anchor.Name = "dest5";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                Documento.Add(pdfContent.Parrafo_8);
            }

        }
        /// <summary>
        /// This covers insured sums for the whole portfolio, then by use and by structural type.
        /// Extra breakdowns by zone, UEN, store, branch and office are added only for
        /// Compania.TELTAVIO.
        /// </summary>
        public void PDFTerceraSeccion(PDFContent pdfContent)
        {
            Documento.Add(new Paragraph(" ", pdfContent.Font10));

            // The visible headings in this method end with a period that the generic tag leaves
            // out.
            Chunk chunk = new Chunk("Sumas Asegurables Cartera.", pdfContent.Font11Bold);
            chunk.SetGenericTag("       Sumas Asegurables Cartera");
            Anchor anchor = new Anchor(chunk);
            anchor.Name = "dest6";
            Documento.Add(new Paragraph(anchor));
            Documento.Add(new Paragraph(" ", pdfContent.Font10));
            Documento.Add(pdfContent.Parrafo_9);
            Documento.Add(new Paragraph(" ", pdfContent.Font10));
            // Table_3 is a prebuilt table placed between the explanatory paragraph and the
            // Grafica_2 chart.
            Documento.Add(pdfContent.Table_3);
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));



            //MY_IMAGEN 2
            MemoryStream ms1 = (MemoryStream)pdfContent.dinamicText.Grafica_2;
            // Same 250-point-height scaling as the other charts; Grafica_2 is captioned by
            // PieImagen_2.
            Image image_banner2 = Image.GetInstance(ms1.ToArray());
            float banner_width = 0, banner_height = 500;
            var percentage_scaled = banner_height / image_banner2.Height;
            banner_width = image_banner2.Width * percentage_scaled;
            image_banner2.BorderWidth = 0;
            image_banner2.ScaleAbsolute(banner_width / 2, banner_height / 2);
            image_banner2.Alignment = Element.ALIGN_CENTER;

            Phrase Pie2 = pdfContent.PieImagen_2;



            PdfPTable Tabla2 = new PdfPTable(1);
            PdfPCell cell2 = new PdfPCell(image_banner2);
            PdfPCell pieimage2 = new PdfPCell(Pie2);
            cell2.HorizontalAlignment = Element.ALIGN_CENTER;
            pieimage2.HorizontalAlignment = Element.ALIGN_CENTER;
            cell2.Border = Rectangle.NO_BORDER;
            pieimage2.Border = Rectangle.NO_BORDER;

            Tabla2.AddCell(cell2);
            Tabla2.AddCell(pieimage2);

            Documento.Add(Tabla2);
            Documento.Add(new Paragraph(" ", pdfContent.Font10));
            // This page break puts the breakdowns by use and by structural type on a fresh page
            // after the portfolio chart.
            Documento.NewPage();


            chunk = new Chunk("Sumas Asegurables por Uso de la Cartera.", pdfContent.Font11Bold);
            chunk.SetGenericTag("       Sumas Asegurables por Uso de la Cartera");
            anchor = new Anchor(chunk);
            anchor.Name = "dest7";
            Documento.Add(new Paragraph(anchor));
            Documento.Add(new Paragraph(" ", pdfContent.Font10));
            // Parrafo_USO and Parrafo_TIPO are each added as one element, so any tables or text
            // inside these breakdowns are built into them beforehand.
            Documento.Add(pdfContent.Parrafo_USO);
            Documento.Add(new Paragraph(" ", pdfContent.Font10));
            Documento.Add(new Paragraph(" ", pdfContent.Font10));



            chunk = new Chunk("Sumas Asegurables por Tipo Estructural de la Cartera.", pdfContent.Font11Bold);
            chunk.SetGenericTag("       Sumas Asegurables por Tipo Estructural de la Cartera");
            anchor = new Anchor(chunk);
            anchor.Name = "dest8";
            Documento.Add(new Paragraph(anchor));
            Documento.Add(new Paragraph(" ", pdfContent.Font10));

            Documento.Add(pdfContent.Parrafo_TIPO);
            Documento.Add(new Paragraph(" ", pdfContent.Font10));
            Documento.Add(new Paragraph(" ", pdfContent.Font10));



            // The TELTAVIO-only breakdowns add index entries dest9 through dest13. For other
            // companies those entries never appear in the index.
            if (pdfContent.dinamicText.Compania == Compania.TELTAVIO)
            {
                // Ramo picks the zone breakdown. SISMO shows Zona_TEV with Parrafo_TEV; any other
                // value shows Zona_FHN with Parrafo_FHN. Both use the anchor dest9.
                if (pdfContent.dinamicText.Ramo == RAMO.SISMO)
                {
                    chunk = new Chunk("Sumas Asegurables por Zona_TEV de la Cartera.", pdfContent.Font11Bold);
                    chunk.SetGenericTag("       Sumas Asegurables por Zona_TEV de la Cartera");
                    anchor = new Anchor(chunk);
                    anchor.Name = "dest9";
                    Documento.Add(new Paragraph(anchor));
                    Documento.Add(new Paragraph(" ", pdfContent.Font10));
                    Documento.Add(pdfContent.Parrafo_TEV);

                }
                else
                {
                    chunk = new Chunk("Sumas Asegurables por Zona_FHN de la Cartera.", pdfContent.Font11Bold);
                    chunk.SetGenericTag("       Sumas Asegurables por Zona_FHN de la Cartera");
                    anchor = new Anchor(chunk);
                    anchor.Name = "dest9";
                    Documento.Add(new Paragraph(anchor));
                    Documento.Add(new Paragraph(" ", pdfContent.Font10));
                    Documento.Add(pdfContent.Parrafo_FHN);

                }




                // Within the TELTAVIO block, the UEN, store, branch and office breakdowns begin on
                // a new page.
                Documento.NewPage();
                // Two spacer paragraphs at the top of the new page before the UEN heading.
                Documento.Add(new Paragraph(" ", pdfContent.Font10));
                Documento.Add(new Paragraph(" ", pdfContent.Font10));




                chunk = new Chunk("Sumas Asegurables por UEN de la Cartera.", pdfContent.Font11Bold);
                chunk.SetGenericTag("       Sumas Asegurables por UEN de la Cartera");
                anchor = new Anchor(chunk);
                anchor.Name = "dest10";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10));
                Documento.Add(pdfContent.Parrafo_UEN);
                Documento.Add(new Paragraph(" ", pdfContent.Font10));


                chunk = new Chunk("Sumas Asegurables por Tienda de la Cartera.", pdfContent.Font11Bold);
                chunk.SetGenericTag("       Sumas Asegurables por Tienda de la Cartera");
                anchor = new Anchor(chunk);
                anchor.Name = "dest11";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10));
                Documento.Add(pdfContent.Parrafo_Tienda);
                Documento.Add(new Paragraph(" ", pdfContent.Font10));
                Documento.Add(new Paragraph(" ", pdfContent.Font10));


                chunk = new Chunk("Sumas Asegurables por Sucursal de la Cartera.", pdfContent.Font11Bold);
                chunk.SetGenericTag("       Sumas Asegurables por Sucursal de la Cartera");
                anchor = new Anchor(chunk);
                anchor.Name = "dest12";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10));
                Documento.Add(pdfContent.Parrafo_Sucursal);
                Documento.Add(new Paragraph(" ", pdfContent.Font10));


                chunk = new Chunk("Sumas Asegurables por Oficina de la Cartera.", pdfContent.Font11Bold);
                chunk.SetGenericTag("       Sumas Asegurables por Oficina de la Cartera");
                anchor = new Anchor(chunk);
                anchor.Name = "dest13";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10));
                Documento.Add(pdfContent.Parrafo_Oficina);
                Documento.Add(new Paragraph(" ", pdfContent.Font10));




            }
        }
        /// <summary>
        /// Section three, probable maximum loss: an introduction, the PML subsection with two
        /// charts, and the retained-PML-by-zone table when Pml_zonas is set.
        /// </summary>
        public void PDFCuartaSeccion(PDFContent pdfContent)
        {
            Chunk chunk = new Chunk("3. Pérdida Máxima Probable", pdfContent.Font12Bold);
            chunk.SetGenericTag("3.    Pérdida Máxima Probable");
            Anchor anchor = new Anchor(chunk);
            anchor.Name = "dest14";
            Documento.Add(new Paragraph(anchor));
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            Documento.Add(pdfContent.Parrafo_10);
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));


            chunk = new Chunk("PML", pdfContent.Font11Bold);
            chunk.SetGenericTag("       PML");
            anchor = new Anchor(chunk);
            anchor.Name = "dest15";
            Documento.Add(new Paragraph(anchor));
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));


            Documento.Add(pdfContent.Parrafo_11);

            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

            //MY_IMAGEN 3

            Documento.Add(pdfContent.Parrafo_12);

            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));



            // GraficaPML and then GraficaPML_P are each scaled to 250 points tall and paired with
            // PieImagen_3 and PieImagen_4, in that order.
            MemoryStream ms = (MemoryStream)pdfContent.dinamicText.GraficaPML;
            Image image_banner = Image.GetInstance(ms.ToArray());
            float banner_width = 0, banner_height = 500;
            var percentage_scaled = banner_height / image_banner.Height;
            banner_width = image_banner.Width * percentage_scaled;
            image_banner.BorderWidth = 0;
            image_banner.ScaleAbsolute(banner_width / 2, banner_height / 2);
            image_banner.Alignment = Element.ALIGN_CENTER;

            Phrase Pie1 = pdfContent.PieImagen_3;



            PdfPTable Tabla1 = new PdfPTable(1);
            PdfPCell cell1 = new PdfPCell(image_banner);
            PdfPCell pieimage1 = new PdfPCell(Pie1);
            cell1.HorizontalAlignment = Element.ALIGN_CENTER;
            pieimage1.HorizontalAlignment = Element.ALIGN_CENTER;
            cell1.Border = Rectangle.NO_BORDER;
            pieimage1.Border = Rectangle.NO_BORDER;

            Tabla1.AddCell(cell1);
            Tabla1.AddCell(pieimage1);

            Documento.Add(Tabla1);

            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));


            //MY_IMAGEN 4
            ms = (MemoryStream)pdfContent.dinamicText.GraficaPML_P;
            image_banner = Image.GetInstance(ms.ToArray());
            banner_width = 0; banner_height = 500;
            percentage_scaled = banner_height / image_banner.Height;
            banner_width = image_banner.Width * percentage_scaled;
            image_banner.BorderWidth = 0;
            image_banner.ScaleAbsolute(banner_width / 2, banner_height / 2);
            image_banner.Alignment = Element.ALIGN_CENTER;

            Pie1 = pdfContent.PieImagen_4;



            Tabla1 = new PdfPTable(1);
            cell1 = new PdfPCell(image_banner);
            pieimage1 = new PdfPCell(Pie1);
            cell1.HorizontalAlignment = Element.ALIGN_CENTER;
            pieimage1.HorizontalAlignment = Element.ALIGN_CENTER;
            cell1.Border = Rectangle.NO_BORDER;
            pieimage1.Border = Rectangle.NO_BORDER;

            Tabla1.AddCell(cell1);
            Tabla1.AddCell(pieimage1);

            Documento.Add(Tabla1);

            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

            // Only Pml_zonas is tested, but the table written is Table_PML. When Pml_zonas is
            // null, neither the dest16 heading nor the table appears.
            if (pdfContent.dinamicText.Pml_zonas != null)
            {
                chunk = new Chunk("PML Retenido por Zona de Agrupación.", pdfContent.Font11Bold);
                chunk.SetGenericTag("       PML Retenido por Zona de Agrupación");
                anchor = new Anchor(chunk);
                anchor.Name = "dest16";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                Documento.Add(pdfContent.Table_PML);
            }
        }
        /// <summary>
        /// This is section 4, expected annual loss (premium). It shows the premium by state, then a
        /// chart on a new page, then TELTAVIO-only breakdowns.
        /// </summary>
        public void PDFQuintaSeccion(PDFContent pdfContent)
        {
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            Chunk chunk = new Chunk("4. Pérdida Anual Esperada o Prima", pdfContent.Font12Bold);
            chunk.SetGenericTag("4.    Pérdida Anual Esperada o Prima");
            Anchor anchor = new Anchor(chunk);
            anchor.Name = "dest17";

            Documento.Add(new Paragraph(anchor));
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

            // Parrafo_13 introduces the section; Parrafo_14 and Tabla_4 below give the premium by
            // state.
            Documento.Add(pdfContent.Parrafo_13);
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

            

            chunk = new Chunk("Prima por estado de la Cartera.", pdfContent.Font11Bold);
            chunk.SetGenericTag("       Prima por estado de la Cartera");
            anchor = new Anchor(chunk);
            anchor.Name = "dest18";
            
            Documento.Add(new Paragraph(anchor));
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

            Documento.Add(pdfContent.Parrafo_14);
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

            Documento.Add(pdfContent.Tabla_4);

            // This page break moves the premium chart Grafica_3, captioned by PieImagen_5, onto a
            // new page after Tabla_4.
            Documento.NewPage();

            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

            //MY_IMAGEN 5
            MemoryStream ms = (MemoryStream)pdfContent.dinamicText.Grafica_3;
            Image image_banner = Image.GetInstance(ms.ToArray());
            float banner_width = 0, banner_height = 500;
            var percentage_scaled = banner_height / image_banner.Height;
            banner_width = image_banner.Width * percentage_scaled;
            image_banner.BorderWidth = 0;
            image_banner.ScaleAbsolute(banner_width / 2, banner_height / 2);
            image_banner.Alignment = Element.ALIGN_CENTER;

            Phrase Pie1 = pdfContent.PieImagen_5;



            PdfPTable Tabla1 = new PdfPTable(1);
            PdfPCell cell1 = new PdfPCell(image_banner);
            PdfPCell pieimage1 = new PdfPCell(Pie1);
            cell1.HorizontalAlignment = Element.ALIGN_CENTER;
            pieimage1.HorizontalAlignment = Element.ALIGN_CENTER;
            cell1.Border = Rectangle.NO_BORDER;
            pieimage1.Border = Rectangle.NO_BORDER;

            Tabla1.AddCell(cell1);
            Tabla1.AddCell(pieimage1);

            Documento.Add(Tabla1);

            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));


            // This mirrors the TELTAVIO block in PDFTerceraSeccion, using anchors dest19 through
            // dest23. Both branches share dest19 because only one is written.
            if (pdfContent.dinamicText.Compania == Compania.TELTAVIO)
            {
                if (pdfContent.dinamicText.Ramo == RAMO.SISMO)
                {
                    chunk = new Chunk("Prima por Zona_TEV de la Cartera.", pdfContent.Font11Bold);
                    chunk.SetGenericTag("       Prima por Zona_TEV de la Cartera");
                    anchor = new Anchor(chunk);
                    anchor.Name = "dest19";
                    Documento.Add(new Paragraph(anchor));
                    Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                    Documento.Add(pdfContent.Parrafo_TEV_Prima);

                }
                else
                {
                    chunk = new Chunk("Prima por Zona_FHN de la Cartera.", pdfContent.Font11Bold);
                    chunk.SetGenericTag("       Prima por Zona_FHN de la Cartera");
                    anchor = new Anchor(chunk);
                    anchor.Name = "dest19";
                    Documento.Add(new Paragraph(anchor));
                    Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                    Documento.Add(pdfContent.Parrafo_FHN_Prima);

                }



                // A spacer separates the zone breakdown from the UEN heading; unlike
                // PDFTerceraSeccion, this block has no page break before the UEN, store, branch
                // and office parts.
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));




                chunk = new Chunk("Prima por UEN de la Cartera.", pdfContent.Font11Bold);
                chunk.SetGenericTag("       Prima por UEN de la Cartera");
                anchor = new Anchor(chunk);
                anchor.Name = "dest20";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                Documento.Add(pdfContent.Parrafo_UEN_Prima);
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));


                chunk = new Chunk("Prima por Tienda de la Cartera.", pdfContent.Font11Bold);
                chunk.SetGenericTag("       Prima por Tienda de la Cartera");
                anchor = new Anchor(chunk);
                anchor.Name = "dest21";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                Documento.Add(pdfContent.Parrafo_Tienda_Prima);
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));


                chunk = new Chunk("Prima por Sucursal de la Cartera.", pdfContent.Font11Bold);
                chunk.SetGenericTag("       Prima por Sucursal de la Cartera");
                anchor = new Anchor(chunk);
                anchor.Name = "dest22";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                Documento.Add(pdfContent.Parrafo_Sucursal_Prima);
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));


                chunk = new Chunk("Prima por Oficina de la Cartera.", pdfContent.Font11Bold);
                chunk.SetGenericTag("       Prima por Oficina de la Cartera");
                anchor = new Anchor(chunk);
                anchor.Name = "dest23";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                Documento.Add(pdfContent.Parrafo_Oficina_Prima);
            }

        }

        /// <summary>
        /// Writes the standard deviation subsection of section four, then the heading of section
        /// five, whose wording depends on how many entries top.items holds.
        /// </summary>
        public void PDFSextaSeccion(PDFContent pdfContent)
        {
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            Chunk chunk = new Chunk("Desviación estándar.", pdfContent.Font11Bold);
            chunk.SetGenericTag("       Desviación estándar");
            Anchor anchor = new Anchor(chunk);
            anchor.Name = "dest24";
            Documento.Add(new Paragraph(anchor));
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
            Documento.Add(pdfContent.Parrafo_15);
            Documento.Add(new Paragraph(" ", pdfContent.Font10Red));

            // More than one item selects the policy ranking with Parrafo_16_Polizas; a count of 0
            // or 1 selects the ranking by insured item with Parrafo_16_Incisos. Both branches use
            // dest25 and dest26, so the anchor names are the same either way. A null top or items
            // throws NullReferenceException here.
            if (pdfContent.dinamicText.top.items.Count > 1)
            {
                chunk = new Chunk("5.   Ranking de pólizas con mayor prima por tipo de cartera.", pdfContent.Font12Bold);
                chunk.SetGenericTag("5.    Ranking de pólizas con mayor prima por tipo de cartera");
                anchor = new Anchor(chunk);
                anchor.Name = "dest25";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                chunk = new Chunk("Ranking de pólizas con mayor prima.", pdfContent.Font11Bold);
                chunk.SetGenericTag("       Ranking de pólizas con mayor prima");
                anchor = new Anchor(chunk);
                anchor.Name = "dest26";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                Documento.Add(pdfContent.Parrafo_16_Polizas);




            }
            else
            {
                chunk = new Chunk("5.   Ranking de incisos con mayor prima por tipo de cartera.", pdfContent.Font12Bold);
                chunk.SetGenericTag("5.    Ranking de incisos con mayor prima por tipo de cartera");
                anchor = new Anchor(chunk);
                anchor.Name = "dest25";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));



                chunk = new Chunk("Ranking de incisos con mayor prima.", pdfContent.Font11Bold);
                chunk.SetGenericTag("       Ranking de incisos con mayor prima");
                anchor = new Anchor(chunk);
                anchor.Name = "dest26";
                Documento.Add(new Paragraph(anchor));
                Documento.Add(new Paragraph(" ", pdfContent.Font10Red));
                Documento.Add(pdfContent.Parrafo_16_Incisos);
            }


        }
    }
}
