/*
 * Supplies a catalogue of building uses and outdoor installations, with Value codes prefixed
 * HMex_, through the catalogo and catalogo_en overrides of CatalogoNorroRo. Both lists carry 34
 * ItemCatalogo entries with IDs 0 to 33. They are paired line by line on ID and Value, and only
 * the Description is translated. ID 0, with Value "0", is the selection prompt. Unlike the other
 * construction-type catalogues, the items here describe occupancy and contents rather than
 * structural systems. Examples are housing, offices, warehouses grouped by how vulnerable their
 * contents are to water, pools and roads.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    /// <summary>
    /// Public and stateless; all data sits in the two properties, each rebuilt on every read.
    /// Entries fall into three blocks. Uses inside buildings take IDs 1–15, and those at 10–15 have
    /// Values ending in _Edif. The same commercial, warehouse and factory uses in industrial
    /// buildings take IDs 16–21, with Values ending in _Nave. Other structures and site works take
    /// IDs 22–33. Each _Edif entry pairs with the _Nave entry 6 IDs later. For example, ID 12
    /// "HMex_BodegaNV_Edif" pairs with ID 18 "HMex_BodegaNV_Nave".
    /// </summary>
    public class TB_Cat_Tipo_Construccion_Hidro : CatalogoNorroRo
    {
        /// <summary>
        /// Expression-bodied, so each read allocates a new List of 34 items, and a caller's edits
        /// do not carry over to later reads. In this Spanish list, several Descriptions are
        /// identical across the _Edif and _Nave blocks: IDs 12 and 18, 13 and 19, and 15 and 21
        /// have the same text. A screen that shows only the Description therefore displays these
        /// pairs as duplicates. Only the ID or the Value tells them apart, so selections should be
        /// stored by one of those keys rather than by the Description.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo => new List<ItemCatalogo>()
        {
            new ItemCatalogo() { ID = 0, Value = "0", Description = "Seleccione una opción" },
            new ItemCatalogo() { ID = 1, Value = "HMex_Casa_Hab", Description = "Casa habitación" },
            new ItemCatalogo() { ID = 2, Value = "HMex_Casa_Hab_Lujo", Description = "Casa habitación (lujo)." },
            new ItemCatalogo() { ID = 3, Value = "HMex_Depa_Hab", Description = "Departamento" },
            new ItemCatalogo() { ID = 4, Value = "HMex_Depa_Hab_Lujo", Description = "Departamento (lujo)" },
            new ItemCatalogo() { ID = 5, Value = "HMex_Casa_Hab_Hipo", Description = "Vivienda (crédito hipotecario)*" },
            new ItemCatalogo() { ID = 6, Value = "HMex_Oficina", Description = "Oficina" },
            new ItemCatalogo() { ID = 7, Value = "HMex_Hotel", Description = "Hotel" },
            new ItemCatalogo() { ID = 8, Value = "HMex_Escuela", Description = "Escuela" },
            new ItemCatalogo() { ID = 9, Value = "HMex_Hospital", Description = "Hospital, clínica, sanatorio" },
            new ItemCatalogo() { ID = 10, Value = "HMex_Tienda_Edif", Description = "Tienda departamental, centro comercial, comercio y tienda en general" },
            new ItemCatalogo() { ID = 11, Value = "HMex_Restau_Edif", Description = "Restaurante, Bar, Salón de Baile, Centro nocturno" },
            new ItemCatalogo() { ID = 12, Value = "HMex_BodegaNV_Edif", Description = "Bodega con contenidos no vulnerables al agua (plásticos, vidrio, llantas, entre otros)" },
            new ItemCatalogo() { ID = 13, Value = "HMex_BodegaVM_Edif", Description = "Bodega con contenidos mixtos, vulnerables y no al agua" },
            new ItemCatalogo() { ID = 14, Value = "HMex_BodegaSV_Edif", Description = "Bodega con contenidos vulnerables al agua (equipo eléctrico, electrónico, alimentos, cemento, papel," },
            new ItemCatalogo() { ID = 15, Value = "HMex_Fabrica_Edif", Description = "Fábrica" },
            new ItemCatalogo() { ID = 16, Value = "HMex_Tienda_Nave", Description = "Tienda departamental, centro comercial, comercio y tienda en general (Nave Industrial)" },
            new ItemCatalogo() { ID = 17, Value = "HMex_Restau_Nave", Description = "Restaurante, Bar, Salón de Baile, Centro nocturno (Nave Industrial)" },
            new ItemCatalogo() { ID = 18, Value = "HMex_BodegaNV_Nave", Description = "Bodega con contenidos no vulnerables al agua (plásticos, vidrio, llantas, entre otros)" },
            new ItemCatalogo() { ID = 19, Value = "HMex_BodegaVM_Nave", Description = "Bodega con contenidos mixtos, vulnerables y no al agua" },
            new ItemCatalogo() { ID = 20, Value = "HMex_BodegaSV_Nave", Description = "Bodega con contenidos vulnerables al agua (equipo eléctrico, electrónico, alimentos, cemento, papel)." },
            new ItemCatalogo() { ID = 21, Value = "HMex_Fabrica_Nave", Description = "Fábrica" },
            new ItemCatalogo() { ID = 22, Value = "HMex_Gasolinera", Description = "Gasolineras" },
            new ItemCatalogo() { ID = 23, Value = "HMex_Antenas", Description = "Antenas y torres de transmisión y recepción" },
            new ItemCatalogo() { ID = 24, Value = "HMex_Albercas", Description = "Albercas" },
            new ItemCatalogo() { ID = 25, Value = "HMex_Anuncios", Description = "Anuncios y rótulos" },
            new ItemCatalogo() { ID = 26, Value = "HMex_Caminos", Description = "Caminos, andadores, calles, guarniciones y patios" },
            new ItemCatalogo() { ID = 27, Value = "HMex_Tanques", Description = "Tanques o silos" },
            new ItemCatalogo() { ID = 28, Value = "HMex_ExtDecorativo", Description = "Elementos decorativos de áreas exteriores" },
            new ItemCatalogo() { ID = 29, Value = "HMex_Canchas", Description = "Instalaciones y canchas deportivas" },
            new ItemCatalogo() { ID = 30, Value = "HMex_Luminarias", Description = "Luminarias" },
            new ItemCatalogo() { ID = 31, Value = "HMex_MurosContenc", Description = "Muros de contención de concreto armado, bardas, rejas y mallas perimetrales (incluye puertas y porton)" },
            new ItemCatalogo() { ID = 32, Value = "HMex_Palapas", Description = "Palapas y pérgolas" },
            new ItemCatalogo() { ID = 33, Value = "HMex_SistRiego", Description = "Sistemas de riego incluyendo tuberías" },
        };

        /// <summary>
        /// English counterpart, also rebuilt on each read, with the same ID and Value at each
        /// position as catalogo. Here IDs 16 to 21 all carry an "(Industrial Warehouse)" suffix, so
        /// every English Description in this list is distinct. In the Spanish list, IDs 18 to 21
        /// lack that suffix. Because of this, a Description in one language cannot be mapped to the
        /// other by its text. Translation between the lists should go through the ID or the Value.
        /// For example, ID 21 is "Fábrica" in Spanish and "Factory (Industrial Warehouse)" in
        /// English.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en => new List<ItemCatalogo>()
        {
            new ItemCatalogo() { ID = 0, Value = "0", Description = "Select an option" },
            new ItemCatalogo() { ID = 1, Value = "HMex_Casa_Hab", Description = "House" },
            new ItemCatalogo() { ID = 2, Value = "HMex_Casa_Hab_Lujo", Description = "House (luxury)." },
            new ItemCatalogo() { ID = 3, Value = "HMex_Depa_Hab", Description = "Department" },
            new ItemCatalogo() { ID = 4, Value = "HMex_Depa_Hab_Lujo", Description = "Department (luxury)" },
            new ItemCatalogo() { ID = 5, Value = "HMex_Casa_Hab_Hipo", Description = "Housing (mortgage credit) *" },
            new ItemCatalogo() { ID = 6, Value = "HMex_Oficina", Description = "Office" },
            new ItemCatalogo() { ID = 7, Value = "HMex_Hotel", Description = "Hotel" },
            new ItemCatalogo() { ID = 8, Value = "HMex_Escuela", Description = "School" },
            new ItemCatalogo() { ID = 9, Value = "HMex_Hospital", Description = "Hospital, clinic, sanatorium" },
            new ItemCatalogo() { ID = 10, Value = "HMex_Tienda_Edif", Description = "Departmental store, shopping center, store and general store" },
            new ItemCatalogo() { ID = 11, Value = "HMex_Restau_Edif", Description = "Restaurant, Bar, Ballroom, Night Center" },
            new ItemCatalogo() { ID = 12, Value = "HMex_BodegaNV_Edif", Description = "Warehouse with contents not vulnerable to water (plastics, glass, tires, among others)" },
            new ItemCatalogo() { ID = 13, Value = "HMex_BodegaVM_Edif", Description = "Warehouse with mixed, vulnerable and not water content" },
            new ItemCatalogo() { ID = 14, Value = "HMex_BodegaSV_Edif", Description = "Warehouse with contents vulnerable to water (electrical, electronic equipment, food, cement, paper)" },
            new ItemCatalogo() { ID = 15, Value = "HMex_Fabrica_Edif", Description = "Factory" },
            new ItemCatalogo() { ID = 16, Value = "HMex_Tienda_Nave", Description = "Departmental store, shopping center, store and general store (Industrial Warehouse)" },
            new ItemCatalogo() { ID = 17, Value = "HMex_Restau_Nave", Description = "Restaurant, Bar, Ballroom, Night Center (Industrial Warehouse)" },
            new ItemCatalogo() { ID = 18, Value = "HMex_BodegaNV_Nave", Description = "Warehouse with contents not vulnerable to water (plastics, glass, tires, among others) (Industrial Warehouse)" },
            new ItemCatalogo() { ID = 19, Value = "HMex_BodegaVM_Nave", Description = "Warehouse with mixed, vulnerable and not water content (Industrial Warehouse)" },
            new ItemCatalogo() { ID = 20, Value = "HMex_BodegaSV_Nave", Description = "Warehouse with contents vulnerable to water (electrical, electronic equipment, food, cement, paper) (Industrial Warehouse)" },
            new ItemCatalogo() { ID = 21, Value = "HMex_Fabrica_Nave", Description = "Factory (Industrial Warehouse)" },
            new ItemCatalogo() { ID = 22, Value = "HMex_Gasolinera", Description = "Gas stations" },
            new ItemCatalogo() { ID = 23, Value = "HMex_Antenas", Description = "Antennas and towers of transmission and reception" },
            new ItemCatalogo() { ID = 24, Value = "HMex_Albercas", Description = "Swimming pools" },
            new ItemCatalogo() { ID = 25, Value = "HMex_Anuncios", Description = "Spectacular ads y labels" },
            new ItemCatalogo() { ID = 26, Value = "HMex_Caminos", Description = "Roads, walkers, streets, garrisons and patios" },
            new ItemCatalogo() { ID = 27, Value = "HMex_Tanques", Description = "Tanks or silos" },
            new ItemCatalogo() { ID = 28, Value = "HMex_ExtDecorativo", Description = "Decorative elements of outdoor areas" },
            new ItemCatalogo() { ID = 29, Value = "HMex_Canchas", Description = "Facilities and sports fields" },
            new ItemCatalogo() { ID = 30, Value = "HMex_Luminarias", Description = "Luminaires" },
            new ItemCatalogo() { ID = 31, Value = "HMex_MurosContenc", Description = "Reinforced concrete retaining walls, fences, fences and perimeter meshes (includes doors and gate)" },
            new ItemCatalogo() { ID = 32, Value = "HMex_Palapas", Description = "Palapas and pergolas" },
            new ItemCatalogo() { ID = 33, Value = "HMex_SistRiego", Description = "Irrigation systems including pipes" },
        };
    }
}
