/*
 * Supplies a fixed catalogue of construction types as two parallel lists, Spanish in catalogo and
 * English in catalogo_en, both overriding members of CatalogoNorroRo. Each entry is an
 * ItemCatalogo with an integer ID, a string Value code and a display Description. The two lists
 * pair up line for line by ID and Value, and only the Description is translated. Entry 0, with
 * Value "0", is a selection prompt rather than a real type, and IDs run without gaps from 0 to 24.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    /// <summary>
    /// Holds no state of its own; its content is the two overridden properties, each holding 25
    /// items. Value codes are not numbered in ID order. Marcos_01 to _03 sit at IDs 2 to 4, while
    /// Marcos_04 to _06 sit at IDs 9 to 11, after the LosaPlana group. So the suffix number of a
    /// Value cannot be used to work out its ID.
    /// </summary>
    public class TB_Cat_Tipo_Construccion : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo => new List<ItemCatalogo>()
        {
            new ItemCatalogo() { ID = 0, Value = "0", Description = "Seleccione una opción" },
            new ItemCatalogo() { ID = 1, Value = "SMex_Muros_01", Description = "Muros de carga de mampostería." },
            new ItemCatalogo() { ID = 2, Value = "SMex_Marcos_01", Description = "Marco de concreto." },
            new ItemCatalogo() { ID = 3, Value = "SMex_Marcos_02", Description = "Marcos y muros de concreto." },
            new ItemCatalogo() { ID = 4, Value = "SMex_Marcos_03", Description = "Marco de concreto contraventeado." },
            new ItemCatalogo() { ID = 5, Value = "SMex_LosaPlana_01", Description = "Columnas y losas planas de concreto." },
            new ItemCatalogo() { ID = 6, Value = "SMex_LosaPlana_02", Description = "Columnas y losas planas de concreto con muros." },
            new ItemCatalogo() { ID = 7, Value = "SMex_LosaPlana_03", Description = "Columnas y losas planas de concreto con contraventeo." },
            new ItemCatalogo() { ID = 8, Value = "SMex_LosaPlana_04", Description = "Muros y losas planas de concreto." },
            new ItemCatalogo() { ID = 9, Value = "SMex_Marcos_04", Description = "Marcos de acero." },
            new ItemCatalogo() { ID = 10, Value = "SMex_Marcos_05", Description = "Marcos de acero contraventeado." },
            new ItemCatalogo() { ID = 11, Value = "SMex_Marcos_06", Description = "Marcos de acero con muros de concreto." },
            new ItemCatalogo() { ID = 12, Value = "SMex_Prefabricada_01", Description = "Estructura prefabricada de concreto." },
            new ItemCatalogo() { ID = 13, Value = "SMex_Industrial_01", Description = "Industrial con cubierta ligera con claros pequeños no rigidizada." },
            new ItemCatalogo() { ID = 14, Value = "SMex_Industrial_02", Description = "Industrial con cubierta ligera con claros pequeños rigidizada." },
            new ItemCatalogo() { ID = 15, Value = "SMex_Industrial_03", Description = "Industrial con cubierta ligera con claros medianos no rigidizada." },
            new ItemCatalogo() { ID = 16, Value = "SMex_Industrial_04", Description = "Industrial con cubierta ligera con claros medianos rigidizada." },
            new ItemCatalogo() { ID = 17, Value = "SMex_Industrial_05", Description = "Industrial con cubierta ligera con claros grandes no rigidizada." },
            new ItemCatalogo() { ID = 18, Value = "SMex_Industrial_06", Description = "Industrial con cubierta ligera con claros grandes\u00A0 rigidizada." },
            new ItemCatalogo() { ID = 19, Value = "SMex_Industrial_07", Description = "Industrial con cubierta pesada con claros pequeños no rigidizada." },
            new ItemCatalogo() { ID = 20, Value = "SMex_Industrial_08", Description = "Industrial con cubierta pesada con claros pequeños rigidizada." },
            new ItemCatalogo() { ID = 21, Value = "SMex_Industrial_09", Description = "Industrial con cubierta pesada con claros medianos no rigidizada." },
            new ItemCatalogo() { ID = 22, Value = "SMex_Industrial_10", Description = "Industrial con cubierta pesada con claros medianos\u00A0 rigidizada." },
            new ItemCatalogo() { ID = 23, Value = "SMex_Industrial_11", Description = "Industrial con cubierta pesada con claros grandes no rigidizada." },
            new ItemCatalogo() { ID = 24, Value = "SMex_Industrial_12", Description = "Industrial con cubierta pesada con claros grandes rigidizada." },
        };

        /// <summary>
        /// English counterpart of catalogo, also rebuilt on each read. It repeats the same ID and
        /// Value on each line, in the same order, so an item picked from one list can be found in
        /// the other by either key. Value "0" at ID 0 marks the prompt entry in both languages, so
        /// a stored "0" means no real construction type was picked.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en => new List<ItemCatalogo>()
        {
            new ItemCatalogo() { ID = 0, Value = "0", Description = "Select an option" },
            new ItemCatalogo() { ID = 1, Value = "SMex_Muros_01", Description = "Masonry load walls." },
            new ItemCatalogo() { ID = 2, Value = "SMex_Marcos_01", Description = "Concrete frame." },
            new ItemCatalogo() { ID = 3, Value = "SMex_Marcos_02", Description = "Frames and walls of concrete." },
            new ItemCatalogo() { ID = 4, Value = "SMex_Marcos_03", Description = "Concrete frame against vented." },
            new ItemCatalogo() { ID = 5, Value = "SMex_LosaPlana_01", Description = "Columns and flat slabs of concrete." },
            new ItemCatalogo() { ID = 6, Value = "SMex_LosaPlana_02", Description = "Columns and flat slabs of concrete with walls." },
            new ItemCatalogo() { ID = 7, Value = "SMex_LosaPlana_03", Description = "Columns and flat slabs of concrete with against venting." },
            new ItemCatalogo() { ID = 8, Value = "SMex_LosaPlana_04", Description = "Concrete walls and slabs of concrete." },
            new ItemCatalogo() { ID = 9, Value = "SMex_Marcos_04", Description = "Steel frames." },
            new ItemCatalogo() { ID = 10, Value = "SMex_Marcos_05", Description = "Steel frames against vented." },
            new ItemCatalogo() { ID = 11, Value = "SMex_Marcos_06", Description = "Steel frames with concrete walls." },
            new ItemCatalogo() { ID = 12, Value = "SMex_Prefabricada_01", Description = "Prefabricated concrete structure." },
            new ItemCatalogo() { ID = 13, Value = "SMex_Industrial_01", Description = "Industrial with light cover with small clearings not stiffened." },
            new ItemCatalogo() { ID = 14, Value = "SMex_Industrial_02", Description = "Industrial with light cover with stiffened small clearings." },
            new ItemCatalogo() { ID = 15, Value = "SMex_Industrial_03", Description = "Industrial with light cover with medium clearings not stiffened." },
            new ItemCatalogo() { ID = 16, Value = "SMex_Industrial_04", Description = "Industrial with light cover with stiffened medium gaps." },
            new ItemCatalogo() { ID = 17, Value = "SMex_Industrial_05", Description = "Industrial with light cover with large clearings not stiffened." },
            new ItemCatalogo() { ID = 18, Value = "SMex_Industrial_06", Description = "Industrial with light cover with large stiffened clearings." },
            new ItemCatalogo() { ID = 19, Value = "SMex_Industrial_07", Description = "Industrial with heavy cover with small clearings not stiffened." },
            new ItemCatalogo() { ID = 20, Value = "SMex_Industrial_08", Description = "Industrial with heavy cover with stiffened small clearings." },
            new ItemCatalogo() { ID = 21, Value = "SMex_Industrial_09", Description = "Industrial with heavy cover with medium clearings not stiffened." },
            new ItemCatalogo() { ID = 22, Value = "SMex_Industrial_10", Description = "Industrial with heavy cover with stiffened medium gaps." },
            new ItemCatalogo() { ID = 23, Value = "SMex_Industrial_11", Description = "Industrial with heavy cover with large clearings not stiffened." },
            new ItemCatalogo() { ID = 24, Value = "SMex_Industrial_12", Description = "Industrial with heavy cover with big stiffened clearings." }
        };
    }
}
