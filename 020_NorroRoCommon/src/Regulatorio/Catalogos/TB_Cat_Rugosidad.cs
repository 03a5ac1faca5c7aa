/*
 * Holds a four-level scale plus a prompt at ID 0, in Spanish and English. Each property builds a
 * new list every time it is read.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Regulatorio.Catalogos
{
    public class TB_Cat_Rugosidad:CatalogoNorroRo
    {
        #region Propiedades
        /// <summary>
        /// Answers run from 1 to 4 in the order of their text. ID 0 ("Seleccione un dato") is the
        /// prompt, and its wording differs from the "Seleccione una opción" used in the other
        /// catalogs.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                return new List<ItemCatalogo>()
                {
                    new ItemCatalogo(){ ID = 0, Value = "Seleccione un dato" },
                    new ItemCatalogo(){ ID = 1, Value = "1. Campo abierto plano" },
                    new ItemCatalogo(){ ID = 2, Value = "2. Arboles o construcciones dispersas" },
                    new ItemCatalogo(){ ID = 3, Value = "3. Arbolado, lomeríos, barrio residencial" },
                    new ItemCatalogo(){ ID = 4, Value = "4. Muy accidentada, centro de ciudad" },
                };
            }
        }
        /// <summary>
        /// Keeps the same IDs and number prefixes as catalogo, so a saved ID shows the matching
        /// label in either language.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                return new List<ItemCatalogo>()
                {
                    new ItemCatalogo(){ ID = 0, Value = "Select an option" },
                    new ItemCatalogo(){ ID = 1, Value = "1. Flat open field" },
                    new ItemCatalogo(){ ID = 2, Value = "2. Scattered trees or buildings" },
                    new ItemCatalogo(){ ID = 3, Value = "3. Trees, hills, residential district" },
                    new ItemCatalogo(){ ID = 4, Value = "4. Very hilly, city center" },
                };
            }
        }
        #endregion
    }
}
