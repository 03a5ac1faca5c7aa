/*
 * Gives the chance, from 0 to 1, of an event within 50, 150 or 500 against the period in Anio;
 * PMLTotal is carried alongside.
 */
using System;

namespace NorroRo.PDF.Reporte
{   
    public class Probabilidad_Ruina
    {
        public int Anio { get; set; }
        public double PMLTotal { get; set; }
        public double Get50 => GetPR(50);
        public double Get150 => GetPR(150);
        public double Get500 => GetPR(500);

        private double GetPR(int anio)
        {
            // 1 - e^(-anio/Anio): Anio=100 gives Get50 ≈ 0.393; Anio=0 divides to infinity,
            // returning 1.
            return 1 - System.Math.Exp(-Convert.ToDouble(anio) / Convert.ToDouble(this.Anio));
        }
    }
}
