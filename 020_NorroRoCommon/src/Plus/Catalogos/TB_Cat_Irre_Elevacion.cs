/*
 * Supplies a three-level irregularity option list as ID and text pairs headed by a placeholder, in
 * Spanish through catalogo and in English through catalogo_en.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Irre_Elevacion : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // A new list is built on every read, so a caller that edits the returned list
                // never affects the next read; ID 0 is the placeholder.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Seleccione una opción" },
                    new ItemCatalogo() { ID = 1, Value = "Irregularidad nula" },
                    new ItemCatalogo() { ID = 2, Value = "Poca irregularidad" },
                    new ItemCatalogo() { ID = 3, Value = "Mucha irregularidad" }
                };
                return resultado;
            }
        }

        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                // Matches the Spanish list ID for ID, so an ID picked in one language names the
                // same option in the other.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Select an option" },
                    new ItemCatalogo() { ID = 1, Value = "Null irregularity" },
                    new ItemCatalogo() { ID = 2, Value = "Slight irregularity" },
                    new ItemCatalogo() { ID = 3, Value = "High irregularity" }
                 };
                return resultado;
            }
        }
    }
}
