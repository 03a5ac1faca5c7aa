/*
 * Supplies a twelve-entry hazard list with IDs 0 to 11, each carrying both Value and Description,
 * through catalogo and catalogo_en. Unlike the other option lists it has no placeholder entry: ID
 * 0 is a real item. Both getters build a new list on every read, and the two lists hold the same
 * IDs and the same Spanish text.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Temporalidades : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // For IDs 1 to 11, Value and Description hold the same text; ID 0 has Value "0"
                // and carries the name "Sismo" only in Description, so a caller that shows Value
                // for ID 0 gets "0".
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "0", Description = "Sismo" },
                    new ItemCatalogo() { ID = 1, Value = "Viento", Description = "Viento" },
                    new ItemCatalogo() { ID = 2, Value = "Marea Golfo", Description = "Marea Golfo" },
                    new ItemCatalogo() { ID = 3, Value = "Marea Pacífico", Description = "Marea Pacífico" },
                    new ItemCatalogo() { ID = 4, Value = "Marea Conzumel", Description = "Marea Conzumel" },
                    new ItemCatalogo() { ID = 5, Value = "Marea Isla Mujeres", Description = "Marea Isla Mujeres" },
                    new ItemCatalogo() { ID = 6, Value = "Marea Holbox", Description = "Marea Holbox" },
                    new ItemCatalogo() { ID = 7, Value = "Marea Isla del Carmen", Description = "Marea Isla del Carmen" },
                    new ItemCatalogo() { ID = 8, Value = "Marea Isla Madre", Description = "Marea Isla Madre" },
                    new ItemCatalogo() { ID = 9, Value = "Inundación", Description = "Inundación" },
                    new ItemCatalogo() { ID = 10, Value = "Granizo", Description = "Granizo" },
                    new ItemCatalogo() { ID = 11, Value = "Tsunami", Description = "Tsunami" },
                };
                // Count is 12, and IDs are contiguous from 0, so an ID equals the entry's position
                // in enumeration order.
                return resultado;
            }
        }

        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                // Entries repeat the Spanish list one for one, including the Spanish text, so
                // callers asking for either language get the same items.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "0", Description = "Sismo" },
                    new ItemCatalogo() { ID = 1, Value = "Viento", Description = "Viento" },
                    new ItemCatalogo() { ID = 2, Value = "Marea Golfo", Description = "Marea Golfo" },
                    new ItemCatalogo() { ID = 3, Value = "Marea Pacífico", Description = "Marea Pacífico" },
                    new ItemCatalogo() { ID = 4, Value = "Marea Conzumel", Description = "Marea Conzumel" },
                    new ItemCatalogo() { ID = 5, Value = "Marea Isla Mujeres", Description = "Marea Isla Mujeres" },
                    new ItemCatalogo() { ID = 6, Value = "Marea Holbox", Description = "Marea Holbox" },
                    new ItemCatalogo() { ID = 7, Value = "Marea Isla del Carmen", Description = "Marea Isla del Carmen" },
                    new ItemCatalogo() { ID = 8, Value = "Marea Isla Madre", Description = "Marea Isla Madre" },
                    new ItemCatalogo() { ID = 9, Value = "Inundación", Description = "Inundación" },
                    new ItemCatalogo() { ID = 10, Value = "Granizo", Description = "Granizo" },
                    new ItemCatalogo() { ID = 11, Value = "Tsunami", Description = "Tsunami" },
                };
                // A change to either list has to be repeated in the other for the two to stay
                // equal.
                return resultado;
            }
        }
    }
}
