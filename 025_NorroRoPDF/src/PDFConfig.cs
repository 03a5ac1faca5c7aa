using iTextSharp.text;

namespace NorroRo.PDF
{

    /// <summary>
    /// Clase de configuración de la clase PDF.cs
    /// </summary>
    public class PDFConfig
    {
        /// <summary>
        /// Tamaño Carta por defecto
        /// </summary>
        public Rectangle PageSizeDocument = PageSize.Letter;
        /// <summary>
        /// Margenes por defecto, los valores significan izquierda, derecha, superior e inferior
        /// </summary>
        public int[] Margenes = { 30, 30, 30, 30 };
        /// <summary>
        /// Instance font, so each PDFConfig gets its own copy; the fonts below are static and
        /// shared by every document built in the process.
        /// </summary>
        public Font _standardFont = new Font(Font.HELVETICA, 8, Font.NORMAL, BaseColor.Black);
        /// <summary>
        /// Built through FontFactory by name, so the font is resolved from the names registered
        /// with iTextSharp.
        /// </summary>
        public static Font boldFont = FontFactory.GetFont("Helvetica-Bold", 12);
        public static Font boldItalicFont = FontFactory.GetFont("Helvetica-BoldOblique", 12);
        public static Font boldFontRigth = FontFactory.GetFont("Helvetica-Bold", 12, BaseColor.Black);
        public static Font titleFont = FontFactory.GetFont("Helvetica-Bold", 14);
        public static Font subTitleFont = FontFactory.GetFont("Helvetica-Bold", 12);
    }

}
