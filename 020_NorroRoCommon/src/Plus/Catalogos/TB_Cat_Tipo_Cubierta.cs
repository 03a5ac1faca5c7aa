/*
 * Supplies a five-entry roof-covering choice list in Spanish (catalogo) and English (catalogo_en).
 * Both are overrides from CatalogoNorroRo that build a new list on every read.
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
    public class TB_Cat_Tipo_Cubierta : CatalogoNorroRo
    {
        /// <summary>
        /// Unlike the construction-type catalogs, only ID and Value are set, and Value holds the
        /// display text itself. Each label's leading numeral equals its ID, and ID 0 is the
        /// unnumbered prompt.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo =>
                new List<ItemCatalogo>()
            {
                 new ItemCatalogo { ID = 0, Value = "Seleccione una opción" },
                 new ItemCatalogo { ID = 1, Value = "1. Cubierta pesada" },
                 new ItemCatalogo { ID = 2, Value = "2. Cubierta ligera sin diseño estructural o artesanal" },
                 new ItemCatalogo { ID = 3, Value = "3. Cubierta ligera con diseño genérico" },
                 new ItemCatalogo { ID = 4, Value = "4. Cubierta ligera con diseño específico" }
            };

        /// <summary>
        /// Translates catalogo position by position under the same IDs. Entries pair across
        /// languages by ID, since the Value text differs.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en =>
                new List<ItemCatalogo>()
                {
                     new ItemCatalogo { ID = 0, Value = "Select an option" },
                     new ItemCatalogo { ID = 1, Value = "1. Heavy Cover" },
                     new ItemCatalogo { ID = 2, Value = "2. Light Cover with no structural or craft design" },
                     new ItemCatalogo { ID = 3, Value = "3. Light Cover with generic design" },
                     new ItemCatalogo { ID = 4, Value = "4. Light Cover with specific design" }
                };
    }
}
