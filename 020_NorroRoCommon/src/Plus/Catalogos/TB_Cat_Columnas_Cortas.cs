/*
 * Defines the Spanish and English choices for whether the asset has short columns, as three
 * ItemCatalogo entries: a default prompt plus a 0/1 answer pair. The two lists match ID for ID, so
 * only the displayed text depends on language.
 */
#region

using System.Collections.Generic;

#endregion

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Columnas_Cortas : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // Each read returns a new list, so changes a caller makes to one result never show
                // up in the next.
                return new List<ItemCatalogo>()
                {
                    new ItemCatalogo
                    {
                        // ID 3 marks the prompt and is the default selection; it stays clear of 0
                        // (no short columns) and 1 (short columns), the IDs that carry meaning.
                        ID = 3,
                        Value = "Seleccione una opción",
                        DefaultSelected = true
                    },
                    new ItemCatalogo
                    {
                        ID = 0,
                        Value = "No tiene columnas cortas"
                    },
                    new ItemCatalogo
                    {
                        ID = 1,
                        Value = "Tiene columnas cortas"
                    },
                };
            }
        }
        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                return new List<ItemCatalogo>()
                {
                    new ItemCatalogo
                    {
                        ID = 3,
                        Value = "Select an option",
                        DefaultSelected = true
                    },
                    new ItemCatalogo
                    {
                        ID = 0,
                        Value = "There are no short columns in the asset"
                    },
                    new ItemCatalogo
                    {
                        ID = 1,
                        Value = "There are short columns in the asset"
                    },
                };
            }
        }
    }
}
