/*
 * Error summary for a report: total errors and insurable sums as strings, plus a list of
 * ErrorRegistros. Each entry gives an error type, record number, policy number and error total,
 * also as strings.
 */
using System.Collections.Generic;

namespace NorroRo.Common.PDF
{
    public class Errores
    {
        public string Total_Errores { get; set; }
        public string SumaAsegurable { get; set; }
        public List<ErrorRegistros> DetalleErrores { get; set; }
        public string SumaAsegurableDetalle { get; set; }
    }

    public class ErrorRegistros
    {
        public string Tipo_Error { get; set; }
        public string Num_Registro { get; set; }
        public string Num_Poliza { get; set; }
        public string Total_Error { get; set; }
    }
}
