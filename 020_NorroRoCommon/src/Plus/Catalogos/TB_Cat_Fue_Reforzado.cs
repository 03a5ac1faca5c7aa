/*
 * Gives the Spanish and English answers for whether the structure has been retrofitted: a default
 * prompt plus a 0/1 pair in each list. IDs and order match across languages, so a stored ID is
 * language-independent.
 */
#region

using System.Collections.Generic;

#endregion

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Fue_Reforzado : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // Returns a newly built list on each read, so the caller owns what it gets.
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        // The prompt uses ID 3 and is the default selection, keeping 0 (not
                        // retrofitted) and 1 (retrofitted) for real answers.
                        ID = 3,
                        Value = "Seleccione una opción",
                        DefaultSelected = true
                    },
                    new()
                    {
                        ID = 0,
                        Value = "No ha sido reforzada"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "Sí ha sido reforzada"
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
                        Value = "Has not been retrofitted"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "Has been retrofitted"
                    },
                };
            }
        }
    }
}
