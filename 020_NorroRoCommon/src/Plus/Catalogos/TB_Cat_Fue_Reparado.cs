/*
 * Gives the Spanish and English answers for whether previous damage was repaired, as a default
 * prompt plus a 0/1 pair. The two lists agree on IDs and order, so the stored ID is
 * language-independent.
 */
#region

using System.Collections.Generic;

#endregion

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Fue_Reparado : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // A fresh list per read; caller edits stay local to that copy.
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        // ID 3 is the default prompt, so it cannot be confused with 0 (not
                        // repaired) or 1 (repaired).
                        ID = 3,
                        Value = "Seleccione una opción",
                        DefaultSelected = true
                    },
                    new()
                    {
                        ID = 0,
                        Value = "No fueron reparados"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "Sí fueron reparados"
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
                        Value = "Any previous damage was not repaired"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "Any previous damage was repaired"
                    },
                };
            }
        }
    }
}
