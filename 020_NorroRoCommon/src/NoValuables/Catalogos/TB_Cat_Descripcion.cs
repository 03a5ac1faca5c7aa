/*
 * Catalog of infrastructure categories, held as Spanish and English lists of ID and text pairs
 * that override the CatalogoNorroRo base members. ID 0 is a select-an-option prompt, and IDs 1 to
 * 19 carry their own number as a text prefix, so each ID names the same category in both lists.
 * CatalogoRNV.GetDescripcion and DetalleCatalogoRNV.GetDescripcion each create an instance and
 * read it through the inherited GetInfo and GetInfoValue.
 */
using System.Collections.Generic;

namespace NorroRo.Common.NoValuables.Catalogos
{
    /// <summary>
    /// Holds no fields, so creating a new instance per call, as both catalog classes do, costs only
    /// the list built when a property is read.
    /// </summary>
    public class TB_Cat_Descripcion : CatalogoNorroRo
    {
        /// <summary>
        /// Spanish list. The getter builds a new list on every read, so a caller that adds to or
        /// removes from the returned collection never changes what the next read sees.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // Twenty entries with IDs 0 to 19 in ascending order. A new category needs the
                // next free ID, the matching number prefix and an entry with the same ID in
                // catalogo_en, so both languages still cover every code.
                var catalog = new List<ItemCatalogo>()
                {
                    new ItemCatalogo{ ID= 0, Value ="Seleccione una opción"},
                    new ItemCatalogo{ ID= 1, Value ="1. Aeropuertos"},
                    new ItemCatalogo{ ID= 2, Value ="2. Sistemas de gas natural"},
                    new ItemCatalogo{ ID= 3, Value ="3. Tuberías enterradas"},
                    new ItemCatalogo{ ID= 4, Value ="4. Sistemas de instalaciones petroleras y petroquímicas"},
                    new ItemCatalogo{ ID= 5, Value ="5. Sistemas eléctricos"},
                    new ItemCatalogo{ ID= 6, Value ="6. Sistemas de drenaje (agua residual)"},
                    new ItemCatalogo{ ID= 7, Value ="7. Presas"},
                    new ItemCatalogo{ ID= 8, Value ="8. Plantas de tratamiento"},
                    new ItemCatalogo{ ID= 9, Value ="9. Plantas potabilizadoras"},
                    new ItemCatalogo{ ID= 10, Value ="10. Sistemas de suministro de agua potable"},
                    new ItemCatalogo{ ID= 11, Value ="11. Puertos"},
                    new ItemCatalogo{ ID= 12, Value ="12. Vías férreas"},
                    new ItemCatalogo{ ID= 13, Value ="13. Puentes"},
                    new ItemCatalogo{ ID= 14, Value ="14. Carreteras"},
                    new ItemCatalogo{ ID= 15, Value ="15. Iglesias"},
                    new ItemCatalogo{ ID= 16, Value ="16. Edificios históricos"},
                    new ItemCatalogo{ ID= 17, Value ="17. Parques industriales"},
                    new ItemCatalogo{ ID= 18, Value ="18. Teatros y auditorios"},
                    new ItemCatalogo{ ID= 19, Value ="19. Otros"},
                };
                return catalog;
            }
        }
        /// <summary>
        /// English list with the same IDs as catalogo, also rebuilt on every read.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                // These entries translate catalogo ID for ID. For example, ID 7 is Presas there
                // and Dams here, so a code stored once reads correctly in either language.
                var catalog = new List<ItemCatalogo>()
                {
                    new ItemCatalogo{ ID= 0, Value ="Select an option"},
                    new ItemCatalogo{ ID= 1, Value ="1. Airports"},
                    new ItemCatalogo{ ID= 2, Value ="2. Natural gas systems"},
                    new ItemCatalogo{ ID= 3, Value ="3. Buried pipes"},
                    new ItemCatalogo{ ID= 4, Value ="4. Oil and petrochemical facility systems"},
                    new ItemCatalogo{ ID= 5, Value ="5. Electric systems"},
                    new ItemCatalogo{ ID= 6, Value ="6. Drainage systems (waste water)"},
                    new ItemCatalogo{ ID= 7, Value ="7. Dams"},
                    new ItemCatalogo{ ID= 8, Value ="8. Treatment plants"},
                    new ItemCatalogo{ ID= 9, Value ="9. Water treatment plants"},
                    new ItemCatalogo{ ID= 10, Value ="10. Drinking water supply systems"},
                    new ItemCatalogo{ ID= 11, Value ="11. Harbor"},
                    new ItemCatalogo{ ID= 12, Value ="12. Railways"},
                    new ItemCatalogo{ ID= 13, Value ="13. Bridges"},
                    new ItemCatalogo{ ID= 14, Value ="14. Roads"},
                    new ItemCatalogo{ ID= 15, Value ="15. Churches"},
                    new ItemCatalogo{ ID= 16, Value ="16. Historical buildings"},
                    new ItemCatalogo{ ID= 17, Value ="17. Industrial parks"},
                    new ItemCatalogo{ ID= 18, Value ="18. Theaters and auditoriums"},
                    new ItemCatalogo{ ID= 19, Value ="19. Others"},
                };
                return catalog;
            }
        }
    }
}
