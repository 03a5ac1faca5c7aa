/*
 * Catalog of building and property uses, held as Spanish and English lists of 34 ID and text pairs
 * that override the CatalogoNorroRo members. Unlike the descripción and riesgo catalogs, entry 0
 * also carries a 0. prefix. The uses run from housing (1 to 5) through offices, hotels, schools
 * and hospitals (6 to 9), then shops, restaurants, warehouses and factories (10 to 21), to outdoor
 * structures and installations such as gas stations, pools, towers and irrigation (22 to 33).
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    /// <summary>
    /// Carries no fields of its own. All of its content is the two list overrides below, and every
    /// other member comes from CatalogoNorroRo.
    /// </summary>
    public class TB_Cat_Uso_Inmueble_Hidro : CatalogoNorroRo
    {
        /// <summary>
        /// Spanish list. Each read allocates a new 34-entry list, so changes a caller makes to the
        /// returned collection never reach later reads, and each repeated read costs one more
        /// allocation.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // IDs 16 to 21 repeat the Spanish wording of IDs 10 to 15 word for word, so in
                // this list only the ID separates those pairs, while the English list appends
                // (Industrial Warehouse) to the six higher ones. Match entries by ID, not by text.
                // Entry 5 ends with an asterisk in both languages.
                var catalog = new List<ItemCatalogo>()
                {
                    new ItemCatalogo{ ID= 0, Value ="0. Seleccione una opción"},
                    new ItemCatalogo{ ID= 1, Value ="1. Casa habitación"},
                    new ItemCatalogo{ ID= 2, Value ="2. Casa habitación (lujo)"},
                    new ItemCatalogo{ ID= 3, Value ="3. Departamento"},
                    new ItemCatalogo{ ID= 4, Value ="4. Departamento (lujo)"},
                    new ItemCatalogo{ ID= 5, Value ="5. Vivienda (crédito hipotecario)*"},
                    new ItemCatalogo{ ID= 6, Value ="6. Oficina"},
                    new ItemCatalogo{ ID= 7, Value ="7. Hotel"},
                    new ItemCatalogo{ ID= 8, Value ="8. Escuela"},
                    new ItemCatalogo{ ID= 9, Value ="9. Hospital, clínica, sanatorio"},
                    new ItemCatalogo{ ID= 10, Value ="10. Tienda departamental, centro comercial, comercio y tienda en general"},
                    new ItemCatalogo{ ID= 11, Value ="11. Restaurante, Bar, Salón de Baile, Centro nocturno"},
                    new ItemCatalogo{ ID= 12, Value ="12. Bodega con contenidos no vulnerables al agua (plásticos, vidrio, llantas, entre otros)"},
                    new ItemCatalogo{ ID= 13, Value ="13. Bodega con contenidos mixtos, vulnerables y no al agua"},
                    new ItemCatalogo{ ID= 14, Value ="14. Bodega con contenidos vulnerables al agua (equipo eléctrico, electrónico, alimentos, cemento, papel, entre otros)"},
                    new ItemCatalogo{ ID= 15, Value ="15. Fábrica"},
                    new ItemCatalogo{ ID= 16, Value ="16. Tienda departamental, centro comercial, comercio y tienda en general"},
                    new ItemCatalogo{ ID= 17, Value ="17. Restaurante, Bar, Salón de Baile, Centro nocturno"},
                    new ItemCatalogo{ ID= 18, Value ="18. Bodega con contenidos no vulnerables al agua (plásticos, vidrio, llantas, entre otros)"},
                    new ItemCatalogo{ ID= 19, Value ="19. Bodega con contenidos mixtos, vulnerables y no al agua"},
                    new ItemCatalogo{ ID= 20, Value ="20. Bodega con contenidos vulnerables al agua (equipo eléctrico, electrónico, alimentos, cemento, papel, entre otros)"},
                    new ItemCatalogo{ ID= 21, Value ="21. Fábrica"},
                    new ItemCatalogo{ ID= 22, Value ="22. Gasolineras"},
                    new ItemCatalogo{ ID= 23, Value ="23. Antenas y torres de transmisión y recepción"},
                    new ItemCatalogo{ ID= 24, Value ="24. Albercas"},
                    new ItemCatalogo{ ID= 25, Value ="25. Anuncios y rótulos"},
                    new ItemCatalogo{ ID= 26, Value ="26. Caminos, andadores, calles, guarniciones y patios"},
                    new ItemCatalogo{ ID= 27, Value ="27. Tanques o silos"},
                    new ItemCatalogo{ ID= 28, Value ="28. Elementos decorativos de áreas exteriores"},
                    new ItemCatalogo{ ID= 29, Value ="29. Instalaciones y canchas deportivas"},
                    new ItemCatalogo{ ID= 30, Value ="30. Luminarias"},
                    new ItemCatalogo{ ID= 31, Value ="31. Muros de contención de concreto armado, bardas, rejas y mallas perimetrales (incluye puertas y portones)"},
                    new ItemCatalogo{ ID= 32, Value ="32. Palapas y pérgolas"},
                    new ItemCatalogo{ ID= 33, Value ="33. Sistemas de riego incluyendo tuberías"},
                };
                return catalog;
            }
        }
        /// <summary>
        /// English list with the same 34 IDs as catalogo, also rebuilt on every read.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                // Entries pair with catalogo by ID. For example, ID 1 is Casa habitación there and
                // House here, and ID 21 is Fábrica there and Factory (Industrial Warehouse) here.
                // A new use needs the next ID, 34, with its number prefix in both lists, so every
                // code has text in each language.
                var catalog = new List<ItemCatalogo>()
                {
                    new ItemCatalogo{ ID= 0, Value ="0. Select an option"},
                    new ItemCatalogo{ ID= 1, Value ="1. House"},
                    new ItemCatalogo{ ID= 2, Value ="2. House (luxury)"},
                    new ItemCatalogo{ ID= 3, Value ="3. Department"},
                    new ItemCatalogo{ ID= 4, Value ="4. Department (luxury)"},
                    new ItemCatalogo{ ID= 5, Value ="5. Housing (mortgage credit) *"},
                    new ItemCatalogo{ ID= 6, Value ="6. Office"},
                    new ItemCatalogo{ ID= 7, Value ="7. Hotel"},
                    new ItemCatalogo{ ID= 8, Value ="8. School"},
                    new ItemCatalogo{ ID= 9, Value ="9. Hospital, clinic, sanatorium"},
                    new ItemCatalogo{ ID= 10, Value ="10. Departmental store, shopping center, store and general store"},
                    new ItemCatalogo{ ID= 11, Value ="11. Restaurant, Bar, Ballroom, Night Center"},
                    new ItemCatalogo{ ID= 12, Value ="12. Warehouse with contents not vulnerable to water (plastics, glass, tires, among others)"},
                    new ItemCatalogo{ ID= 13, Value ="13. Warehouse with mixed, vulnerable and not water content"},
                    new ItemCatalogo{ ID= 14, Value ="14. Warehouse with contents vulnerable to water (electrical, electronic equipment, food, cement, paper)"},
                    new ItemCatalogo{ ID= 15, Value ="15. Factory"},
                    new ItemCatalogo{ ID= 16, Value ="16. Departmental store, shopping center, store and general store (Industrial Warehouse)"},
                    new ItemCatalogo{ ID= 17, Value ="17. Restaurant, Bar, Ballroom, Night Center (Industrial Warehouse)"},
                    new ItemCatalogo{ ID= 18, Value ="18. Warehouse with contents not vulnerable to water (plastics, glass, tires, among others) (Industrial Warehouse)"},
                    new ItemCatalogo{ ID= 19, Value ="19. Warehouse with mixed, vulnerable and not water content (Industrial Warehouse)"},
                    new ItemCatalogo{ ID= 20, Value ="20. Warehouse with contents vulnerable to water (electrical, electronic equipment, food, cement, paper) (Industrial Warehouse)"},
                    new ItemCatalogo{ ID= 21, Value ="21. Factory (Industrial Warehouse)"},
                    new ItemCatalogo{ ID= 22, Value ="22. Gas stations"},
                    new ItemCatalogo{ ID= 23, Value ="23. Antennas and transmission and reception towers"},
                    new ItemCatalogo{ ID= 24, Value ="24. Swimming pools"},
                    new ItemCatalogo{ ID= 25, Value ="25. Ads and labels"},
                    new ItemCatalogo{ ID= 26, Value ="26. Roads, walkers, streets, garrisons and courtyards"},
                    new ItemCatalogo{ ID= 27, Value ="27. Tanks or silos"},
                    new ItemCatalogo{ ID= 28, Value ="28. Decorative elements of outdoor areas"},
                    new ItemCatalogo{ ID= 29, Value ="29. Sports facilities and courts"},
                    new ItemCatalogo{ ID= 30, Value ="30. Luminaires"},
                    new ItemCatalogo{ ID= 31, Value ="31. Retaining walls of reinforced concrete, fences, railings and perimeter meshes (including doors and gates)"},
                    new ItemCatalogo{ ID= 32, Value ="32. Palapas and pergolas"},
                    new ItemCatalogo{ ID= 33, Value ="33. Irrigation systems including pipes"},
                };
                return catalog;
            }
        }
    }
}
