using System.Linq;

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

        /// <summary>
        /// The event's name: the folder that holds its AME file (".../Evento/Viento.zip" gives
        /// "Evento").
        /// </summary>
        public string GetNameEscenario => string.IsNullOrEmpty(RutaAME) ? "" :
            RutaAME.Replace('\\', '/').TrimEnd('/').Split('/').Reverse().Skip(1).FirstOrDefault() ?? "";
    }
}
