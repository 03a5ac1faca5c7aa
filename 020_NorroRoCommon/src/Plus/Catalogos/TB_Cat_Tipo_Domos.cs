/*
 * Supplies a five-entry skylight exposure scale in Spanish and English as ItemCatalogo lists. Each
 * override rebuilds its list on every read, so callers never share items.
 */
#nullable enable
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using NorroRo.Locale;

namespace NorroRo.Common.Plus.Catalogos
{
    /// <summary>
    /// Declaración de la clase
    /// </summary>
    public class TB_Cat_Tipo_Domos : CatalogoNorroRo
    {
        /// <summary>
        /// IDs climb with the level named in the text: 1 Nula, 2 Baja, 3 Media, 4 Alta, with ID 0
        /// as the prompt. Only ID and Value are set, and each numeral prefix equals its ID.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo =>
            new List<ItemCatalogo>()
            {
                 new ItemCatalogo { ID = 0, Value = "Seleccione una opción" },
                 new ItemCatalogo { ID = 1, Value = "1. Nula, Sin domos" },
                 new ItemCatalogo { ID = 2, Value = "2. Baja, Domo con protección anticiclónica" },
                 new ItemCatalogo { ID = 3, Value = "3. Media, Domo de cristal grueso o templados con espesores mayor a 10 mm" },
                 new ItemCatalogo { ID = 4, Value = "4. Alta, Domos de acrílico o de cristal con espesores menores a 10 mm" }
            };

        /// <summary>
        /// Keeps the IDs of catalogo in the same order, with English text in Value. Entries pair
        /// across languages by ID.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en =>
                new List<ItemCatalogo>()
                {
                    new ItemCatalogo { ID = 0, Value = "Select an option" },
                    new ItemCatalogo { ID = 1, Value = "1. Null, the asset has no domes" },
                    new ItemCatalogo { ID = 2, Value = "2. Low, domes have anticyclonic curtains" },
                    new ItemCatalogo { ID = 3, Value = "3. Medium, domes have thick glass, tempered glass when its thickness is greater than 10mm" },
                    new ItemCatalogo { ID = 4, Value = "4. High, domes have either thin or acrylic glass when its thickness is less than 10 mm" }
                };
    }
}
