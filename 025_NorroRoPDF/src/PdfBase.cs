#region usings

using System;
using System.IO;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Microsoft.Extensions.Logging;
using NorroRo.Common;

#endregion usings

namespace NorroRo.PDF
{
    /// <summary>
    /// Base of the evaluation PDFs (PDF_Plus, PDF_Regulatorio): the constructor opens the document,
    /// in memory or on name_file, and PDF() closes it and returns its bytes with the pages in the
    /// order written. Unlike PdfBaseEjecutivo it registers no page events and moves no page.
    /// </summary>
    public class PdfBase
    {
        #region Variables

        protected Document Documento { get; set; }
        protected string url_logo { get; set; }
        protected string name_file;
        private readonly bool landscape;
        protected PdfWriter pdfWriter;
        protected MemoryStream ms;
        private readonly ILogger logger;

        /// <summary>
        /// The logo drawn at the top of the report, a base64 PNG (a blank placeholder image).
        /// </summary>
        public string LOGO = "iVBORw0KGgoAAAANSUhEUgAAAPAAAABQCAIAAACoK28rAAAAq0lEQVR42u3SAQ0AAADCIPuX1h4OInxP4UgkwNBgaDA0GBpDg6HB0GBoMDSGBkODocHQYGgMDYYGQ4OhwdAYGgwNhgZDg6ExNBgaDA2GBkNjaDA0GBoMDYbG0GBoMDQYGkODocHQYGgwNIYGQ4OhwdBgaAwNhgZDg6HB0BgaDA2GBkODoTE0GBoMDYYGQ2NoMDQYGgwNhsbQYGgwNBgaDI2hwdBgaDA0hoYPA/mkLCFlO7k9AAAAAElFTkSuQmCC";

        #endregion

        #region Fonts

        public Font FormatoText = new(Font.TIMES_ROMAN, 9, Font.NORMAL, BaseColor.Black);
        public Font FormatoDate = new(Font.COURIER, 8, Font.BOLD, BaseColor.Black);
        public Font FormatoTitulo = new(Font.COURIER, 10, Font.BOLD, BaseColor.Black);
        public Font FormatoTitTex = new(Font.HELVETICA, 9, Font.NORMAL, BaseColor.Black);
        public Font TituloLink = FontFactory.GetFont(FontFactory.COURIER, 14, Font.UNDERLINE, BaseColor.Blue);

        #endregion

        /// <summary>
        /// Height that the logo is scaled to (it is drawn at half of it).
        /// </summary>
        public float _h = 120;

        /// <param name="name_file">Ruta y nombre del archivo a crear; sin él, el PDF se hace en memoria</param>
        public PdfBase(ILogger _logger, string logo, string name_file = null, PDFConfig customConfig = null, bool landscape = false)
        {
            logger = _logger;
            url_logo = logo;
            this.name_file = name_file;
            this.landscape = landscape;
            GeneraDocumento(customConfig ?? new PDFConfig());
        }

        protected CurrencyFormat CF { get; set; }

        public void SetCurrencyFormat(CurrencyFormat cf)
        {
            CF = cf;
        }

        private void GeneraDocumento(PDFConfig pdfConfig)
        {
            Documento = new Document(
                landscape ? pdfConfig.PageSizeDocument.Rotate() : pdfConfig.PageSizeDocument,
                pdfConfig.Margenes[0],
                pdfConfig.Margenes[1],
                pdfConfig.Margenes[2],
                pdfConfig.Margenes[3]);

            Stream salida;
            if (string.IsNullOrEmpty(name_file))
                salida = ms = new MemoryStream();
            else
                salida = new FileStream(name_file, FileMode.Create, FileAccess.Write, FileShare.None);
            pdfWriter = PdfWriter.GetInstance(Documento, salida);
            Documento.Open();
        }

        /// <summary>
        /// Closes the document and returns the PDF's bytes (read back from name_file when the
        /// document was written there), or null if closing fails.
        /// </summary>
        public byte[] PDF()
        {
            try
            {
                Documento.Close();
                return ms != null ? ms.ToArray() : File.ReadAllBytes(name_file);
            }
            catch (Exception ex)
            {
                logger.LogDebug(ex, "byte[] PDF");
                return null;
            }
        }
    }
}
