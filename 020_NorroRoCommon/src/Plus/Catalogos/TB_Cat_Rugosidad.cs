/*
 * Supplies a four-level terrain roughness option list with a placeholder at ID 0, Spanish through
 * catalogo and English through catalogo_en, each getter building a new list per call.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Rugosidad : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // IDs 1 to 4 rise from flat open field to very rugged city centre, and each text
                // starts with its own ID, so renumbering means editing both ID and text.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Seleccione una opción" },
                    new ItemCatalogo() { ID = 1, Value = "1. Campo abierto plano" },
                    new ItemCatalogo() { ID = 2, Value = "2. Arboles o construcciones dispersas" },
                    new ItemCatalogo() { ID = 3, Value = "3. Arbolado, lomeríos, barrio residencial" },
                    new ItemCatalogo() { ID = 4, Value = "4. Muy accidentada, centro de ciudad" }
                };
                return resultado;
            }
        }

        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                // Same order and IDs as the Spanish list; changes to one list belong in the other
                // too.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Select an option" },
                    new ItemCatalogo() { ID = 1, Value = "1. Flat open field" },
                    new ItemCatalogo() { ID = 2, Value = "2. Scattered trees or buildings" },
                    new ItemCatalogo() { ID = 3, Value = "3. Trees, hills, residential district" },
                    new ItemCatalogo() { ID = 4, Value = "4. Very hilly, city center" }
                 };
                return resultado;
            }
        }
    }
}
