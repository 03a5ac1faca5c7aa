namespace NorroRo.Common
{
    /// <summary>
    /// Totals of one grouping zone (ZAGR) in figures, as the analytics and the monitoring exporters
    /// read them. <see cref="Evaluacion.ZonaAgrupacion"/> is the text row of an engine result file.
    /// </summary>
    public class ZonaAgrupacion
    {
        public string ZAGR { get; set; }
        public int NUMREG { get; set; }
        public int TotalRegistros { get; set; }
        public double Asegurable { get; set; }
        public double Asegurada { get; set; }
        public double Retenida { get; set; }
        public double GroundUp { get; set; }
        public double PR_T { get; set; }
        public double PR_R { get; set; }
        public double PR_T_AM { get; set; }
        public double PR_R_AM { get; set; }
        public double PR_T_DEV { get; set; }
        public double PR_R_DEV { get; set; }
        public double PR_T_NODEV { get; set; }
        public double PR_R_NODEV { get; set; }
        public double PMAX_T { get; set; }
        public double PMAX_R { get; set; }
    }
}
