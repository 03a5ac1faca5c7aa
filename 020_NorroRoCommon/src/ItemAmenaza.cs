namespace NorroRo.Common
{
    /// <summary>
    /// A hazard event of the monitor: its line of business, the AME file the engine reads as the
    /// scenario and the address of its overlay.
    /// </summary>
    public class ItemAmenaza
    {
        public RAMO Ramo { get; set; }
        public string RutaAME { get; set; }
        public string RutaOverlay { get; set; }
    }
}
