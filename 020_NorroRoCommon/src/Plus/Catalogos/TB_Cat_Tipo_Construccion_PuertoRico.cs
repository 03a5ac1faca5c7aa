/*
 * Supplies a ten-entry lookup of construction types with SPR_ codes, exposed as two ItemCatalogo
 * lists through the catalogo and catalogo_en overrides of CatalogoNorroRo. Each entry joins an
 * integer ID, a code in Value and a Spanish label in Description. Every read of either property
 * builds a fresh list with fresh items.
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
    public class TB_Cat_Tipo_Construccion_PuertoRico : CatalogoNorroRo
    {
        /// <summary>
        /// IDs run 0 to 9 without gaps, so an ID equals its index. ID 0 is the prompt with Value
        /// "0". A code's numeric suffix is independent of its ID and skips numbers: SPR_Muros_04
        /// has ID 3 and SPR_Porticos_08 has ID 7. Mapping between IDs and codes therefore goes
        /// through this list, not arithmetic. Several Descriptions carry a story limit of two or
        /// four pisos.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo =>

                new List<ItemCatalogo>()
                {
                    new ItemCatalogo { ID = 0, Value = "0", Description = "Seleccione una opción" },
                    new ItemCatalogo{ ID = 1, Value = "SPR_Muros_01", Description = "Muros de carga de mampostería." },
                    new ItemCatalogo{ ID = 2, Value = "SPR_Muros_02", Description = "Mampostería confinada." },
                    new ItemCatalogo{ ID = 3, Value = "SPR_Muros_04", Description = "Muros de hormigón armado, limitado a 4 pisos." },
                    new ItemCatalogo{ ID = 4, Value = "SPR_Porticos_01", Description = "Portigos de hormigón armado no dúctiles, limitado a 2 pisos." },
                    new ItemCatalogo{ ID = 5, Value = "SPR_Porticos_02", Description = "Portigos espaciales sismo-resistentes, de hormigón armado con vigas descolgadas." },
                    new ItemCatalogo{ ID = 6, Value = "SPR_Porticos_03", Description = "Pórticos con columnas de hormigón armado y vigas de acero laminado en caliente." },
                    new ItemCatalogo{ ID = 7, Value = "SPR_Porticos_08", Description = "Pórticos espaciales sismo-resistentes de acero laminado en caliente o con elementos armados de placas." },
                    new ItemCatalogo{ ID = 8, Value = "SPR_Industriales_01", Description = "Estructuras de acero conformado en frio o aluminio, limitado a 2 pisos." },
                    new ItemCatalogo{ ID = 9, Value = "SPR_Madera_01", Description = "SPR_Madera_01." }
                };

        /// <summary>
        /// Matches catalogo item for item, with the same IDs, codes and Spanish text. Any added or
        /// changed entry has to be made in both lists to keep them aligned.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en =>
                new List<ItemCatalogo>()
                {
                    new ItemCatalogo { ID = 0, Value = "0", Description = "Seleccione una opción" },
                    new ItemCatalogo{ ID = 1, Value = "SPR_Muros_01", Description = "Muros de carga de mampostería." },
                    new ItemCatalogo{ ID = 2, Value = "SPR_Muros_02", Description = "Mampostería confinada." },
                    new ItemCatalogo{ ID = 3, Value = "SPR_Muros_04", Description = "Muros de hormigón armado, limitado a 4 pisos." },
                    new ItemCatalogo{ ID = 4, Value = "SPR_Porticos_01", Description = "Portigos de hormigón armado no dúctiles, limitado a 2 pisos." },
                    new ItemCatalogo{ ID = 5, Value = "SPR_Porticos_02", Description = "Portigos espaciales sismo-resistentes, de hormigón armado con vigas descolgadas." },
                    new ItemCatalogo{ ID = 6, Value = "SPR_Porticos_03", Description = "Pórticos con columnas de hormigón armado y vigas de acero laminado en caliente." },
                    new ItemCatalogo{ ID = 7, Value = "SPR_Porticos_08", Description = "Pórticos espaciales sismo-resistentes de acero laminado en caliente o con elementos armados de placas." },
                    new ItemCatalogo{ ID = 8, Value = "SPR_Industriales_01", Description = "Estructuras de acero conformado en frio o aluminio, limitado a 2 pisos." },
                    new ItemCatalogo{ ID = 9, Value = "SPR_Madera_01", Description = "SPR_Madera_01." }
                };
    }
}
