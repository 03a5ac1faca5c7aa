namespace NorroRo.Common.Evaluacion
{
    /// <summary>
    /// One row of the engine's reserve file (Premiums_Reserve_*.xml): total, retained, ground-up
    /// and human-loss premiums of one reserve kind.
    /// </summary>
    public class Reserva
    {
        public TipoReserva TipoReserva { get; set; }
        public double Tot { get; set; }
        public double Ret { get; set; }
        public double GUp { get; set; }
        public double Hum { get; set; }
    }
}
