/*
 * Provides the Spanish and English choices for roof shape: a prompt at ID 0 followed by five
 * shapes at IDs 1 to 5, with no DefaultSelected flag on any entry. Both lists share the same IDs
 * in the same order.
 */
#region

using System.Collections.Generic;

#endregion

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Forma_Cubierta : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // A new list is created on each read, so changes to a returned list do not carry
                // over.
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        // ID 0 is only the prompt. IDs 1 to 3 grow with slope, with about 30
                        // degrees splitting 2 from 3, but 4 (saw) and 5 (curved) are shapes rather
                        // than steeper slopes, so these IDs are not one scale; a roof pitched at
                        // 40 degrees is ID 3.
                        ID = 0,
                        Value = "Seleccione una opción"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "1. Horizontal"
                    },
                    new()
                    {
                        ID = 2,
                        Value = "2. Inclinada con pendiente media, si es aproximadamente menor que 30 grados"
                    },
                    new()
                    {
                        ID = 3,
                        Value =
                            "3. Inclinada con pendiente alta, si es aproximadamente mayor que 30 grados"
                    },
                    new()
                    {
                        ID = 4,
                        Value = "4. Forma de sierra"
                    },
                    new()
                    {
                        ID = 5,
                        Value = "5. Forma curva"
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
                        // English texts keep the Spanish numbering, so the leading digit of each
                        // answer's Value equals its ID.
                        ID = 0,
                        Value = "Select an option"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "1. Horizontal (flat)"
                    },
                    new()
                    {
                        ID = 2,
                        Value = "2. Pitched with average slope, less than 30 degrees"
                    },
                    new()
                    {
                        ID = 3,
                        Value = "3. Pitched with high slope, greater than 30 degrees"
                    },
                    new()
                    {
                        ID = 4,
                        Value = "4. Saw-shaped"
                    },
                    new()
                    {
                        ID = 5,
                        Value = "5. Curve-shaped"
                    },
                };
            }
        }
    }
}
