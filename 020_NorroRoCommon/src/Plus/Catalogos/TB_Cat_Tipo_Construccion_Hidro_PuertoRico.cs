/*
 * Supplies a six-entry lookup of construction types as two lists of ItemCatalogo, returned by the
 * catalogo and catalogo_en overrides of CatalogoNorroRo. Each entry pairs an integer ID with a
 * code string in Value and a Spanish label in Description.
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
    public class TB_Cat_Tipo_Construccion_Hidro_PuertoRico : CatalogoNorroRo
    {
        /// <summary>
        /// The expression body allocates a new list and new items on every read, so a caller's
        /// edits never reach later reads. ID matches list position, and ID 0 is the prompt entry.
        /// Code suffixes don't follow the ID: ID 4 maps to HPR_Industria_03.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo =>
                new List<ItemCatalogo>()
                {
                    new ItemCatalogo { ID = 0, Value = "0", Description = "Seleccione una opción" },
                    new ItemCatalogo{ID = 1, Value = "HPR_Marcos_01", Description = "Marcos." },
                    new ItemCatalogo{ID = 2, Value = "HPR_Muros_02", Description = "Marcos y muros." },
                    new ItemCatalogo{ID = 3, Value = "HPR_Industria_01", Description = "Industrial con muros ligeros y cubierta ligera." },
                    new ItemCatalogo{ID = 4, Value = "HPR_Industria_03", Description = "Industrial con muros ligeros y cubierta pesada." },
                    new ItemCatalogo{ID = 5, Value = "HPR_Industria_04", Description = "Industrial con muros macizos y cubierta pesada." }
                };

        /// <summary>
        /// Holds the same IDs, Values and Descriptions as catalogo, entry for entry, so an edit to
        /// one list needs the same edit here.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en =>
                new List<ItemCatalogo>()
                {
                    new ItemCatalogo { ID = 0, Value = "0", Description = "Seleccione una opción" },
                    new ItemCatalogo{ID = 1, Value = "HPR_Marcos_01", Description = "Marcos." },
                    new ItemCatalogo{ID = 2, Value = "HPR_Muros_02", Description = "Marcos y muros." },
                    new ItemCatalogo{ID = 3, Value = "HPR_Industria_01", Description = "Industrial con muros ligeros y cubierta ligera." },
                    new ItemCatalogo{ID = 4, Value = "HPR_Industria_03", Description = "Industrial con muros ligeros y cubierta pesada." },
                    new ItemCatalogo{ID = 5, Value = "HPR_Industria_04", Description = "Industrial con muros macizos y cubierta pesada." }
                };
    }
}
