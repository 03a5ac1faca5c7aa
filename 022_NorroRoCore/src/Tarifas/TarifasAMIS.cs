/*
 * Holds fixed rate tables keyed by letter code, and sorts an item into a floor-count group for
 * SISMO. CalculoTarifasSismo writes straight into the TB_Inciso it is given and returns nothing.
 * Every rate is kept as text, such as "0.2800", so it must be parsed before any arithmetic.
 */
using NorroRo.Database.Models.Entity;
using NorroRo.Common.Tarifas;




namespace NorroRo.Core.Tarifas
{
    public class TarifasAMIS
    { 
        protected List<ZonaRegistro> zonaRegistros { get; set; }
        protected int CotizacionId { get; set; }

        /// <summary>
        /// Picks TIPO_INMUEBLE_AMIS from NUM_PISOS: 1 to 5 gives "Bajos", 6 to 11 gives "Medios",
        /// and 12 or more gives "Altos". Zero, a negative count or a null count fails every
        /// comparison and gets the empty string, so 8 floors gives "Medios" and 0 gives "".
        /// </summary>
        public void CalculoTarifasSismo(TB_Inciso inciso)
        {
            // Cleared on every call, so a zone left from an earlier run never survives the floor
            // classification.
            inciso.ZONA_TARIFA_AMIS = "";

            if(inciso.NUM_PISOS >= 1 && inciso.NUM_PISOS <= 5)
            {
                inciso.TIPO_INMUEBLE_AMIS = "Bajos";
            }
            else if (inciso.NUM_PISOS >= 6 && inciso.NUM_PISOS <= 11)
            {
                inciso.TIPO_INMUEBLE_AMIS = "Medios";
            }
            else if (inciso.NUM_PISOS > 11)
            {
                inciso.TIPO_INMUEBLE_AMIS = "Altos";
            }
            else
            {
                inciso.TIPO_INMUEBLE_AMIS = "";
            }
        }


        /// <summary>
        /// Each row pairs a code with a four-decimal rate string. All four tables list the same 13
        /// codes in the same order, so one row index selects the same code in each table.
        /// </summary>
        protected string[][] EdificiosBajos =
        {
            new string[] {"A", "0.2800"},
            new string[] {"B", "1.1500"},
            new string[] {"B1", "0.9400"},
            new string[] {"C", "1.1500"},
            new string[] {"D", "1.2700"},
            new string[] {"E", "0.9400"},
            new string[] {"F", "1.9000"},
            new string[] {"G", "5.6800"},
            new string[] {"H1", "4.8100"},
            new string[] {"H2", "4.1900"},
            new string[] {"I", "1.3800"},
            new string[] {"J", "7.2600"},
            new string[] {"K", "1.3800"}
        };

        /// <summary>
        /// Each rate here is about half the matching Edificios rate: A is 0.1400 against 0.2800,
        /// and B is 0.5800 against 1.1500.
        /// </summary>
        protected string[][] ContenidosBajos =
        {
            new string[] {"A", "0.1400"},
            new string[] {"B", "0.5800"},
            new string[] {"B1", "0.4700"},
            new string[] {"C", "0.5800"},
            new string[] {"D", "0.6400"},
            new string[] {"E", "0.4700"},
            new string[] {"F", "0.9500"},
            new string[] {"G", "2.8400"},
            new string[] {"H1", "2.4000"},
            new string[] {"H2", "2.1000"},
            new string[] {"I", "0.6900"},
            new string[] {"J", "3.6300"},
            new string[] {"K", "0.6900"}
        };


        protected string[][] EdificiosAltos =
        {
            new string[] {"A", "0.6900"},
            new string[] {"B", "2.8800"},
            new string[] {"B1", "2.3500"},
            new string[] {"C", "2.8800"},
            new string[] {"D", "3.1800"},
            new string[] {"E", "2.3500"},
            new string[] {"F", "4.7400"},
            new string[] {"G", "14.2100"},
            new string[] {"H1", "12.0200"},
            new string[] {"H2", "10.4800"},
            new string[] {"I", "3.4600"},
            new string[] {"J", "18.5000"},
            new string[] {"K", "3.4600"}
        };

        protected string[][] ContenidosAltos =
        {
            new string[] {"A", "0.3500"},
            new string[] {"B", "1.4400"},
            new string[] {"B1", "1.1800"},
            new string[] {"C", "1.4400"},
            new string[] {"D", "1.5900"},
            new string[] {"E", "1.1800"},
            new string[] {"F", "2.3700"},
            new string[] {"G", "7.1000"},
            new string[] {"H1", "6.0100"},
            new string[] {"H2", "5.2400"},
            new string[] {"I", "1.7300"},
            new string[] {"J", "9.0800"},
            new string[] {"K", "1.7300"}
        };


        /// <summary>
        /// The six Ded/Coas arrays split the 13 codes with no overlap and no gaps (4 + 3 + 2 + 2 +
        /// 1 + 1), so every code belongs to exactly one group.
        /// </summary>
        protected string[] Ded2Coas10 = {"A", "B", "C", "D"};

        protected string[] Ded2Coas25 = {"B1", "E", "F"};

        protected string[] Ded2Coas30 = {"I", "K"};

        protected string[] Ded3Coas30 = {"H1", "H2"};
        
        protected string[] Ded4Coas30 = {"G"};

        protected string[] Ded5Coas30 = {"J"};

        /// <summary>
        /// Each row is an accent-free zone label followed by three rate strings.
        /// </summary>
        protected string[][] hidroAMISInterior =
        {
            new string[] {"a1 Peninsula de Yucatan", "3.5000", "5.0000", "8.0000"},
            new string[] {"a1 Pacifico Sur", "2.0000", "3.0000", "5.0000"},
            new string[] {"a1 Golfo de Mexico", "2.0000", "3.0000", "5.0000"},
            new string[] {"a1 Interior de la Republica", "0.8000", "1.2000", "1.4000"},
            new string[] {"a2", "0.2000", "0.4000", "0.6000"},
            new string[] {"a3", "0.2000", "0.4000", "0.6000"},
        }; // a1, a2, a3


        /// <summary>
        /// Only the first three rows differ from hidroAMISInterior; the rows for Interior de la
        /// Republica, a2 and a3 are identical in both tables.
        /// </summary>
        protected string[][] hidroAMISFrenteMar =
        {
            new string[] {"a1 Peninsula de Yucatan", "6.0000", "14.0000", "16.0000"},
            new string[] {"a1 Pacifico Sur", "3.0000", "5.0000", "8.0000"},
            new string[] {"a1 Golfo de Mexico", "3.0000", "5.0000", "8.0000"},
            new string[] {"a1 Interior de la Republica", "0.8000", "1.2000", "1.4000"},
            new string[] {"a2", "0.2000", "0.4000", "0.6000"},
            new string[] {"a3", "0.2000", "0.4000", "0.6000"},
        }; // a1, a2, a3

    }
}
