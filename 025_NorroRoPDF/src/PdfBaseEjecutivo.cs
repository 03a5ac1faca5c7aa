#region usings

using System;
using System.IO;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.PDF.Reporte;

#endregion usings

namespace NorroRo.PDF
{
    public class PdfBaseEjecutivo
    {
        #region Variables

        protected Document Documento { get; set; }
        protected string url_logo { get; set; }
        protected PdfContentByte cb;
        protected string name_file;
        private bool landscape;
        protected PdfWriter pdfWriter;
        private FileStream fs;
        protected MemoryStream ms;
        private Stream st;
        private PDFConfig pdfConfig;
        private readonly ILogger logger;
        public string LOGO = "";

        #endregion

        #region Fonts

        public Font FormatoText = new(Font.TIMES_ROMAN, 9, Font.NORMAL, BaseColor.Black);
        public Font FormatoTextSmall = new(Font.TIMES_ROMAN, 5, Font.NORMAL, BaseColor.Black);
        public Font FormatoDate = new(Font.COURIER, 8, Font.BOLD, BaseColor.Black);
        public Font FormatoTitulo = new(Font.COURIER, 10, Font.BOLD, BaseColor.Black);
        public Font FormatoTitTex = new(Font.HELVETICA, 9, Font.NORMAL, BaseColor.Black);
        public Font TituloLink = FontFactory.GetFont(FontFactory.COURIER, 14, Font.UNDERLINE, BaseColor.Blue);
        public Font FormatoTextBolder = new(Font.HELVETICA, 8, Font.BOLD, BaseColor.Black);
        public Font FormatoTextBolderGeneral = new(Font.HELVETICA, 10, Font.BOLD, BaseColor.Black);
        public Font FormatoTitNormal = new(Font.HELVETICA, 10, Font.NORMAL, BaseColor.Black);
        public Font FormatoTitTexGeneral = new(Font.HELVETICA, 10, Font.NORMAL, BaseColor.Black);

        #endregion
        #region RowHeight
        public float _h = 120;

        #endregion

        #region RowHeight

        /// <summary>
        /// Constructor para la clase que usaremos para crear nuestro
        /// documento PDF
        /// </summary>
        /// <param name="name_file">Ruta y nombre del archivo a crear</param>
        public PdfBaseEjecutivo(
            ILogger _logger, string logo,
            string name_file = null,
            PDFConfig customConfig = null,
            bool landscape = false
        )
        {
            logger = _logger;
            url_logo = logo;
            this.name_file = name_file;
            this.landscape = landscape;
            // The document is opened here, so content can be added right after construction.
            GeneraDocumento(customConfig);
        }
        #endregion User
        protected CurrencyFormat CF { get; set; }

        public void SetCurrencyFormat(CurrencyFormat cf)
        {
            CF= cf;
        }

        public void GeneraDocumento(PDFConfig customConfig = null)
        {
            // An empty or null file name selects the in-memory output; otherwise the PDF is
            // written to that path.
            if (string.IsNullOrEmpty(name_file))
                GeneraDocumentoMemoryStream(customConfig);
            else
                GeneraDocumentoFileStream(customConfig);

        }
        public void GeneraDocumentoMemoryStream(PDFConfig customConfig = null)
        {
            if (customConfig == null)
                pdfConfig = new PDFConfig();
            else
                pdfConfig = customConfig;
            //Creamos un tipo de Documento PDF
            Documento = new Document(
                landscape ? pdfConfig.PageSizeDocument.Rotate() : pdfConfig.PageSizeDocument,
                pdfConfig.Margenes[0],
                pdfConfig.Margenes[1],
                pdfConfig.Margenes[2],
                pdfConfig.Margenes[3]);

            ms = new MemoryStream();
            pdfWriter = PdfWriter.GetInstance(Documento, ms);

            //Lo implementamos el evento
            pdfWriter.PageEvent = new ITextEvents();

            //Abrimos el documento para agregar datos
            Documento.Open();

            //Libreria para poder dibujar las lineas
            cb = pdfWriter.DirectContent;
        }
        public void GeneraDocumentoFileStream(PDFConfig customConfig = null)
        {
            // A file that already exists at this path is deleted before a new one is created.
            if (File.Exists(name_file))
                File.Delete(name_file);

            if (customConfig == null)
                pdfConfig = new PDFConfig();
            else
                pdfConfig = customConfig;

            //Creamos un tipo de Documento PDF
            Documento = new Document(
                landscape ? pdfConfig.PageSizeDocument.Rotate() : pdfConfig.PageSizeDocument,
                pdfConfig.Margenes[0],
                pdfConfig.Margenes[1],
                pdfConfig.Margenes[2],
                pdfConfig.Margenes[3]);

            // FileShare.None keeps the output file locked against other readers and writers until
            // it is closed.
            fs = new FileStream(name_file, FileMode.Create, FileAccess.Write, FileShare.None);
            pdfWriter = PdfWriter.GetInstance(Documento, fs);

            //Lo implementamos el evento
            pdfWriter.PageEvent = new ITextEvents();

            //Abrimos el documento para agregar datos
            Documento.Open();

            //Libreria para poder dibujar las lineas
            cb = pdfWriter.DirectContent;
        }

        /// <summary>
        /// Closes the document, writer and memory stream. Returns null both on success and on
        /// failure.
        /// </summary>
        public Stream PDF(string name_file)
        {
            try
            {
                // Document must close before the writer so pending pages are flushed into the
                // stream.
                Documento.Close();
                pdfWriter.Close();
                ms.Close();
                return null;
            }
            catch (Exception ex)
            {
                logger.LogDebug(ex, "Stream PDF");
                return null;
            }
        }

        /// <summary>
        /// Finishes the document (in memory or on name_file) and returns its bytes with the last page
        /// moved to second place. After this the document can't take more content.
        /// </summary>
        public byte[] PDF()
        {
            try
            {
                byte[] Doc;

                Documento.Close();
                pdfWriter.Close();
                // The page reorder works from the document's file, or from a temporary file copy of
                // the in-memory document, and the result is written to a second temporary file.
                var fileName = ms == null ? name_file : Path.GetTempFileName();
                if (ms != null)
                {
                    File.WriteAllBytes(fileName, ms.ToArray());
                    ms.Close();
                }
                // The writer is closed before reading so the buffer holds a complete PDF; reading
                // an unfinished buffer would fail.
                var reader = new PdfReader(fileName);
                var pages = reader.NumberOfPages;
                // With N pages the range is "1,N, 2-(N-1)": first page stays first, the last page
                // moves to second place, the rest follow in order. Example: N=5 gives "1,5, 2-4" →
                // pages 1,5,2,3,4.
                var range = string.Format("1,{0}, 2-{1}", pages, pages - 1);
                reader.SelectPages(range);
                var fileName2 = Path.GetTempFileName();
                fs = new FileStream(fileName2, FileMode.Create, FileAccess.Write, FileShare.None);
                var stamper = new PdfStamper(reader, fs);
                stamper.Close();
                fs.Close();
                reader.Close();
                Doc = File.ReadAllBytes(fileName2);
                // A document written to name_file gets the reordered pages there too.
                if (ms == null)
                    File.WriteAllBytes(name_file, Doc);
                return Doc;
            }
            catch (Exception ex)
            {
                // Any failure is logged at debug level and the caller gets null instead of an
                // exception.
                logger.LogDebug(ex, "byte[] PDF");
                return null;
            }
        }
        public void CloseAll()
        {
            Documento.Close();
            pdfWriter.Close();
            // ms is null when the document was built on a file stream.
            ms?.Close();
        }
    }
}
