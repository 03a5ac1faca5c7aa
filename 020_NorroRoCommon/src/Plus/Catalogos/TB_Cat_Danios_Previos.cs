/*
 * Defines the Spanish and English answers for whether the building has previous damage: a default
 * prompt and a 0/1 pair, as ItemCatalogo entries for the CatalogoNorroRo contract. Both lists
 * share IDs and order, so only the shown text changes with language.
 */
#region

using System.Collections.Generic;

#endregion

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Danios_Previos : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // A fresh list is returned on every read; edits a caller makes to it never reach
                // later reads.
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        // The prompt sits at ID 3 and is the default pick, leaving 0 (no previous
                        // damage) and 1 (previous damage) as the answers.
                        ID = 3,
                        Value = "Seleccione una opción",
                        DefaultSelected = true
                    },
                    new()
                    {
                        ID = 0,
                        Value = "Inmueble sin daños previos"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "Inmueble con daños previos"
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
                        Value = "Building without previous damage"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "Building with previous damage"
                    },
                };
            }
        }
    }
}
