/*
 * Plain data holders for a scenario report: an earthquake or hydro event with its place and time,
 * the portfolio totals it hits, a per-state breakdown and a list of top records. Many amounts
 * appear twice, as a double with a Real suffix and as a string, and nothing here keeps the two in
 * step, so whoever fills these objects must set both forms. Only Escenario_SISMO links to a
 * ReporteEscenario, and the two title properties on each scenario are the only computed members.
 */
using iTextSharp.text;
using iTextSharp.text.pdf;
using NorroRo.Common.PDF;
using System.Collections.Generic;

namespace NorroRo.PDF.Reporte
{
    public class Escenario_SISMO
    {
        public string Nombre { get; set; }
        public string Fecha { get; set; }
        public string Region { get; set; }
        public string Localidad { get; set; }
        public string Hora { get; set; }
        public string Magnitud { get; set; }
        public string Epicentro { get; set; }
        public double Latitud { get; set; }
        public double Longitud { get; set; }
        public string Profundidad { get; set; }

        /// <summary>
        /// Built on every read from the current Fecha, Localidad and Magnitud; with Fecha "F",
        /// Localidad "L" and Magnitud "7.1" it yields "SISMO - F Epicentro en L MAGNITUD 7.1", and
        /// a null part simply drops out as empty text.
        /// </summary>
        public string TituloImagen { get => $"SISMO - {Fecha} Epicentro en {Localidad} MAGNITUD {Magnitud}"; }
        public string TituloMapa { get => $"SISMO - {Fecha}"; }

        public ReporteEscenario reporteEscenario { get; set; }
    }

    public class Escenario_HIDRO
    {
        public string Nombre { get; set; }
        public string Fecha { get; set; }
        public string Region { get; set; }
        public string Hora { get; set; }
        public double Latitud { get; set; }
        public double Longitud { get; set; }

        /// <summary>
        /// Both titles are fixed text, unlike the earthquake case, so the date, hour and region of
        /// a hydro event never reach its titles.
        /// </summary>
        public string TituloImagen { get => "HIDRO"; }
        public string TituloMapa { get => "HIDRO"; }
    }

    public class ReporteEscenario
    {
        public double ValorAsegurable { get; set; }
        public double ValorAsegurado { get; set; }
        public int Total_Incisos_Real { get; set; }
        public string Total_Incisos { get; set; }
        public int Total_Incisos_Perdidas_Real { get; set; }
        public string Total_Incisos_Perdidas { get; set; }
        public double ValorRetenido_Real { get; set; }
        public string ValorRetenido { get; set; }
        public double ValorPerdidaTotal_Real { get; set; }
        public string ValorPerdidaTotal { get; set; }
        public double ValorPerdidaRetenida_Real { get; set; }
        public string ValorPerdidaRetenida { get; set; }
        /// <summary>
        /// Both lists are plain auto-properties, so they stay null until the filling code assigns
        /// them.
        /// </summary>
        public List<ResultadoRegistrosTop> ResultadoTop { get; set; }
        public List<ResultadoEstado> ResultadoPorEstado { get; set; }
    }

    public class ResultadoEstado
    {
        public string Estado { get; set; }
        public string CVE { get; set; }
        public string ZAGR { get; set; }
        public int TotalRegistrosReal { get; set; }
        public string TotalRegistros { get; set; }
        public string ValorAsegurable { get; set; }
        public double ValorAsegurableReal { get; set; }
        public string ValorAsegurado { get; set; }
        public double ValorAseguradoReal { get; set; }
        public string ValorRetenido { get; set; }
        public double ValorRetenidoReal { get; set; }
        public string ValorPerdidaTotal { get; set; }
        public double ValorPerdidaTotalReal { get; set; }
        public string ValorPerdidaRetenida { get; set; }
        public double ValorPerdidaRetanidaReal { get; set; }
        public double PorcentajeReal { get; set; }
        public string Porcentaje { get; set; }
    }

    public class ResultadoRegistrosTop
    {
        public string ZAGR { get; set; }
        public string Estado { get; set; }
        public string NumPoliza { get; set; }
        public string Tipo_Construccion { get; set; }
        public string Pisos { get; set; }
        public string Uso { get; set; }
        public string ValorAsegurable { get; set; }
        public double ValorAsegurableReal { get; set; }
        public string ValorAsegurado { get; set; }
        public double ValorAseguradoReal { get; set; }
        public string ValorRetenido { get; set; }
        public double ValorRetenidoReal { get; set; }
        public string ValorPerdidaTotal { get; set; }
        public double ValorPerdidaTotalReal { get; set; }
        public string ValorPerdidaRetenida { get; set; }
        /// <summary>
        /// A third form of the retained loss, kept beside the string ValorPerdidaRetenida and the
        /// double ValorPerdidaRetenidaReal, each set on its own.
        /// </summary>
        public string ValorPerdidaRetenidaMoneda { get; set; }
        public double ValorPerdidaRetenidaReal { get; set; }
    }
}
