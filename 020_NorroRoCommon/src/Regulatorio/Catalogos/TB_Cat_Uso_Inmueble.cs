/*
 * Lists 22 property-use options in Spanish and English, matched by ID. There is no ID 0 prompt
 * entry, so the first option carries ID 1. Each getter builds a new list on every call.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Regulatorio.Catalogos
{
    public class TB_Cat_Uso_Inmueble : CatalogoNorroRo
    {
        #region Propiedades
        /// <summary>
        /// IDs run from 1 to 22 with no gaps, and each label starts with its own ID. In Spanish,
        /// entries 16 to 21 repeat the text of entries 10 to 15 word for word, so only the number
        /// prefix tells them apart here. Reordering or renumbering would change which stored ID
        /// maps to which label.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                return new List<ItemCatalogo>()
                {
                    new ItemCatalogo(){ ID = 1, Value = "1. Casa habitación"  },
                    new ItemCatalogo(){ ID = 2, Value = "2. Casa habitación (lujo)" },
                    new ItemCatalogo(){ ID = 3, Value = "3. Departamento" },
                    new ItemCatalogo(){ ID = 4, Value = "4. Departamento (lujo)" },
                    new ItemCatalogo(){ ID = 5, Value = "5. Vivienda (crédito hipotecario)*"  },
                    new ItemCatalogo(){ ID = 6, Value = "6. Oficina" },
                    new ItemCatalogo(){ ID = 7, Value = "7. Hotel" },
                    new ItemCatalogo(){ ID = 8, Value = "8. Escuela" },
                    new ItemCatalogo(){ ID = 9, Value = "9. Hospital, clínica, sanatorio" },
                    new ItemCatalogo(){ ID = 10, Value = "10. Tienda departamental, centro comercial, comercio y tienda en general" },
                    new ItemCatalogo(){ ID = 11, Value = "11. Restaurante, Bar, Salón de Baile, Centro nocturno" },
                    new ItemCatalogo(){ ID = 12, Value = "12. Bodega con contenidos no vulnerables al agua (plásticos, vidrio, llantas, entre otros)" },
                    new ItemCatalogo(){ ID = 13, Value = "13. Bodega con contenidos mixtos, vulnerables y no al agua" },
                    new ItemCatalogo(){ ID = 14, Value = "14. Bodega con contenidos vulnerables al agua (equipo eléctrico, electrónico, alimentos, cemento, papel, entre otros)" },
                    new ItemCatalogo(){ ID = 15, Value = "15. Fábrica" },
                    new ItemCatalogo(){ ID = 16, Value = "16. Tienda departamental, centro comercial, comercio y tienda en general" },
                    new ItemCatalogo(){ ID = 17, Value = "17. Restaurante, Bar, Salón de Baile, Centro nocturno" },
                    new ItemCatalogo(){ ID = 18, Value = "18. Bodega con contenidos no vulnerables al agua (plásticos, vidrio, llantas, entre otros)" },
                    new ItemCatalogo(){ ID = 19, Value = "19. Bodega con contenidos mixtos, vulnerables y no al agua" },
                    new ItemCatalogo(){ ID = 20, Value = "20. Bodega con contenidos vulnerables al agua (equipo eléctrico, electrónico, alimentos, cemento, papel, entre otros)" },
                    new ItemCatalogo(){ ID = 21, Value = "21. Fábrica" },
                    new ItemCatalogo(){ ID = 22, Value = "22. Gasolineras" }
                };
            }
        }
        /// <summary>
        /// Each English label keeps the same numeric prefix as its Spanish counterpart. Entries 16
        /// to 21 add "(Industrial Warehouse)", which makes them distinct from 10 to 15 in this list
        /// only. Changing an entry in one language without the other breaks the ID alignment.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                return new List<ItemCatalogo>()
                {
                    new ItemCatalogo(){ ID = 1, Value = "1. House"  },
                    new ItemCatalogo(){ ID = 2, Value = "2. House (luxury)" },
                    new ItemCatalogo(){ ID = 3, Value = "3. Department" },
                    new ItemCatalogo(){ ID = 4, Value = "4. Department (luxury)" },
                    new ItemCatalogo(){ ID = 5, Value = "5. Housing (mortgage credit) *"  },
                    new ItemCatalogo(){ ID = 6, Value = "6. Office" },
                    new ItemCatalogo(){ ID = 7, Value = "7. Hotel" },
                    new ItemCatalogo(){ ID = 8, Value = "8. School" },
                    new ItemCatalogo(){ ID = 9, Value = "9. Hospital, clinic, sanatorium" },
                    new ItemCatalogo(){ ID = 10, Value = "10. Departmental store, shopping center, store and general store" },
                    new ItemCatalogo(){ ID = 11, Value = "11. Restaurant, Bar, Ballroom, Night Center" },
                    new ItemCatalogo(){ ID = 12, Value = "12. Warehouse with contents not vulnerable to water (plastics, glass, tires, among others)" },
                    new ItemCatalogo(){ ID = 13, Value = "13. Warehouse with mixed, vulnerable and not water content" },
                    new ItemCatalogo(){ ID = 14, Value = "14. Warehouse with contents vulnerable to water (electrical, electronic equipment, food, cement, paper)" },
                    new ItemCatalogo(){ ID = 15, Value = "15. Factory" },
                    new ItemCatalogo(){ ID = 16, Value = "16. Departmental store, shopping center, store and general store (Industrial Warehouse)" },
                    new ItemCatalogo(){ ID = 17, Value = "17. Restaurant, Bar, Ballroom, Night Center (Industrial Warehouse)" },
                    new ItemCatalogo(){ ID = 18, Value = "18. Warehouse with contents not vulnerable to water (plastics, glass, tires, among others) (Industrial Warehouse)" },
                    new ItemCatalogo(){ ID = 19, Value = "19. Warehouse with mixed, vulnerable and not water content (Industrial Warehouse)" },
                    new ItemCatalogo(){ ID = 20, Value = "20. Warehouse with contents vulnerable to water (electrical, electronic equipment, food, cement, paper) (Industrial Warehouse)" },
                    new ItemCatalogo(){ ID = 21, Value = "21. Factory (Industrial Warehouse)" },
                    new ItemCatalogo(){ ID = 22, Value = "22. Gas stations" }
                };
            }
        }
        #endregion
    }
}
