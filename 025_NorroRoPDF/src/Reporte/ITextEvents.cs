/*
 * Page event handler for an iTextSharp report. It collects table-of-contents entries with named
 * destinations from generic tags. On each page it does not skip, it draws a header with a logo,
 * three right-aligned text lines and ruled lines, plus a "Página N de" footer. OnOpenDocument must
 * run first, because it sets the font, direct-content reference and templates that the later
 * events share. The total page count is written once into a shared footer template at close.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using iTextSharp.text;
using iTextSharp.text.pdf;
using NorroRo.Common;

namespace NorroRo.PDF.Reporte
{
    public class ITextEvents : PdfPageEventHelper
    {
        /// <summary>
        /// Supplies the three header phrases. OnEndPage throws if this is still null when any page
        /// ends, including the first page, because the check comes before the page-1 skip.
        /// </summary>
        public PDFContent pdf_content;
        private PdfContentByte cb;
        private PdfTemplate headerTemplate;
        /// <summary>
        /// Placed in every footer but filled only in OnCloseDocument, so every page shows the same
        /// total.
        /// </summary>
        private PdfTemplate footerTemplate;
        #region Atributos
        private string _header;
        /// <summary>
        /// Entries are kept in the order the tags are met. An entry whose Page is 0 is the marker
        /// added by setTOC.
        /// </summary>
        protected List<PageIndex> toc = new List<PageIndex>();
        /// <summary>
        /// Offset added to the writer's page number in the footer. With 1, writer page 2 prints
        /// "Página 3".
        /// </summary>
        protected int PageTOC = 1;
        /// <summary>
        /// Suffix for destination names, so they run dest0, dest1 and so on, and stay unique within
        /// this handler.
        /// </summary>
        protected int counter = 0;
        private BaseFont bf = null;
        private DateTime PrintTime = DateTime.Now;
        #endregion

        public ITextEvents()
        {
        }
        public string url_logo { get; set; }
        public string Header
        {
            get { return _header; }
            set { _header = value; }
        }
        #region Eventos
        public override void OnGenericTag(PdfWriter writer, Document document, Rectangle rect, string text)
        {
            string name = "dest" + counter++.ToString();
            int page = writer.PageNumber;
            toc.Add(new PageIndex()
            {
                Text = text,
                Name = name,
                Page = page
            });

            // The destination points at the top of the tagged chunk and fits the page width, so a
            // link to Name jumps to that spot.
            writer.DirectContent.LocalDestination(name, new PdfDestination(PdfDestination.FITH, rect.GetTop(0)));
        }

        public override void OnOpenDocument(PdfWriter writer, Document document)
        {
            // Errors of the two caught kinds are only printed. Fields assigned after the failing
            // step stay null.
            try
            {
                PrintTime = DateTime.Now;
                bf = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, false);
                cb = writer.DirectContent;
                headerTemplate = cb.CreateTemplate(100, 100);
                footerTemplate = cb.CreateTemplate(50, 50);
                // Replaces any url_logo set before the document opened with a path under the
                // application's base directory.
                url_logo = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Files_Base", "logo_weltezo_header.png");
            }
            catch (DocumentException de)
            {
                Console.WriteLine(de.Message);
                Console.WriteLine(de.StackTrace);
            }
            catch (IOException ioe)
            {
                Console.WriteLine(ioe.Message);
                Console.WriteLine(ioe.StackTrace);
            }
        }

        public override void OnEndPage(PdfWriter writer, Document document)
        {
            base.OnEndPage(writer, document);

            if (pdf_content == null)
                throw new Exception("Se debe inicializar la variable 'pdf_content', necesario para insertar el texto del encabezado.");

            int pageN = writer.PageNumber;

            // Skips header and footer on page 1, and while the last TOC entry is the Page 0
            // marker. The next OnGenericTag adds a real entry and turns them back on.
            if (pageN == 1 || (toc.Count() > 0 && toc.Last().Page == 0))
            {
                //no muestra el header y footer de la primera página
            }
            else
            {
                Phrase p = pdf_content.WELTEZO_Encabezado;
                Phrase d = pdf_content.Division_Encabezado;
                Phrase t = pdf_content.Titulo_Encabezado;

                PdfPTable table = new PdfPTable(1);
                PdfPCell cell = new PdfPCell(p);
                PdfPCell division = new PdfPCell(d);
                PdfPCell title = new PdfPCell(t);

                cell.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT;
                division.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT;
                title.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT;

                cell.Border = PdfPCell.NO_BORDER;
                division.Border = PdfPCell.NO_BORDER;
                title.Border = PdfPCell.NO_BORDER;

                table.AddCell(cell);
                table.AddCell(division);
                table.AddCell(title);

                // The logo file is loaded again on every page that gets a header.
                iTextSharp.text.Image gif = iTextSharp.text.Image.GetInstance(url_logo);

                // Scales the logo to 100 points high, keeping its aspect ratio, then halves both
                // sides. A 400x200 image gives porc 0.5 and anchoi 200, and is drawn at 100x50.
                float anchoi = 0;
                float altoi = 100;
                float porc = altoi / gif.Height;

                anchoi = gif.Width * porc;

                gif.BorderWidth = 0;
                gif.Alignment = iTextSharp.text.Element.ALIGN_CENTER;
                gif.ScaleAbsolute(anchoi / 2, altoi / 2);

                PdfPTable tables = new PdfPTable(3); //3 columnas
                PdfPCell celda1 = new PdfPCell(gif);
                PdfPCell celda2 = new PdfPCell(table);

                celda1.HorizontalAlignment = iTextSharp.text.Element.ALIGN_LEFT;
                celda2.HorizontalAlignment = iTextSharp.text.Element.ALIGN_RIGHT;
                // Spanning two of the three columns gives the text block two thirds of the row and
                // the logo one third.
                celda2.Colspan = 2;

                celda1.Border = PdfPCell.NO_BORDER;
                celda2.Border = PdfPCell.NO_BORDER;

                //Paginado
                string text = "Página " + (pageN + PageTOC).ToString() + " de ";
                cb.BeginText();
                cb.SetFontAndSize(bf, 8);
                cb.SetTextMatrix(document.PageSize.GetRight(184), document.PageSize.GetBottom(30));
                cb.ShowText(text);
                cb.EndText();
                float len = bf.GetWidthPoint(text, 8);

                // The template sits right after the measured text width, so the total written at
                // close reads as the end of "Página N de ".
                cb.AddTemplate(footerTemplate, document.PageSize.GetRight(184) + len, document.PageSize.GetBottom(30));

                tables.AddCell(celda1);
                tables.AddCell(celda2);
                // WriteSelectedRows needs an absolute TotalWidth. The table's top-left corner is
                // x=80, 30 points below the page top.
                tables.TotalWidth = document.PageSize.Width - 140f;
                tables.WidthPercentage = 90;

                tables.WriteSelectedRows(0, -1, 80, document.PageSize.Height - 30, writer.DirectContent);

                //Códigos de colores
                cb.SetColorStroke(new iTextSharp.text.BaseColor(180, 191, 172)); //Línea gris
                // The 2-point gray line, 79 below the top, is drawn first. The 1-point black lines
                // at 77 and 80 then frame it. All three run from x=140 to 60 points before the
                // right edge.
                cb.SetLineWidth(2f);
                cb.MoveTo(140, document.PageSize.Height - 79);
                cb.LineTo(document.PageSize.Width - 60, document.PageSize.Height - 79);
                cb.Stroke();

                //1.- Línea negra delgada
                cb.SetColorStroke(new iTextSharp.text.BaseColor(0, 0, 0));
                cb.SetLineWidth(1f);
                cb.MoveTo(140, document.PageSize.Height - 77); // inicio de extremo izquierdo y altura
                cb.LineTo(document.PageSize.Width - 60, document.PageSize.Height - 77);//fin de extremo derecho y altura
                cb.Stroke();

                //2.- Línea negra delgada
                cb.SetLineWidth(1f);
                cb.MoveTo(140, document.PageSize.Height - 80);
                cb.LineTo(document.PageSize.Width - 60, document.PageSize.Height - 80);
                cb.Stroke();
            }
        }

        public override void OnCloseDocument(PdfWriter writer, Document document)
        {
            // Runs once after all pages, writing writer.PageNumber minus one into the shared
            // template in the footer's font and size.
            int totalLength = (writer.PageNumber - 1);
            footerTemplate.BeginText();
            footerTemplate.SetFontAndSize(bf, 8);
            footerTemplate.SetTextMatrix(0, 0);
            footerTemplate.ShowText((totalLength).ToString());
            footerTemplate.EndText();

            base.OnCloseDocument(writer, document);
        }
        #endregion
        /// <summary>
        /// Returns the live list, so later tags and caller changes appear through it.
        /// </summary>
        public List<PageIndex> getTOC()
        {
            return toc;
        }

        public void setTOC(PageIndex pageIndex)
        {
            // Appends a fixed entry with Page 0, Text "INDEX" and no Name, which makes OnEndPage
            // skip the header until another entry follows.
            toc.Add(new PageIndex()
            {
                Page = 0,
                Text = "INDEX"
            });
        }
    }
    /// <summary>
    /// One table-of-contents entry. Name is the destination from OnGenericTag, and Page is the
    /// writer page where the tag was met.
    /// </summary>
    public class PageIndex
    {
        public string Text { get; set; }
        public string Name { get; set; }
        public int Page { get; set; }
        public string Target { get; set; }
    }
}
