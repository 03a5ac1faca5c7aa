/*
 * Groups string entries for the result outputs of an evaluation, split into Sismo and Hidro
 * variants plus shared entries such as notifications, location and storage path. The class has no
 * logic of its own, so callers fill and read only the entries that apply to them.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Resultados
{
    public class ArchivosResultados
    {
        public string Notificaciones { get; set; }
        /// <summary>
        /// LogFiles, AgrupacionSismo and AgrupacionHidro are the only collections here, and all
        /// three stay null until they are assigned, so callers must check them before iterating.
        /// </summary>
        public string[] LogFiles { get; set; }
        public string AdvertenciasErrores { get; set; }
        public string ResultadosSismo { get; set; }
        public string ResultadosSismoXML { get; set; }
        public string ResultadosHidro { get; set; }
        public string ResultadosHidroXML { get; set; }
        public string TecnicasSismo { get; set; }
        public string TecnicasHidro { get; set; }
        public string PMLSismo { get; set; }
        public string PMLHidro { get; set; }
        public string Ubicacion { get; set; }
        public string Agrupacion { get; set; }
        public List<string> AgrupacionSismo { get; set; }
        public List<string> AgrupacionHidro { get; set; }
        public string ResultadosEscenario { get; set; }
        public string ResultadosRNV { get; set; }
        public string PathStoreResults { get; set; }
        public string ReservaSismo { get; set; }
        public string ReservaHidro { get; set; }
    }
}
