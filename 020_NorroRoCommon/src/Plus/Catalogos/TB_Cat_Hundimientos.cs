/*
 * Gives the Spanish and English answers for whether the building shows differential subsidence: a
 * default prompt followed by a 0/1 pair. IDs and order are identical in both lists.
 */
#region

using System.Collections.Generic;

#endregion

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Hundimientos : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // Built fresh on every read, so callers cannot alter the catalog through a
                // returned list.
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        // The prompt is ID 3 and the default, while 0 means no subsidence and 1
                        // means subsidence.
                        ID = 3,
                        Value = "Seleccione una opción",
                        DefaultSelected = true
                    },
                    new()
                    {
                        ID = 0,
                        Value = "No tiene hundimientos"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "Tiene hundimientos"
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
                        ID = 3,
                        Value = "Select an option",
                        DefaultSelected = true
                    },
                    new()
                    {
                        ID = 0,
                        Value = "Has no differential subsidence"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "Has differential subsidence"
                    },
                };
            }
        }
    }
}
