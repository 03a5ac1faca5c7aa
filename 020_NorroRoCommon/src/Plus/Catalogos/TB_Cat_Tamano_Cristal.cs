/*
 * Supplies three glass pane size bands by area plus a placeholder, Spanish via catalogo and
 * English via catalogo_en, rebuilt on each read.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Tamano_Cristal : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // Limits are in square metres: ID 1 under 0.5, ID 2 from 0.5 to 1.5, ID 3 over
                // 1.5; a pane of 1.0 square metres falls in ID 2.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Seleccione una opción" },
                    new ItemCatalogo() { ID = 1, Value = "1. Chicos, menores a 0.5 metros cuadrados" },
                    new ItemCatalogo() { ID = 2, Value = "2. Medianos, entre 0.5 y 1.5 metros cuadrados" },
                    new ItemCatalogo() { ID = 3, Value = "3. Grandes, mayores a 1.5 metros cuadrados" }
                };
                return resultado;
            }
        }

        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                // Same IDs and bands as the Spanish list, so an ID stored from either language
                // names the same size range.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Select an option" },
                    new ItemCatalogo() { ID = 1, Value = "1. Small, less than 0.5 𝑚2" },
                    new ItemCatalogo() { ID = 2, Value = "2. Medium, between 0.5 and 1.5 𝑚2" },
                    new ItemCatalogo() { ID = 3, Value = "3. Large, greater than 1.5 𝑚2" }
                 };
                return resultado;
            }
        }
    }
}
