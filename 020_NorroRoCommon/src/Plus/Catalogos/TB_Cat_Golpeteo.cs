/*
 * Lists the Spanish and English choices for possible pounding against neighbouring buildings: a
 * prompt at ID 0, then four cases. Both lists use the same IDs in the same order, and none is
 * flagged DefaultSelected.
 */
#region

using System.Collections.Generic;

#endregion

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Golpeteo : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // Each read constructs a new list, so a modified result does not affect later
                // reads.
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        // ID 0 is only the prompt. IDs 1 and 2 split by neighbour height (lower
                        // versus equal or greater), 3 covers neighbours both lower and greater,
                        // and 4 means pounding is not likely; the IDs are not ordered by severity,
                        // so 4 is not worse than 3.
                        ID = 0,
                        Value = "Seleccione una opción"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "Con edificios de menor altura"
                    },
                    new()
                    {
                        ID = 2,
                        Value = "Con edificios de igual o de mayor altura"
                    },
                    new()
                    {
                        ID = 3,
                        Value = "Con edificios de menor y mayor altura"
                    },
                    new()
                    {
                        ID = 4,
                        Value = "No hay posibilidad de golpeteo"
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
                        Value = "Against buildings of lower height"
                    },
                    new()
                    {
                        ID = 2,
                        Value = "Against building of greater or equal height"
                    },
                    new()
                    {
                        ID = 3,
                        Value = "Against buildings with either lower or greater height"
                    },
                    new()
                    {
                        ID = 4,
                        Value = "Pounding damage is not likely to happen"
                    },
                };
            }
        }
    }
}
