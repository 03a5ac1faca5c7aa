/*
 * Supplies sixteen ways of setting first-risk limits, as a Spanish list (catalogo) and an English
 * list (catalogo_en) overriding CatalogoNorroRo members. Each entry's Value is a four-character
 * string of 0s and 1s, and its Description names which coverages share a combined limit. Both
 * properties build a new list on every read. Unlike the other catalogs here, neither list begins
 * with an ID 0 prompt entry.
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
    public class TB_Cat_Tipo_Primer_Riesgo : CatalogoNorroRo
    {
        /// <summary>
        /// Each Value is ID minus 1 written as four binary digits, kept as a string so the leading
        /// zeros stay part of it. Read left to right, the digits flag inmueble, contenidos,
        /// pérdidas consecuenciales and convenio, and the Description lists the flagged ones. For
        /// example, ID 12 gives 11, written 1011: inmueble, pérdidas consecuenciales and convenio
        /// share one limit while contenidos does not. 0000 (ID 1) means independent limits, and
        /// 1111 (ID 16) combines all four. IDs start at 1, so each ID is its list index plus one.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo =>
                 new List<ItemCatalogo>()
                 {
                     new ItemCatalogo { ID = 1,Value = "0000", Description = "Límites independientes" },
                     new ItemCatalogo { ID = 2,Value = "0001", Description = "Límite en convenio" },
                     new ItemCatalogo { ID = 3,Value = "0010", Description = "Límite en pérdidas consecuenciales" },
                     new ItemCatalogo { ID = 4,Value = "0011", Description = "Límite combinado en pérdidas consecuenciales y convenio" },
                     new ItemCatalogo { ID = 5,Value = "0100", Description = "Límite en contenidos solamente" },
                     new ItemCatalogo { ID = 6,Value = "0101", Description = "Límite combinado en contenidos y convenio" },
                     new ItemCatalogo { ID = 7,Value = "0110", Description = "Límite combinado en contenidos y pérdidas consecuenciales" },
                     new ItemCatalogo { ID = 8,Value = "0111", Description = "Límite combinado en contenidos, pérdidas consecuenciales y convenio" },
                     new ItemCatalogo { ID = 9,Value = "1000", Description = "Límite en inmuebles" },
                     new ItemCatalogo { ID = 10,Value = "1001", Description = "Límite combinado en Inmueble y convenio" },
                     new ItemCatalogo { ID = 11,Value = "1010", Description = "Límite combinado en Inmueble y pérdidas consecuenciales" },
                     new ItemCatalogo { ID = 12,Value = "1011", Description = "Límite combinado en Inmueble, pérdidas consecuenciales y convenio" },
                     new ItemCatalogo { ID = 13,Value = "1100", Description = "Límite combinado en Inmueble y contenidos" },
                     new ItemCatalogo { ID = 14,Value = "1101", Description = "Límite combinado en Inmueble, contenidos y convenio" },
                     new ItemCatalogo { ID = 15,Value = "1110", Description = "Límite combinado en Inmueble, contenidos y pérdidas consecuenciales" },
                     new ItemCatalogo { ID = 16,Value = "1111", Description = "Límite combinado en Inmueble, contenidos, pérdidas consecuenciales y convenio." }
                };

        /// <summary>
        /// Uses the same IDs and Values as catalogo, so a stored Value or ID resolves to the same
        /// combination in either language. Here the convenio flag is worded as assets under express
        /// agreement, and the all-ones entry reads combined limit for all coverages.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en =>
                 new List<ItemCatalogo>()
                 {
                     new ItemCatalogo { ID = 1,Value = "0000", Description = "Independent limits for each coverage" },
                     new ItemCatalogo { ID = 2,Value = "0001", Description = "Limit in assets under express agreement" },
                     new ItemCatalogo { ID = 3,Value = "0010", Description = "Consequential losses limit" },
                     new ItemCatalogo { ID = 4,Value = "0011", Description = "Combined limit in consequential losses and assets under express agreement" },
                     new ItemCatalogo { ID = 5,Value = "0100", Description = "Contents limit" },
                     new ItemCatalogo { ID = 6,Value = "0101", Description = "Combined limit in contents and assets under express agreement" },
                     new ItemCatalogo { ID = 7,Value = "0110", Description = "Combined limit in contents and consequential losses" },
                     new ItemCatalogo { ID = 8,Value = "0111", Description = "Combined limit in contents, consequential losses and assets under express agreement" },
                     new ItemCatalogo { ID = 9,Value = "1000", Description = "Building limit" },
                     new ItemCatalogo { ID = 10,Value = "1001", Description = "Combined limit in building and assets under express agreement" },
                     new ItemCatalogo { ID = 11,Value = "1010", Description = "Combined limit in building and consequential losses" },
                     new ItemCatalogo { ID = 12,Value = "1011", Description = "Combined limit in building, consequential losses and assets under express agreement" },
                     new ItemCatalogo { ID = 13,Value = "1100", Description = "Combined limit in building and contents" },
                     new ItemCatalogo { ID = 14,Value = "1101", Description = "Combined limit in building, contents and assets under express agreement" },
                     new ItemCatalogo { ID = 15,Value = "1110", Description = "Combined limit in building, contents and consequential losses" },
                     new ItemCatalogo { ID = 16,Value = "1111", Description = "Combined limit for all coverages" }

                 };
    }
}
