/*
 * Supplies a four-band percentage option list plus a placeholder at ID 0, Spanish via catalogo and
 * English via catalogo_en, each rebuilt on every read.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Porcentaje_Domos : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // ID 1 is exactly 0%, ID 2 below 10%, ID 3 from 10 to 25%, ID 4 above 25%; so 8%
                // maps to ID 2 and 40% to ID 4, and each text opens with its own ID.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Seleccione una opción" },
                    new ItemCatalogo() { ID = 1, Value = "1. Nulo, 0%" },
                    new ItemCatalogo() { ID = 2, Value = "2. Bajo, menor al 10%" },
                    new ItemCatalogo() { ID = 3, Value = "3. Medio, entre 10 y 25%" },
                    new ItemCatalogo() { ID = 4, Value = "4. Alto, mayor al 25%" }
                };
                return resultado;
            }
        }

        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                // Same IDs and bands as the Spanish list, so a stored ID reads the same band in
                // either language.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Select an option" },
                    new ItemCatalogo() { ID = 1, Value = "1. Null percentage, 0%" },
                    new ItemCatalogo() { ID = 2, Value = "2. Low percentage, less than 10%" },
                    new ItemCatalogo() { ID = 3, Value = "3. Average percentage, between 10% and 25%" },
                    new ItemCatalogo() { ID = 4, Value = "4. High percentage, greater than 25%" }
                 };
                return resultado;
            }
        }
    }
}
