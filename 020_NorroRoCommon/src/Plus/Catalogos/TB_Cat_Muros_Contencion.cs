/*
 * Supplies the retaining-wall option list in Spanish (catalogo) and English (catalogo_en), each a
 * fresh list of ID and text pairs with a placeholder at ID 0 and four wall options after it.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Muros_Contencion : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // The number that opens each text equals its ID, for example ID 4 reads "4. Sin
                // muro", so renumbering an ID means editing its text as well.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Seleccione una opción" },
                    new ItemCatalogo() { ID = 1, Value = "1. Concreto reforzado con cimentación profunda" },
                    new ItemCatalogo() { ID = 2, Value = "2. Concreto reforzado con cimentación superficial" },
                    new ItemCatalogo() { ID = 3, Value = "3. Mampostería de piedra o tabique" },
                    new ItemCatalogo() { ID = 4, Value = "4. Sin muro" }
                };
                return resultado;
            }
        }

        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                // Uses the same IDs in the same order as the Spanish list; add or remove options
                // in both lists together.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Select an option" },
                    new ItemCatalogo() { ID = 1, Value = "1. Reinforced concrete with deep foundation" },
                    new ItemCatalogo() { ID = 2, Value = "2. Reinforced concrete with shallow foundation" },
                    new ItemCatalogo() { ID = 3, Value = "3. Masonry wall / stonemasonry" },
                    new ItemCatalogo() { ID = 4, Value = "4. There is no retaining wall" }
                 };
                return resultado;
            }
        }
    }
}
