/*
 * Supplies three percentage bands for glass on a facade plus a placeholder, Spanish through
 * catalogo and English through catalogo_en, rebuilt on each read.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Porcentaje_Cristal_Fachada : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // Bands: ID 1 below 30%, ID 2 from 30 to 60%, ID 3 above 60%; a facade at 45%
                // falls in ID 2. The limits appear only in the text, and the IDs carry no numeric
                // bound.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Seleccione una opción" },
                    new ItemCatalogo() { ID = 1, Value = "1. Bajo, menor al 30%" },
                    new ItemCatalogo() { ID = 2, Value = "2. Medio, entre 30 y 60%" },
                    new ItemCatalogo() { ID = 3, Value = "3. Alto, mayor al 60%" }
                };
                return resultado;
            }
        }

        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                // The English texts give the same bands under the same IDs, so a stored ID reads
                // the same band in either language.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Select an option" },
                    new ItemCatalogo() { ID = 1, Value = "1. Low Percentage, less than 30%" },
                    new ItemCatalogo() { ID = 2, Value = "2. Average Percentage, between 30 and 60 %" },
                    new ItemCatalogo() { ID = 3, Value = "3. High Percentage, greater than 60 %" }
                 };
                return resultado;
            }
        }
    }
}
