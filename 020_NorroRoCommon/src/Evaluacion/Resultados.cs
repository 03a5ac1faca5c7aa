/*
 * Groups three result shapes: a zone row, a reserve result split into total, earned and unearned
 * parts, and a list of temporalities.
 */
using NorroRo.Common.ViewsModels;

namespace NorroRo.Common.Evaluacion
{
    /// <summary>
    /// Every amount, including ASEGURABLE, RETENIDA and GroundUp, is stored as a string, so any
    /// arithmetic must parse it first.
    /// </summary>
    public class ZonaAgrupacion
    {
        public string CVE_ENT { get; set; }
        public string NOM_ENT { get; set; }
        public string REGION { get; set; }
        public string ZonaHidro { get; set; }
        public string ZonasAfectacion { get; set; }
        public string ASEGURABLE { get; set; }
        public string ASEGURADA { get; set; }
        public string RETENIDA { get; set; }
        public string PR_T { get; set; }
        public string PR_R { get; set; }
        public string GroundUp { get; set; }
    }
    public class ResultadoReserva
    {
        public Reserva Total { get; set; }
        public Reserva Devengada { get; set; }
        public Reserva NoDevengada { get; set; }
    }
    public class Temporalidad
    {
        /// <summary>
        /// The array is null until assigned.
        /// </summary>
        public int[] Temporalidades { get; set; }
    }
}
