/*
 * Holds a date, a file name and a RAMO value for a monitoring view.
 */
using System;

namespace NorroRo.Common.Evaluacion
{
    public class MonitoreoViewModel
    {
        public DateTime FechaCorte { get; set; }
        public string FileName { get; set; }
        public RAMO ramo { get; set; }

    }
}
