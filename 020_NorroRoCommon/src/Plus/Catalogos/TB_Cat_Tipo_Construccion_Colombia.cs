/*
 * Supplies the construction-type catalogue whose Value codes carry the SCol_ prefix, as a Spanish
 * list in catalogo and an English list in catalogo_en, both overriding members of CatalogoNorroRo.
 * The two lists match line for line on ID and Value, and only the Description is translated. Each
 * list starts with a prompt entry at ID 0 with Value "0". IDs run without gaps from 0 to 29,
 * giving 30 entries per list.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    /// <summary>
    /// Public and stateless: the data lives entirely in the two property bodies. Its IDs overlap
    /// those of the other construction-type catalogues but stand for different items. Here ID 2 is
    /// "SCol_Muros_02", while in TB_Cat_Tipo_Construccion ID 2 is "SMex_Marcos_01". An ID therefore
    /// only has meaning together with the catalogue it came from. The Value string is the key that
    /// stays distinct across catalogues.
    /// </summary>
    public class TB_Cat_Tipo_Construccion_Colombia : CatalogoNorroRo
    {
        /// <summary>
        /// Builds a new List on every read because the property is expression-bodied, so callers
        /// get their own copy and edits to it do not persist. Groups appear in ID order: masonry,
        /// adobe and Bahareque 1–5, portal frames 6–12, flat slabs 13–16, precast 17, industrial
        /// 18–29. The industrial block follows ID = 18 + 6 × (0 light, 1 heavy cover) + 2 × (0
        /// small, 1 medium, 2 large spans) + (0 not braced, 1 braced). For example, light cover,
        /// large spans, braced gives 18 + 0 + 4 + 1 = 23.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo => new List<ItemCatalogo>()
        {
            new ItemCatalogo() { ID = 0, Value = "0", Description = "Seleccione una opción" },
            new ItemCatalogo() { ID = 1, Value = "SCol_Muros_01", Description = "Muros de mampostería reforzada." },
            new ItemCatalogo() { ID = 2, Value = "SCol_Muros_02", Description = "Muros de carga de mampostería confinada." },
            new ItemCatalogo() { ID = 3, Value = "SCol_MamposteriaSimple", Description = "Muros de mampostería simple." },
            new ItemCatalogo() { ID = 4, Value = "SCol_Adobe", Description = "Muros de adobe." },
            new ItemCatalogo() { ID = 5, Value = "SCol_Bahareque", Description = "Bahareque." },
            new ItemCatalogo() { ID = 6, Value = "SCol_Marcos_01", Description = "Pórticos de concreto." },
            new ItemCatalogo() { ID = 7, Value = "SCol_Marcos_02", Description = "Pórticos y muros de concreto." },
            new ItemCatalogo() { ID = 8, Value = "SCol_Marcos_03", Description = "Pórticos de concreto arriostrados." },
            new ItemCatalogo() { ID = 9, Value = "SCol_Marcos_04", Description = "Pórticos de acero." },
            new ItemCatalogo() { ID = 10, Value = "SCol_Marcos_05", Description = "Pórticos de acero arriostrados." },
            new ItemCatalogo() { ID = 11, Value = "SCol_Marcos_06", Description = "Pórticos de acero con muros de concreto." },
            new ItemCatalogo() { ID = 12, Value = "SCol_Marcos_07", Description = "Pórticos de concreto reforzado y muros de mampostería." },
            new ItemCatalogo() { ID = 13, Value = "SCol_LosaPlana_01", Description = "Columnas y losas planas de concreto." },
            new ItemCatalogo() { ID = 14, Value = "SCol_LosaPlana_02", Description = "Columnas y losas planas de concreto con muros." },
            new ItemCatalogo() { ID = 15, Value = "SCol_LosaPlana_03", Description = "Columnas y losas planas de concreto arriostrados." },
            new ItemCatalogo() { ID = 16, Value = "SCol_LosaPlana_04", Description = "Muros y losas planas de concreto." },
            new ItemCatalogo() { ID = 17, Value = "SCol_Prefabricada_01", Description = "Estructura prefabricada de concreto." },
            new ItemCatalogo() { ID = 18, Value = "SCol_Industrial_01", Description = "Industrial con cubierta ligera con claros pequeños no arriostrada." },
            new ItemCatalogo() { ID = 19, Value = "SCol_Industrial_02", Description = "Industrial con cubierta ligera con claros pequeños arriostrada." },
            new ItemCatalogo() { ID = 20, Value = "SCol_Industrial_03", Description = "Industrial con cubierta ligera con claros medianos no arriostrada." },
            new ItemCatalogo() { ID = 21, Value = "SCol_Industrial_04", Description = "Industrial con cubierta ligera con claros medianos arriostrada." },
            new ItemCatalogo() { ID = 22, Value = "SCol_Industrial_05", Description = "Industrial con cubierta ligera con claros grandes no arriostrada." },
            new ItemCatalogo() { ID = 23, Value = "SCol_Industrial_06", Description = "Industrial con cubierta ligera con claros grandes arriostrada." },
            new ItemCatalogo() { ID = 24, Value = "SCol_Industrial_07", Description = "Industrial con cubierta pesada con claros pequeños no arriostrada." },
            new ItemCatalogo() { ID = 25, Value = "SCol_Industrial_08", Description = "Industrial con cubierta pesada con claros pequeños arriostrada." },
            new ItemCatalogo() { ID = 26, Value = "SCol_Industrial_09", Description = "Industrial con cubierta pesada con claros medianos no arriostrada." },
            new ItemCatalogo() { ID = 27, Value = "SCol_Industrial_10", Description = "Industrial con cubierta pesada con claros medianos arriostrada." },
            new ItemCatalogo() { ID = 28, Value = "SCol_Industrial_11", Description = "Industrial con cubierta pesada con claros grandes no arriostrada." },
            new ItemCatalogo() { ID = 29, Value = "SCol_Industrial_12", Description = "Industrial con cubierta pesada con claros grandes arriostrada." },
        };

        /// <summary>
        /// English counterpart, also rebuilt on each read, keeping each ID and Value of catalogo in
        /// the same position. For the industrial entries, the English Descriptions put bracing
        /// first and then cover and spans, but they map to the same IDs. So ID 18 means light
        /// cover, small spans, not braced in both languages. Bahareque appears untranslated in both
        /// lists, so it reads the same whichever property a screen binds to.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en => new List<ItemCatalogo>()
        {
            new ItemCatalogo() { ID = 0, Value = "0", Description = "Select an option" },
            new ItemCatalogo() { ID = 1, Value = "SCol_Muros_01", Description = "Reinforced masonry walls." },
            new ItemCatalogo() { ID = 2, Value = "SCol_Muros_02", Description = "Confined masonry structural walls." },
            new ItemCatalogo() { ID = 3, Value = "SCol_MamposteriaSimple", Description = "Simple masonry walls." },
            new ItemCatalogo() { ID = 4, Value = "SCol_Adobe", Description = "Adobe walls." },
            new ItemCatalogo() { ID = 5, Value = "SCol_Bahareque", Description = "Bahareque." },
            new ItemCatalogo() { ID = 6, Value = "SCol_Marcos_01", Description = "Concrete portal frames." },
            new ItemCatalogo() { ID = 7, Value = "SCol_Marcos_02", Description = "Concrete portal frames and walls." },
            new ItemCatalogo() { ID = 8, Value = "SCol_Marcos_03", Description = "Braced concrete portal frames." },
            new ItemCatalogo() { ID = 9, Value = "SCol_Marcos_04", Description = "Steel portal frames." },
            new ItemCatalogo() { ID = 10, Value = "SCol_Marcos_05", Description = "Braced steel portal frames." },
            new ItemCatalogo() { ID = 11, Value = "SCol_Marcos_06", Description = "Steel portal frames with concrete walls." },
            new ItemCatalogo() { ID = 12, Value = "SCol_Marcos_07", Description = "Reinforced concrete portal frames and masonry walls." },
            new ItemCatalogo() { ID = 13, Value = "SCol_LosaPlana_01", Description = "Columns and flat concrete slabs." },
            new ItemCatalogo() { ID = 14, Value = "SCol_LosaPlana_02", Description = "Columns and concrete flat slabs with walls." },
            new ItemCatalogo() { ID = 15, Value = "SCol_LosaPlana_03", Description = "Columns and braced concrete flat slabs." },
            new ItemCatalogo() { ID = 16, Value = "SCol_LosaPlana_04", Description = "Walls and concrete flat slabs." },
            new ItemCatalogo() { ID = 17, Value = "SCol_Prefabricada_01", Description = "Precast concrete structure." },
            new ItemCatalogo() { ID = 18, Value = "SCol_Industrial_01", Description = "Industrial not braced with light cover and small spans." },
            new ItemCatalogo() { ID = 19, Value = "SCol_Industrial_02", Description = "Industrial braced with light cover and small spans." },
            new ItemCatalogo() { ID = 20, Value = "SCol_Industrial_03", Description = "Industrial not braced with light cover and medium spans." },
            new ItemCatalogo() { ID = 21, Value = "SCol_Industrial_04", Description = "Industrial braced with light cover and medium spans." },
            new ItemCatalogo() { ID = 22, Value = "SCol_Industrial_05", Description = "Industrial not braced with light cover and large spans." },
            new ItemCatalogo() { ID = 23, Value = "SCol_Industrial_06", Description = "Industrial braced with light cover and large spans." },
            new ItemCatalogo() { ID = 24, Value = "SCol_Industrial_07", Description = "Industrial not braced with heavy cover and small spans." },
            new ItemCatalogo() { ID = 25, Value = "SCol_Industrial_08", Description = "Industrial braced with heavy cover and small spans." },
            new ItemCatalogo() { ID = 26, Value = "SCol_Industrial_09", Description = "Industrial not braced with heavy cover and medium spans." },
            new ItemCatalogo() { ID = 27, Value = "SCol_Industrial_10", Description = "Industrial braced with heavy cover and medium spans." },
            new ItemCatalogo() { ID = 28, Value = "SCol_Industrial_11", Description = "Industrial not braced with heavy cover and large spans." },
            new ItemCatalogo() { ID = 29, Value = "SCol_Industrial_12", Description = "Industrial braced with heavy cover and large spans." },
        };
    }
}
