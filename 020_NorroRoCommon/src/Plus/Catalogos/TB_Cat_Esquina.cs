/*
 * Lists the Spanish and English answers for whether the asset stands on a block's corner, each
 * list being a default prompt followed by a 0/1 pair. IDs and order match across languages, so a
 * stored ID reads the same in either.
 */
#region

using System.Collections.Generic;

#endregion

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Esquina : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // Built anew on each read, so callers may change the returned collection without
                // affecting later reads.
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        // ID 3 holds the prompt and is the default selection, keeping 0 (not on a
                        // corner) and 1 (on a corner) free as answers.
                        ID = 3,
                        Value = "Seleccione una opción",
                        DefaultSelected = true
                    },
                    new()
                    {
                        ID = 0,
                        Value = "No ubicado en esquina"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "Inmueble ubicado en esquina"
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
                        Value = "The asset is not located on a block’s corner"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "The asset is located on a block’s corner"
                    },
                };
            }
        }
    }
}
