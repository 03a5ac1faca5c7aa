/*
 * Supplies a Spanish and an English option list. The lists are aligned by ID, and each begins with
 * a prompt entry at ID 0. Each getter builds a new list on every read.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Regulatorio.Catalogos
{
    public class TB_Cat_Objetos_Cerca : CatalogoNorroRo
    {
        #region Propiedades
        /// <summary>
        /// The entry with ID 0 is a prompt rather than an answer, so code that checks for a real
        /// choice should treat 0 as none selected.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                return new List<ItemCatalogo>()
                {
                    new ItemCatalogo(){ ID = 0, Value = "Seleccione una opción" },
                    new ItemCatalogo(){ ID = 1, Value = "1. Si hay objetos" },
                    new ItemCatalogo(){ ID = 2, Value = "2. No hay objetos" },
                };
            }
        }
        /// <summary>
        /// The IDs match catalogo exactly; only the text differs.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                return new List<ItemCatalogo>()
                {
                    new ItemCatalogo(){ ID = 0, Value = "Select an option" },
                    new ItemCatalogo(){ ID = 1, Value = "1. There are nearby objects" },
                    new ItemCatalogo(){ ID = 2, Value = "2. There are no nearby objects" },
                };
            }
        }
        #endregion
    }
}
