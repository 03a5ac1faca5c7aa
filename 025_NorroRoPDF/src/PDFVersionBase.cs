using System.Collections.Specialized;
using iTextSharp.text;
using iTextSharp.text.pdf;
using System;
using System.IO;
using System.Linq;
using Microsoft.Extensions.Logging;
using System.Reflection;
using NorroRo.Common.Evaluacion;

namespace NorroRo.PDF
{
    /// <summary>
    /// Base for report PDFs: the constructors open a Letter-size Document at once, writing to a
    /// file when a name is given and to memory otherwise.
    /// </summary>
    public class PDFVersionBase
    {
        protected string name_file;
        //Seteamos un nuevo Documento y PdfWriter
        protected Document Documento { get; set; }
        protected string url_logo { get; set; }
        private PdfWriter pdfWriter;
        FileStream fs;
        MemoryStream ms;
        Stream st;
        PDFConfig pdfConfig;
        /// <summary>
        /// Tamaño de la situación geográfica
        /// </summary>
        public float _h = 160;

        /// <summary>
        /// Formato del texto
        /// </summary>
        public Font FormatoText = new Font(Font.TIMES_ROMAN,9, Font.NORMAL, BaseColor.Black);
        public Font FormatoTextSmall = new Font(Font.TIMES_ROMAN,5, Font.NORMAL, BaseColor.Black);

        /// <summary>
        /// Formato del título
        /// </summary>
        public Font FormatoTitTex = new Font(Font.HELVETICA, 9, Font.NORMAL, BaseColor.Black);
        public Font FormatoTitTexBold = new Font(Font.HELVETICA, 9, Font.BOLD, BaseColor.Black);

        public Font FormatoTitTexBoldSmall = new Font(Font.HELVETICA, 5, Font.BOLD, BaseColor.Black);

        public Font FormatoTitulo = new Font(Font.COURIER, 10, Font.BOLD, BaseColor.Black);
        public Font FormatoDate = new Font(Font.COURIER, 8, Font.BOLD, BaseColor.Black);
        /// <summary>
        /// Orientación de la hoja
        /// </summary>
        public bool landscape;


        /// <summary>
        /// Formato del título del link para regresar al Home
        /// </summary>
        public Font TituloLink = FontFactory.GetFont("Courier", 14, Font.UNDERLINE, BaseColor.Blue);
        public PeriodoRetorno_RQ Periodos = new PeriodoRetorno_RQ()
        {
            Periodo_1 = 50,
            Periodo_2 = 100,
            Periodo_3 = 200,
            Periodo_4 = 500,
            Periodo_5 = 1000,
            Periodo_6 = 1500,
            Periodo_7 = 2000,
            Periodo_8 = 2500,
            Periodo_9 = 4500
        };
        /// <summary>
        /// Set only by the ILogger constructor; with any other constructor it stays null.
        /// </summary>
        private readonly ILogger logger;

        /// <summary>
        /// This constructor does not call GeneraDocumento, so Documento and the writer stay null
        /// until it is called.
        /// </summary>
        public PDFVersionBase(ILogger _logger)
        {
            logger = _logger;
        }

        public virtual Common.CurrencyFormat CF { get; set; }
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="logo">Logotipo NorroRo</param>
        /// <param name="landscape"></param>
        public PDFVersionBase(string logo, bool landscape = false)
        {
            url_logo = logo;
            this.landscape = landscape;
            // Must run after landscape and name_file are set, because GeneraDocumento reads both
            // to pick the page and the target.
            GeneraDocumento();
        }
        public PDFVersionBase(string logo, string name_file, bool landscape = false)
        {
            url_logo = logo;
            this.name_file = name_file;
            this.landscape = landscape;
            GeneraDocumento();
        }
        public PDFVersionBase()
        {
            GeneraDocumento();
        }
        /// <summary>
        /// A null name_file means the in-memory stream; any other value writes to that path.
        /// </summary>
        public void GeneraDocumento()
        {
            if (name_file != null)
            {
                GeneraDocumentoFileStream();
            }
            else
            {
                GeneraDocumentoMemoryStream();
            }
        }
        
        public void GeneraDocumentoMemoryStream()
        {
            pdfConfig = new PDFConfig();
            //Decimos que el tamaño será el Predeterminado (Carta) y los márgenes serán 30,30,30,30 (Izquierda, Derecha, Arriba y Abajo)
            Documento = new Document(landscape ? pdfConfig.PageSizeDocument.Rotate() : pdfConfig.PageSizeDocument, pdfConfig.Margenes[0], pdfConfig.Margenes[1], pdfConfig.Margenes[2], pdfConfig.Margenes[3]);

            //Especificamos el nombre del archivo donde se guardará el PDF generado
            ms = new MemoryStream();
            //Inicializamos el PdfWriter
            pdfWriter = PdfWriter.GetInstance(Documento, ms);
            //Abrimos el Documento
            Documento.Open();
        }
        
        public void GeneraDocumentoFileStream()
        {
            // The old file is deleted first; FileMode.Create would truncate it anyway, and
            // FileShare.None blocks other readers until the stream is closed.
            if (File.Exists(name_file)) File.Delete(name_file);
            pdfConfig = new PDFConfig();
            //Decimos que el tamaño será el Predeterminado (Carta) y los márgenes serán 30,30,30,30 (Izquierda, Derecha, Arriba y Abajo)
            Documento = new Document(landscape ? pdfConfig.PageSizeDocument.Rotate() : pdfConfig.PageSizeDocument, pdfConfig.Margenes[0], pdfConfig.Margenes[1], pdfConfig.Margenes[2], pdfConfig.Margenes[3]);

            //Especificamos el nombre del archivo donde se guardará el PDF generado
            fs = new FileStream(name_file, FileMode.Create, FileAccess.Write, FileShare.None);
            //Inicializamos el PdfWriter
            pdfWriter = PdfWriter.GetInstance(Documento, fs);
            //Abrimos el Documento
            Documento.Open();
        }
        /// <summary>
        /// Genera el PDF y cierra el Documento
        /// </summary>
        public Stream PDF(string name_file)
        {
            try
            {
                Documento.Close();
                Documento.Close();
                pdfWriter.Close();
                ms?.Close();
            }
            catch (Exception ex)
            {
                logger?.LogDebug(ex, "Stream PDF");
            }
            return null;
        }
        /// <summary>
        /// Genera el PDF y cierra el Documento
        /// </summary>
        public byte[] PDF(bool webservice)
        {
            try
            {
                // Close flushes the writer into ms; reading ms before this gives an incomplete
                // PDF.
                Documento.Close();

                // ToArray still works after the writer closes the stream, because MemoryStream
                // keeps its buffer.
                return ms.ToArray();
            }
            catch (Exception ex)
            {
                logger?.LogDebug(ex, "byte[] PDF");
            }
            return null;
        }
        /// <summary>
        /// Genera el PDF y cierra el Documento
        /// </summary>
        public void PDF()
        {
            try
            {
                Documento.Close();
                pdfWriter.Close();
                fs.Close();
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
            }
        }
        /// <summary>
        /// Cierra todos los Streams y el documento
        /// </summary>
        public void CloseAll()
        {
            Documento.Close();
            pdfWriter.Close();
            ms?.Close();
        }
        /// <summary>
        /// Flattens an object's public properties into name/value strings; null values become "",
        /// and a null object gives null.
        /// </summary>
        public NameValueCollection GetInfo(object Elements)
        {
            if (Elements == null) return null;
            NameValueCollection formFields = new NameValueCollection();
             Elements.GetType().GetProperties().ToList()
                .ForEach(pi => formFields.Add(pi.Name, (pi.GetValue(Elements,null) ?? "").ToString()));
            return formFields;
        }
    }
}
