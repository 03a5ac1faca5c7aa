/*
 * Supplies the construction-type catalogue whose Value codes carry the SGua_ prefix, exposed
 * through the catalogo and catalogo_en overrides of CatalogoNorroRo. Each list holds 24
 * ItemCatalogo entries with IDs 0 to 23, without gaps. Both lists start with a prompt entry whose
 * Value is "0". The other entries describe wall, frame, timber, precast, industrial and flat-slab
 * systems.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    /// <summary>
    /// Declared internal, unlike the other construction-type catalogues in this namespace, which
    /// are public. Only code inside its own assembly can name this type directly; code outside can
    /// reach this data only through members that return it as some other type. It carries no
    /// fields, and both properties build their data on each read.
    /// </summary>
    internal class TB_Cat_Tipo_Construccion_Guatemala : CatalogoNorroRo
    {
        /// <summary>
        /// A fresh List is created on every read, so a caller can modify the returned collection
        /// without affecting later reads. Entries are grouped by material and do not follow the
        /// alphabetical order of their Values. The groups are adobe 1, frames 2–5, timber 6–8,
        /// walls 9–14, precast 15, Ripio and Taquezal walls 16–17, industrial 18–21 and flat slabs
        /// 22–23. The industrial block uses ID = 18 + 2 × (0 light, 1 heavy cover) + (0 not
        /// stiffened, 1 stiffened), so heavy stiffened is 18 + 2 + 1 = 21. Unlike the Mexican and
        /// Colombian lists, it has no span size.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo => new List<ItemCatalogo>()
        {
            new ItemCatalogo() { ID = 0, Value = "0", Description = "Seleccione una opción" },
            new ItemCatalogo() { ID = 1, Value = "SGua_Adobe_01", Description = "Muros de adobe" },
            new ItemCatalogo() { ID = 2, Value = "SGua_Marcos_01", Description = "Marco de concreto" },
            new ItemCatalogo() { ID = 3, Value = "SGua_Marcos_02", Description = "Marcos de concreto con muros" },
            new ItemCatalogo() { ID = 4, Value = "SGua_Marcos_03", Description = "Marcos de acero" },
            new ItemCatalogo() { ID = 5, Value = "SGua_Marcos_04", Description = "Marcos de acero arriostrados" },
            new ItemCatalogo() { ID = 6, Value = "SGua_Madera_01", Description = "Madera con diseño estructural" },
            new ItemCatalogo() { ID = 7, Value = "SGua_Madera_02", Description = "Madera con cubierta ligera" },
            new ItemCatalogo() { ID = 8, Value = "SGua_Madera_03", Description = "Madera con cubierta pesada" },
            new ItemCatalogo() { ID = 9, Value = "SGua_Muros_01", Description = "Muros de mampostería confinada con cubierta pesada" },
            new ItemCatalogo() { ID = 10, Value = "SGua_Muros_02", Description = "Muros de mampostería reforzada con cubierta pesada" },
            new ItemCatalogo() { ID = 11, Value = "SGua_Muros_03", Description = "Muros de mampostería confinada o reforzada con cubierta ligera" },
            new ItemCatalogo() { ID = 12, Value = "SGua_Muros_04", Description = "Muros de mampostería no confinada ni reforzada con cubierta pesada" },
            new ItemCatalogo() { ID = 13, Value = "SGua_Muros_05", Description = "Muros de mampostería no confinada ni reforzada con cubierta ligera" },
            new ItemCatalogo() { ID = 14, Value = "SGua_Muros_06", Description = "Muros de concreto reforzado" },
            new ItemCatalogo() { ID = 15, Value = "SGua_Prefabricada_01", Description = "Estructura prefabricada de concreto" },
            new ItemCatalogo() { ID = 16, Value = "SGua_Ripio_01", Description = "Muros de ripio" },
            new ItemCatalogo() { ID = 17, Value = "SGua_Taquezal_01", Description = "Muros de Taquezal" },
            new ItemCatalogo() { ID = 18, Value = "SGua_Industrial_01", Description = "Industrial con cubierta ligera no rigidizada" },
            new ItemCatalogo() { ID = 19, Value = "SGua_Industrial_02", Description = "Industrial con cubierta ligera rigidizada" },
            new ItemCatalogo() { ID = 20, Value = "SGua_Industrial_03", Description = "Industrial con cubierta pesada no rigidizada" },
            new ItemCatalogo() { ID = 21, Value = "SGua_Industrial_04", Description = "Industrial con cubierta pesada rigidizada" },
            new ItemCatalogo() { ID = 22, Value = "SGua_LosaPlana_01", Description = "Columnas y losas planas de concreto" },
            new ItemCatalogo() { ID = 23, Value = "SGua_LosaPlana_02", Description = "Columnas y losas planas de concreto con muros" }
        };
        /// <summary>
        /// Returns a new list on each read that holds, entry for entry, the same IDs, Values and
        /// Descriptions as catalogo, including the prompt at ID 0. Code that looks up an item by ID
        /// or Value gets the same result from either property. Any change to one list's entries has
        /// to be made to the other as well to keep them paired.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en => new List<ItemCatalogo>()
        {
            new ItemCatalogo() { ID = 0, Value = "0", Description = "Seleccione una opción" },
            new ItemCatalogo() { ID = 1, Value = "SGua_Adobe_01", Description = "Muros de adobe" },
            new ItemCatalogo() { ID = 2, Value = "SGua_Marcos_01", Description = "Marco de concreto" },
            new ItemCatalogo() { ID = 3, Value = "SGua_Marcos_02", Description = "Marcos de concreto con muros" },
            new ItemCatalogo() { ID = 4, Value = "SGua_Marcos_03", Description = "Marcos de acero" },
            new ItemCatalogo() { ID = 5, Value = "SGua_Marcos_04", Description = "Marcos de acero arriostrados" },
            new ItemCatalogo() { ID = 6, Value = "SGua_Madera_01", Description = "Madera con diseño estructural" },
            new ItemCatalogo() { ID = 7, Value = "SGua_Madera_02", Description = "Madera con cubierta ligera" },
            new ItemCatalogo() { ID = 8, Value = "SGua_Madera_03", Description = "Madera con cubierta pesada" },
            new ItemCatalogo() { ID = 9, Value = "SGua_Muros_01", Description = "Muros de mampostería confinada con cubierta pesada" },
            new ItemCatalogo() { ID = 10, Value = "SGua_Muros_02", Description = "Muros de mampostería reforzada con cubierta pesada" },
            new ItemCatalogo() { ID = 11, Value = "SGua_Muros_03", Description = "Muros de mampostería confinada o reforzada con cubierta ligera" },
            new ItemCatalogo() { ID = 12, Value = "SGua_Muros_04", Description = "Muros de mampostería no confinada ni reforzada con cubierta pesada" },
            new ItemCatalogo() { ID = 13, Value = "SGua_Muros_05", Description = "Muros de mampostería no confinada ni reforzada con cubierta ligera" },
            new ItemCatalogo() { ID = 14, Value = "SGua_Muros_06", Description = "Muros de concreto reforzado" },
            new ItemCatalogo() { ID = 15, Value = "SGua_Prefabricada_01", Description = "Estructura prefabricada de concreto" },
            new ItemCatalogo() { ID = 16, Value = "SGua_Ripio_01", Description = "Muros de ripio" },
            new ItemCatalogo() { ID = 17, Value = "SGua_Taquezal_01", Description = "Muros de Taquezal" },
            new ItemCatalogo() { ID = 18, Value = "SGua_Industrial_01", Description = "Industrial con cubierta ligera no rigidizada" },
            new ItemCatalogo() { ID = 19, Value = "SGua_Industrial_02", Description = "Industrial con cubierta ligera rigidizada" },
            new ItemCatalogo() { ID = 20, Value = "SGua_Industrial_03", Description = "Industrial con cubierta pesada no rigidizada" },
            new ItemCatalogo() { ID = 21, Value = "SGua_Industrial_04", Description = "Industrial con cubierta pesada rigidizada" },
            new ItemCatalogo() { ID = 22, Value = "SGua_LosaPlana_01", Description = "Columnas y losas planas de concreto" },
            new ItemCatalogo() { ID = 23, Value = "SGua_LosaPlana_02", Description = "Columnas y losas planas de concreto con muros" }
        };
    }
}
