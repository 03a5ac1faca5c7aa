/*
 * Builds the reusable pieces of an earthquake loss report as iTextSharp elements: fonts, bold word
 * chunks, header and cover phrases, and body paragraphs. The constructor makes sure an Arial font
 * is registered with the process-wide FontFactory and stores the label source (reporteText) and
 * the per-report data (dinamicText). It then creates the fonts and, after them, the chunks that
 * use those fonts. Every property reads the two sources on each access and returns a new element.
 * The cover name and Parrafo_EventoSismo_1 to 3 pass a template with ? markers and an ordered
 * chunk list to BuildString, while Parrafo_EventoSismo_4 and 5 assemble a bullet phrase directly.
 */
using iTextSharp.text;
using NorroRo.Common;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace NorroRo.PDF.Reporte
{
    public partial class PDFContent
    {
        /// <summary>
        /// Supplies the fixed labels: Portada_Titulo, Division, WELTEZO and Portada_Nombre_Cartera.
        /// It is assigned once in the constructor.
        /// </summary>
        public readonly IReporteText reporteText;
        /// <summary>
        /// Supplies the per-report values: the portfolio name and Escenario_SISMO with its event
        /// data and reporteEscenario results. Every paragraph property reads it again on each
        /// access.
        /// </summary>
        public readonly ReporteModel dinamicText;

        /// <summary>
        /// Font fields stay null until CreateFont runs from the constructor. Code that reads them
        /// before that point gets null.
        /// </summary>
        public iTextSharp.text.Font PortadaFont = null;
        public iTextSharp.text.Font PortadaFont16BOLDBLACK = null;
        public iTextSharp.text.Font PortadaFont16BOLDRED = null;
        public iTextSharp.text.Font PortadaFont16RED = null;
        public iTextSharp.text.Font PortadaFont14 = null;
        public iTextSharp.text.Font PortadaFont14RED = null;
        public iTextSharp.text.Font PortadaFont14BoldItalic = null;
        public iTextSharp.text.Font PortadaFont12Underline = null;
        public iTextSharp.text.Font PortadaFont12Italic = null;

        public iTextSharp.text.Font NormalFont = null;
        public iTextSharp.text.Font EncabezadoFont = null;

        public iTextSharp.text.Font Font12Bold = null;
        public iTextSharp.text.Font Font10 = null;
        public iTextSharp.text.Font Font9 = null;
        public iTextSharp.text.Font Font8 = null;
        public iTextSharp.text.Font Font8Bold = null;
        public iTextSharp.text.Font Font10Bold = null;
        public iTextSharp.text.Font Font9Bold = null;

        public iTextSharp.text.Font Font11Bold = null;
        public iTextSharp.text.Font Font11 = null;

        public iTextSharp.text.Font Font10Red = null;
        public iTextSharp.text.Font Font9Red = null;
        public iTextSharp.text.Font Font10BoldRed = null;
        public iTextSharp.text.Font Font9BoldRed = null;


        public iTextSharp.text.Font Font7 = null;
        public iTextSharp.text.Font Font7Red = null;
        public iTextSharp.text.Font Font7Bold = null;
        public iTextSharp.text.Font Font7BoldRed = null;
        public iTextSharp.text.Font Font6 = null;
        public iTextSharp.text.Font Font6Bold = null;

        /// <summary>
        /// These chunks are built once per instance in CreateComun, and the same instance is handed
        /// to every caller that reads one.
        /// </summary>
        public iTextSharp.text.Chunk Por_Ciento = null;
        public iTextSharp.text.Chunk Registros_Evaluables = null;
        public iTextSharp.text.Chunk Registros = null;
        public iTextSharp.text.Chunk Registro = null;
        public iTextSharp.text.Chunk Al_Millar = null;
        public iTextSharp.text.Chunk Errores = null;
        public iTextSharp.text.Chunk Error = null;

        private int indice_tabla = 1;
        private int indice_figura = 1;

        /// <summary>
        /// FontFactory registration is process-wide, so only the first instance in a process that
        /// finds Arial unregistered loads the file from Files_Base under the application base
        /// directory. Later instances skip the load.
        /// </summary>
        public PDFContent(IReporteText reporteText, ReporteModel dinamicText)
        {
            string fontPath_LATO_REGULAR_TTF = "Arial";
            if (!FontFactory.IsRegistered(fontPath_LATO_REGULAR_TTF))
            {
                string fontPath_LF = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Files_Base", "Arial.ttf");
                FontFactory.Register(fontPath_LF);
            }


            this.reporteText = reporteText;
            this.dinamicText = dinamicText;

            // CreateFont must run before CreateComun because every chunk there takes Font10Bold.
            // If the order were reversed, the chunks would be built with a null font.
            CreateFont();
            CreateComun();
        }

        /// <summary>
        /// Creates the fixed bold words, all in Font10Bold at 10 pt bold.
        /// </summary>
        private void CreateComun()
        {
            Por_Ciento = new iTextSharp.text.Chunk("por ciento", Font10Bold);
            Registros_Evaluables = new iTextSharp.text.Chunk("registros evaluables", Font10Bold);
            Registros = new iTextSharp.text.Chunk("registros", Font10Bold);
            Registro = new iTextSharp.text.Chunk("registro", Font10Bold);
            Al_Millar = new iTextSharp.text.Chunk("al millar", Font10Bold);
            Errores = new iTextSharp.text.Chunk("errores", Font10Bold);
            Error = new iTextSharp.text.Chunk("error", Font10Bold);
        }

        /// <summary>
        /// Looks every font up by the name Arial, so the constructor's registration must come
        /// first. Sizes run from 6 pt to 20 pt. The Font7, Font7Bold, Font6 and Font6Bold calls
        /// pass no colour and take the library default.
        /// </summary>
        private void CreateFont()
        {
            // Header font is 9 pt in grey (89, 89, 89), shared by the three header phrases below.
            EncabezadoFont = FontFactory.GetFont("Arial", 9f, iTextSharp.text.Font.NORMAL, new BaseColor(89, 89, 89));

            NormalFont = FontFactory.GetFont("Arial", 8f, iTextSharp.text.Font.NORMAL, BaseColor.Black);

            PortadaFont = FontFactory.GetFont("Arial", 20f, Font.BOLD, BaseColor.Black);
            PortadaFont16BOLDBLACK = FontFactory.GetFont("Arial", 16f, Font.BOLD, BaseColor.Black);
            PortadaFont16BOLDRED = FontFactory.GetFont("Arial", 16f, Font.BOLD, BaseColor.Black);
            PortadaFont16RED = FontFactory.GetFont("Arial", 16f, Font.NORMAL, BaseColor.Black);
            PortadaFont14 = FontFactory.GetFont("Arial", 14f, Font.NORMAL, BaseColor.Black);
            PortadaFont14RED = FontFactory.GetFont("Arial", 14f, Font.NORMAL, BaseColor.Black);
            PortadaFont14BoldItalic = FontFactory.GetFont("Arial", 14f, Font.BOLDITALIC, BaseColor.Black);
            PortadaFont12Italic = FontFactory.GetFont("Arial", 12f, Font.ITALIC, BaseColor.Black);
            PortadaFont12Underline = FontFactory.GetFont("Arial", 12f, Font.UNDERLINE, BaseColor.Black);

            Font12Bold = FontFactory.GetFont("Arial", 12.0F, Font.BOLD, BaseColor.Black);
            Font10 = FontFactory.GetFont("Arial", 10.0F, Font.NORMAL, BaseColor.Black);
            Font9 = FontFactory.GetFont("Arial", 9.0F, Font.NORMAL, BaseColor.Black);
            Font8 = FontFactory.GetFont("Arial", 8.0F, Font.NORMAL, BaseColor.Black);
            Font8Bold = FontFactory.GetFont("Arial", 8.0F, Font.BOLD, BaseColor.Black);
            Font10Bold = FontFactory.GetFont("Arial", 10.0F, Font.BOLD, BaseColor.Black);
            Font9Bold = FontFactory.GetFont("Arial", 9.0F, Font.BOLD, BaseColor.Black);

            Font11Bold = FontFactory.GetFont("Arial", 11.0F, Font.BOLD, BaseColor.Black);
            Font11 = FontFactory.GetFont("Arial", 11.0F, Font.NORMAL, BaseColor.Black);

            Font10Red = FontFactory.GetFont("Arial", 10.0F, Font.NORMAL, BaseColor.Black);
            Font9Red = FontFactory.GetFont("Arial", 9.0F, Font.NORMAL, BaseColor.Black);
            Font10BoldRed = FontFactory.GetFont("Arial", 10.0F, Font.BOLD, BaseColor.Black);
            Font9BoldRed = FontFactory.GetFont("Arial", 9.0F, Font.BOLD, BaseColor.Black);


            // Fuentes de Tablas
            Font7 = FontFactory.GetFont("Arial", 7.0F);
            Font7Red = FontFactory.GetFont("Arial", 7.0F, BaseColor.Black);
            Font7Bold = FontFactory.GetFont("Arial", 7.0F, Font.BOLD);
            Font7BoldRed = FontFactory.GetFont("Arial", 7.0F, Font.BOLD, BaseColor.Black);
            Font6 = FontFactory.GetFont("Arial", 6.0F);
            Font6Bold = FontFactory.GetFont("Arial", 6.0F, Font.BOLD);
        }

        /// <summary>
        /// Cover title in 20 pt bold, centred, with 10 pt of space after it. A new Paragraph is
        /// returned on each read, so it can be added more than once without sharing an instance.
        /// </summary>
        public Paragraph Titulo_Documento { get { return new Paragraph(reporteText.Portada_Titulo, PortadaFont) { Alignment = Element.ALIGN_CENTER, SpacingAfter = 10 }; } }

        /// <summary>
        /// Page-header phrases in the 9 pt grey EncabezadoFont. Each read builds a new Phrase from
        /// reporteText.
        /// </summary>
        public Phrase Titulo_Encabezado { get { return new Phrase(reporteText.Portada_Titulo, EncabezadoFont); } }
        public Phrase Division_Encabezado { get { return new Phrase(reporteText.Division, EncabezadoFont); } }
        public Phrase WELTEZO_Encabezado { get { return new Phrase(reporteText.WELTEZO, EncabezadoFont); } }

        /// <summary>
        /// Passes the cover label from reporteText as the template, with the portfolio name as its
        /// single chunk, and centres the result.
        /// </summary>
        public Phrase Nombre_Cartera_Portada
        {
            get
            {
                List<Chunk> chunks = new List<Chunk>();
                chunks.Add(new Chunk(dinamicText.Nombre_Cartera, PortadaFont16BOLDRED));
                return BuildString(reporteText.Portada_Nombre_Cartera, PortadaFont16BOLDBLACK, chunks, Element.ALIGN_CENTER);
            }
        }

        /// <summary>
        /// The seven chunks match the template's seven ? markers in count and order: date,
        /// magnitude, epicentre, time, latitude, longitude, depth. Adding or moving a marker needs
        /// the same change in the chunk list.
        /// </summary>
        public Paragraph Parrafo_EventoSismo_1
        {
            get
            {

                string cadena_general = "De acuerdo con datos del Servicio Sismológico Nacional (SSN), el día ? se reportó un sismo " +
                    "con magnitud ? con epicentro localizado a ?. El sismo ocurrido a las ?, con coordenadas del " +
                    "epicentro son ? latitud N y ? longitud W, fue de una profundidad de ?.";
                List<Chunk> chunks = new List<Chunk>();

                chunks.Add(new Chunk(dinamicText.Escenario_SISMO.Fecha, Font10));
                chunks.Add(new Chunk(dinamicText.Escenario_SISMO.Magnitud, Font10));
                chunks.Add(new Chunk(dinamicText.Escenario_SISMO.Epicentro, Font10));
                chunks.Add(new Chunk(dinamicText.Escenario_SISMO.Hora, Font10));
                chunks.Add(new Chunk(dinamicText.Escenario_SISMO.Latitud.ToString(), Font10));
                chunks.Add(new Chunk(dinamicText.Escenario_SISMO.Longitud.ToString(), Font10));
                chunks.Add(new Chunk(dinamicText.Escenario_SISMO.Profundidad, Font10));

                var paragraph = BuildString(cadena_general, Font10, chunks, Element.ALIGN_JUSTIFIED);
                // SetLeading(1f, 1f) gives a fixed 1 pt plus 1 times the font size, so lines of 10
                // pt text sit 11 pt apart.
                paragraph.SetLeading(1f, 1f);
                return paragraph;


            }
        }

        /// <summary>
        /// Four chunks fill the four ? markers in order: retained loss value, number of states,
        /// state name, percentage.
        /// </summary>
        public Paragraph Parrafo_EventoSismo_2
        {
            get
            {
                // Counts every entry in ResultadoPorEstado, and that count is printed as the
                // number of states.
                var total_estados = dinamicText.Escenario_SISMO.reporteEscenario.ResultadoPorEstado.Count();

                // First() throws InvalidOperationException when ResultadoPorEstado is empty. The
                // text says the loss was concentrated in this state, so the list must already be
                // ordered with the largest loss first.
                var estado_mayor_perdida = dinamicText.Escenario_SISMO.reporteEscenario.ResultadoPorEstado.First();

                string cadena_general = "La pérdida esperada correspondiente a los valores retenidos, resultó de ?. Esta pérdida se distribuyó en ? estados; aunque en ? se concentró el ? de la pérdida total. " +
                    "En la siguiente tabla se muestra la distribución de la pérdida en los estados afectados.";
                List<Chunk> chunks = new List<Chunk>();

                chunks.Add(new Chunk(dinamicText.Escenario_SISMO.reporteEscenario.ValorPerdidaRetenida, Font10Bold));
                chunks.Add(new Chunk(total_estados.ToString(), Font10));
                chunks.Add(new Chunk(estado_mayor_perdida.Estado, Font10Bold));
                chunks.Add(new Chunk(estado_mayor_perdida.Porcentaje, Font10Bold));

                var paragraph = BuildString(cadena_general, Font10, chunks, Element.ALIGN_JUSTIFIED);
                paragraph.SetLeading(1f, 1f);
                return paragraph;


            }
        }


        /// <summary>
        /// Eleven chunks fill the eleven ? markers in order. The first five come from computed
        /// totals and fixed words, and the last six come from the first ResultadoTop record.
        /// </summary>
        public Paragraph Parrafo_EventoSismo_3
        {
            get
            {
                // Computes the share of records with loss as 100 / total × records with loss. For
                // example, 400 total records and 30 with loss give 0.25 × 30 = 7.5, printed as
                // "7.50%" with the current culture's separators. A zero total gives Infinity or
                // NaN, not an exception.
                var total_registros_mill = ((100f / dinamicText.Escenario_SISMO.reporteEscenario.Total_Incisos_Real) * dinamicText.Escenario_SISMO.reporteEscenario.Total_Incisos_Perdidas_Real).ToString("N2") + "%";

                // Computes the share of the whole retained loss held by the ResultadoTop records.
                // For example, a portfolio loss of 2,000,000 and top records summing 500,000 give
                // 0.00005 × 500,000 = 25, printed as "25.00%".
                var val = 100d / dinamicText.Escenario_SISMO.reporteEscenario.ValorPerdidaRetenida_Real * dinamicText.Escenario_SISMO.reporteEscenario.ResultadoTop.Sum(i => i.ValorPerdidaRetenidaReal);

                var val2 = val.ToString("N2") + "%";

                // FirstOrDefault() gives null on an empty ResultadoTop. The sentence describes the largest
                // loss, so it relies on the list already being sorted with the biggest retained
                // loss first.
                var mayor_perdida_registro = dinamicText.Escenario_SISMO.reporteEscenario.ResultadoTop.FirstOrDefault();

                string cadena_general = "El número de ubicaciones que tuvieron algún grado de pérdida, correspondió a ?, cantidad que equivale a ? del total de la cartera. " +
                    "En la siguiente tabla, se presentan las ubicaciones que tuvieron una ? a los ?, " +
                    "estas representan el ? de la pérdida retenida de toda la cartera. " +
                    "Siendo el mayor entre ellos el registro que forma parte de la póliza ?  con un tipo estructural ?, número de pisos ?, uso de inmueble ? y ubicado en ?, cuya pérdida retenida fue de ?.";

                List<Chunk> chunks = new List<Chunk>();
                // The printed count comes from Total_Incisos_Perdidas, while the percentage above
                // uses the _Real fields.
                chunks.Add(new Chunk(dinamicText.Escenario_SISMO.reporteEscenario.Total_Incisos_Perdidas+" registros", Font10Bold));
                chunks.Add(new Chunk(total_registros_mill, Font10Bold));
                chunks.Add(new Chunk("pérdida retenida superior ", Font10Bold));
                chunks.Add(new Chunk("cuatro mil dólares", Font10Bold));
                chunks.Add(new Chunk(val2, Font10Bold));
                // When ResultadoTop is empty, each of these six fields prints as an empty string.
                chunks.Add(new Chunk(mayor_perdida_registro?.NumPoliza ?? "", Font10Bold));
                chunks.Add(new Chunk(mayor_perdida_registro?.Tipo_Construccion ?? "", Font10Bold));
                chunks.Add(new Chunk(mayor_perdida_registro?.Pisos ?? "", Font10Bold));
                chunks.Add(new Chunk(mayor_perdida_registro?.Uso ?? "", Font10Bold));
                chunks.Add(new Chunk(mayor_perdida_registro?.Estado ?? "", Font10Bold));
                chunks.Add(new Chunk(mayor_perdida_registro?.ValorPerdidaRetenidaMoneda ?? "", Font10Bold));


                var paragraph = BuildString(cadena_general, Font10, chunks, Element.ALIGN_JUSTIFIED);
                paragraph.SetLeading(1f, 1f);
                return paragraph;


            }
        }

        /// <summary>
        /// Builds a bullet followed by four spaces and a sentence that embeds the magnitude,
        /// locality and portfolio name. It does not go through BuildString. The result is justified
        /// with the same 11 pt leading for 10 pt text.
        /// </summary>
        public Paragraph Parrafo_EventoSismo_4
        {
            get
            {

                Chunk glue = new Chunk("•", Font10);

                Chunk context = new Chunk($"    Los resultados mostrados corresponden a la evaluación del sismo de magnitud {dinamicText.Escenario_SISMO.Magnitud}" +
                    $" con epicentro cerca de {dinamicText.Escenario_SISMO.Localidad} y considera la información original de {dinamicText.Nombre_Cartera}. ", Font10);

                var p = new Phrase();
                p.Add(glue);
                p.Add(context);

                Paragraph paragraph = new Paragraph(p);

                paragraph.SetLeading(1f, 1f);
                paragraph.Alignment = Element.ALIGN_JUSTIFIED;
                return paragraph;

            }
        }

        /// <summary>
        /// Builds a second bullet with fixed disclaimer text and no report data, using the same
        /// bullet, spacing, justification and leading as Parrafo_EventoSismo_4.
        /// </summary>
        public Paragraph Parrafo_EventoSismo_5
        {
            get
            {

                Chunk glue = new Chunk("•", Font10);
                Chunk context = new Chunk($"    Las pérdidas son sólo un indicativo de cómo se están comportando los inmuebles analizados con base a los datos contenidos " +
                    $"en la cartera al modelar el sismo previamente indicado, y no necesariamente corresponden a los daños reales.", Font10);

                var p = new Phrase();
                p.Add(glue);
                p.Add(context);

                Paragraph paragraph = new Paragraph(p);

                paragraph.SetLeading(1f, 1f);
                paragraph.Alignment = Element.ALIGN_JUSTIFIED;
                return paragraph;

            }
        }

    }
}
