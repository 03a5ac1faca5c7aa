/*
 * Supplies a four-entry window exposure scale in Spanish and English as ItemCatalogo lists,
 * rebuilt on every read of either override.
 */
#nullable enable
using System.Collections.Generic;
using NorroRo.Locale;
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common.Plus.Catalogos
{
    /// <summary>
    /// Declaración de la clase
    /// </summary>
    public class TB_Cat_Tipo_Ventanas : CatalogoNorroRo
    {
        /// <summary>
        /// The scale starts at Baja and has no Nula level, so the same level has a lower ID here
        /// than in TB_Cat_Tipo_Domos: Baja is ID 1 here and ID 2 there. ID 0 is the prompt, and
        /// each numeral prefix equals its ID.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo =>
            new List<ItemCatalogo>()
            {
                 new ItemCatalogo { ID = 0, Value = "Seleccione una opción" },
                 new ItemCatalogo { ID = 1, Value = "1. Baja. Con protección anticiclónica" },
                 new ItemCatalogo { ID = 2, Value = "2. Media, Cristales gruesos o templados con espesor mayor a 10 mm" },
                 new ItemCatalogo { ID = 3, Value = "3. Alta, Cristales con espesor menor a 10 mm" }
            };

        /// <summary>
        /// Mirrors the IDs of catalogo one for one, with English text in Value.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en =>
                 new List<ItemCatalogo>()
                 {
                      new ItemCatalogo { ID = 0, Value = "Select an option" },
                      new ItemCatalogo { ID = 1, Value = "1. Low , windows which have anticyclonic curtains" },
                      new ItemCatalogo { ID = 2, Value = "2. Medium, windows which have thick glass, tempered glass when its thickness is greater than 10 mm" },
                      new ItemCatalogo { ID = 3, Value = "3. High, windows which have very thin glass when its thickness is less than 10 mm" }
                 };
    }
}
