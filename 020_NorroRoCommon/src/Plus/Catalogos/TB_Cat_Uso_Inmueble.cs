/*
 * Supplies the list of building uses, 30 kinds plus a prompt, in Spanish through catalogo and
 * English through catalogo_en, both overriding CatalogoNorroRo. Entries set only ID and Value,
 * with the display text in Value. Each property allocates a new list and new items on every read,
 * so no caller sees another's changes.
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
    public class TB_Cat_Uso_Inmueble : CatalogoNorroRo
    {
        /// <summary>
        /// IDs run 0 to 30 without gaps and equal list positions, with ID 0 as the prompt. From ID
        /// 1 (Almacén) to ID 28 (Vivienda) the Spanish labels are in alphabetical order. Otro
        /// follows at 29 and Gasolineras at 30, outside that order. A new use appended at the end
        /// keeps every existing ID, while one slotted in alphabetically would shift all later IDs.
        /// The three Depósito entries, 8 to 10, split explosive, flammable and toxic substances
        /// into separate IDs.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo =>
                new List<ItemCatalogo>()
                {
                     new ItemCatalogo { ID = 0, Value = "Seleccione una opción" },
                     new ItemCatalogo { ID = 1, Value = "Almacén" },
                     new ItemCatalogo { ID = 2, Value = "Banco" },
                     new ItemCatalogo { ID = 3, Value = "Biblioteca" },
                     new ItemCatalogo { ID = 4, Value = "Central de Comunicaciones" },
                     new ItemCatalogo { ID = 5, Value = "Central Eléctrica" },
                     new ItemCatalogo { ID = 6, Value = "Centro Comercial" },
                     new ItemCatalogo { ID = 7, Value = "Comercio" },
                     new ItemCatalogo { ID = 8, Value = "Depósito de Sustancias Explosivas" },
                     new ItemCatalogo { ID = 9, Value = "Depósito de Sustancias Inflamables" },
                     new ItemCatalogo { ID = 10, Value = "Depósito de Sustancias Tóxicas" },
                     new ItemCatalogo { ID = 11, Value = "Escuela" },
                     new ItemCatalogo { ID = 12, Value = "Estacionamiento" },
                     new ItemCatalogo { ID = 13, Value = "Fábrica" },
                     new ItemCatalogo { ID = 14, Value = "Funeraria" },
                     new ItemCatalogo { ID = 15, Value = "Hangar" },
                     new ItemCatalogo { ID = 16, Value = "Hospital" },
                     new ItemCatalogo { ID = 17, Value = "Hotel" },
                     new ItemCatalogo { ID = 18, Value = "Industria" },
                     new ItemCatalogo { ID = 19, Value = "Laboratorio" },
                     new ItemCatalogo { ID = 20, Value = "Librería" },
                     new ItemCatalogo { ID = 21, Value = "Museo" },
                     new ItemCatalogo { ID = 22, Value = "Oficina Gubernamental" },
                     new ItemCatalogo { ID = 23, Value = "Oficina Privada" },
                     new ItemCatalogo { ID = 24, Value = "Restaurante" },
                     new ItemCatalogo { ID = 25, Value = "Servicios de Emergencia" },
                     new ItemCatalogo { ID = 26, Value = "Terminal de Transporte" },
                     new ItemCatalogo { ID = 27, Value = "Tienda de Departamentos" },
                     new ItemCatalogo { ID = 28, Value = "Vivienda (Casa habitación convencional)" },
                     new ItemCatalogo { ID = 29, Value = "Otro" },
                     new ItemCatalogo { ID = 30, Value = "Gasolineras" }
                };

        /// <summary>
        /// Keeps the IDs and order of catalogo with English text, so this list is not alphabetical
        /// in English: Warehouse is ID 1 and Bank is ID 2. Labels differ by language, so an item is
        /// matched across the lists by ID. For example, ID 28 is Vivienda in catalogo and Dwellings
        /// (regular houses) here.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en =>
                new List<ItemCatalogo>()
                {
                     new ItemCatalogo { ID = 0, Value = "Select an option" },
                     new ItemCatalogo { ID = 1, Value = "Warehouse" },
                     new ItemCatalogo { ID = 2, Value = "Bank" },
                     new ItemCatalogo { ID = 3, Value = "Library" },
                     new ItemCatalogo { ID = 4, Value = "Communication center" },
                     new ItemCatalogo { ID = 5, Value = "Central Electric" },
                     new ItemCatalogo { ID = 6, Value = "Mall" },
                     new ItemCatalogo { ID = 7, Value = "Commercial" },
                     new ItemCatalogo { ID = 8, Value = "Explosive substances warehouse" },
                     new ItemCatalogo { ID = 9, Value = "Flammable substances warehouse" },
                     new ItemCatalogo { ID = 10, Value = "Toxic substances warehouse" },
                     new ItemCatalogo { ID = 11, Value = "School" },
                     new ItemCatalogo { ID = 12, Value = "Parking" },
                     new ItemCatalogo { ID = 13, Value = "Factory" },
                     new ItemCatalogo { ID = 14, Value = "Funeral Homes" },
                     new ItemCatalogo { ID = 15, Value = "Hangar" },
                     new ItemCatalogo { ID = 16, Value = "Hospital" },
                     new ItemCatalogo { ID = 17, Value = "Hotel" },
                     new ItemCatalogo { ID = 18, Value = "Industry" },
                     new ItemCatalogo { ID = 19, Value = "Laboratory" },
                     new ItemCatalogo { ID = 20, Value = "Bookstore" },
                     new ItemCatalogo { ID = 21, Value = "Museum" },
                     new ItemCatalogo { ID = 22, Value = "Government office" },
                     new ItemCatalogo { ID = 23, Value = "Private office" },
                     new ItemCatalogo { ID = 24, Value = "Restaurant" },
                     new ItemCatalogo { ID = 25, Value = "Emergency services" },
                     new ItemCatalogo { ID = 26, Value = "Transportation terminal" },
                     new ItemCatalogo { ID = 27, Value = "Department store" },
                     new ItemCatalogo { ID = 28, Value = "Dwellings (regular houses)" },
                     new ItemCatalogo { ID = 29, Value = "Other" },
                     new ItemCatalogo { ID = 30, Value = "Gas station" }
                };
    }
}
