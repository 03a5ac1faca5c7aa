/*
 * Supplies the Spanish and English scale for plan irregularity: a prompt at ID 0 and three ordered
 * levels at IDs 1 to 3, none flagged DefaultSelected. IDs and order agree across both languages.
 */
#region

using System.Collections.Generic;

#endregion

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Irregularidad_Planta : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // A new list per read, so changes to a returned list are never seen by the next
                // reader.
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        // ID 0 is the prompt, not a level; from 1 (none) through 2 (slight) to 3
                        // (high), a larger ID means more irregularity, and each level's text
                        // begins with its ID.
                        ID = 0,
                        Value = "Seleccione una opción"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "1. Irregularidad nula"
                    },
                    new()
                    {
                        ID = 2,
                        Value = "2. Poca irregularidad"
                    },
                    new()
                    {
                        ID = 3,
                        Value = "3. Mucha irregularidad"
                    },
                };
            }
        }
        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        ID = 0,
                        Value = "Select an option"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "1. Null irregularity"
                    },
                    new()
                    {
                        ID = 2,
                        Value = "2. Slight irregularity"
                    },
                    new()
                    {
                        ID = 3,
                        Value = "3. High irregularity"
                    },
                };
            }
        }
    }
}
