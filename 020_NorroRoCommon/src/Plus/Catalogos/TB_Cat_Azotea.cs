/*
 * Supplies the Spanish and English answers to whether there are objects that might fall off, as
 * ItemCatalogo lists for the CatalogoNorroRo contract. Both lists hold the same IDs in the same
 * order, so a stored ID reads the same in either language.
 */
#region

using System.Collections.Generic;

#endregion

namespace NorroRo.Common.Plus.Catalogos
{
    // ReSharper disable once IdentifierTypo
    public class TB_Cat_Azotea : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // A new list is built on every read, so edits to a returned list never reach the
                // next read.
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        // The prompt takes ID 3 and the default flag because 0 and 1 are the
                        // answers; each answer text begins with its own ID.
                        ID = 3,
                        Value = "Seleccione una opción",
                        DefaultSelected = true
                    },
                    new()
                    {
                        ID = 1,
                        Value = "1. Si tiene objetos"
                    },
                    new()
                    {
                        ID = 0,
                        Value = "0. No tiene objetos"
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
                        ID = 1,
                        Value = "1. Yes, there are objects which might fall off"
                    },
                    new()
                    {
                        ID = 0,
                        Value = "0. No, there are not objects which might fall off"
                    },
                };
            }
        }
    }
}
