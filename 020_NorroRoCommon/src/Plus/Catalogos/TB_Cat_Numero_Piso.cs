/*
 * Supplies a floor-number option list through catalogo in Spanish and catalogo_en in English, each
 * made of a placeholder at ID 0 followed by the numbers 1 to 57. Both getters build a new List on
 * every read, so no list is shared between callers, and one caller changing its copy leaves the
 * next read untouched. Apart from the placeholder text, the two lists hold the same IDs and Values
 * in the same order. Each Value for IDs 1 to 57 is the decimal text of its ID, so the chosen ID
 * equals the floor number it shows.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    /// <summary>
    /// Derives from CatalogoNorroRo and overrides its two list properties; the class declares no
    /// fields, so every instance returns the same entries and creating several costs nothing beyond
    /// the object itself.
    /// </summary>
    public class TB_Cat_Numero_Piso : CatalogoNorroRo
    {
        /// <summary>
        /// Spanish list of 58 entries: "Seleccione una opción" at ID 0, then ID n with Value n for
        /// every n from 1 to 57, so the largest floor number that can be picked here is 57.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo
        {
            // There is no backing field or cache: each get allocates one list and 58 items, and
            // whatever the caller does with that list stays with that caller.
            get
            {
                // The collection initializer adds entries in the written order, which is the order
                // callers see when enumerating; since no number is skipped, the entry at position
                // 12 is ID 12 with Value "12", and position always equals ID.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Seleccione una opción" },
                    new ItemCatalogo() { ID = 1, Value = "1" },
                    new ItemCatalogo() { ID = 2, Value = "2" },
                    new ItemCatalogo() { ID = 3, Value = "3" },
                    new ItemCatalogo() { ID = 4, Value = "4" },
                    new ItemCatalogo() { ID = 5, Value = "5" },
                    new ItemCatalogo() { ID = 6, Value = "6" },
                    new ItemCatalogo() { ID = 7, Value = "7" },
                    new ItemCatalogo() { ID = 8, Value = "8" },
                    new ItemCatalogo() { ID = 9, Value = "9" },
                    new ItemCatalogo() { ID = 10, Value = "10" },
                    new ItemCatalogo() { ID = 11, Value = "11" },
                    new ItemCatalogo() { ID = 12, Value = "12" },
                    new ItemCatalogo() { ID = 13, Value = "13" },
                    new ItemCatalogo() { ID = 14, Value = "14" },
                    new ItemCatalogo() { ID = 15, Value = "15" },
                    new ItemCatalogo() { ID = 16, Value = "16" },
                    new ItemCatalogo() { ID = 17, Value = "17" },
                    new ItemCatalogo() { ID = 18, Value = "18" },
                    new ItemCatalogo() { ID = 19, Value = "19" },
                    new ItemCatalogo() { ID = 20, Value = "20" },
                    new ItemCatalogo() { ID = 21, Value = "21" },
                    new ItemCatalogo() { ID = 22, Value = "22" },
                    new ItemCatalogo() { ID = 23, Value = "23" },
                    new ItemCatalogo() { ID = 24, Value = "24" },
                    new ItemCatalogo() { ID = 25, Value = "25" },
                    new ItemCatalogo() { ID = 26, Value = "26" },
                    new ItemCatalogo() { ID = 27, Value = "27" },
                    new ItemCatalogo() { ID = 28, Value = "28" },
                    new ItemCatalogo() { ID = 29, Value = "29" },
                    new ItemCatalogo() { ID = 30, Value = "30" },
                    new ItemCatalogo() { ID = 31, Value = "31" },
                    new ItemCatalogo() { ID = 32, Value = "32" },
                    new ItemCatalogo() { ID = 33, Value = "33" },
                    new ItemCatalogo() { ID = 34, Value = "34" },
                    new ItemCatalogo() { ID = 35, Value = "35" },
                    new ItemCatalogo() { ID = 36, Value = "36" },
                    new ItemCatalogo() { ID = 37, Value = "37" },
                    new ItemCatalogo() { ID = 38, Value = "38" },
                    new ItemCatalogo() { ID = 39, Value = "39" },
                    new ItemCatalogo() { ID = 40, Value = "40" },
                    new ItemCatalogo() { ID = 41, Value = "41" },
                    new ItemCatalogo() { ID = 42, Value = "42" },
                    new ItemCatalogo() { ID = 43, Value = "43" },
                    new ItemCatalogo() { ID = 44, Value = "44" },
                    new ItemCatalogo() { ID = 45, Value = "45" },
                    new ItemCatalogo() { ID = 46, Value = "46" },
                    new ItemCatalogo() { ID = 47, Value = "47" },
                    new ItemCatalogo() { ID = 48, Value = "48" },
                    new ItemCatalogo() { ID = 49, Value = "49" },
                    new ItemCatalogo() { ID = 50, Value = "50" },
                    new ItemCatalogo() { ID = 51, Value = "51" },
                    new ItemCatalogo() { ID = 52, Value = "52" },
                    new ItemCatalogo() { ID = 53, Value = "53" },
                    new ItemCatalogo() { ID = 54, Value = "54" },
                    new ItemCatalogo() { ID = 55, Value = "55" },
                    new ItemCatalogo() { ID = 56, Value = "56" },
                    new ItemCatalogo() { ID = 57, Value = "57" }
                };
                // Handed back as ICollection, so callers get Count and enumeration but need a cast
                // to reach the List indexer; Count here is 58.
                return resultado;
            }
        }

        /// <summary>
        /// English list: the same 58 entries as the Spanish one except that ID 0 reads "Select an
        /// option", so an ID stored from either list shows the same number in the other.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en
        {
            // Like the Spanish getter, it keeps nothing between calls and returns a fresh list
            // each time.
            get
            {
                // Raising the range past 57 means adding the same new IDs here as in the Spanish
                // list; otherwise an ID chosen in one language has no entry in the other.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Select an option" },
                    new ItemCatalogo() { ID = 1, Value = "1" },
                    new ItemCatalogo() { ID = 2, Value = "2" },
                    new ItemCatalogo() { ID = 3, Value = "3" },
                    new ItemCatalogo() { ID = 4, Value = "4" },
                    new ItemCatalogo() { ID = 5, Value = "5" },
                    new ItemCatalogo() { ID = 6, Value = "6" },
                    new ItemCatalogo() { ID = 7, Value = "7" },
                    new ItemCatalogo() { ID = 8, Value = "8" },
                    new ItemCatalogo() { ID = 9, Value = "9" },
                    new ItemCatalogo() { ID = 10, Value = "10" },
                    new ItemCatalogo() { ID = 11, Value = "11" },
                    new ItemCatalogo() { ID = 12, Value = "12" },
                    new ItemCatalogo() { ID = 13, Value = "13" },
                    new ItemCatalogo() { ID = 14, Value = "14" },
                    new ItemCatalogo() { ID = 15, Value = "15" },
                    new ItemCatalogo() { ID = 16, Value = "16" },
                    new ItemCatalogo() { ID = 17, Value = "17" },
                    new ItemCatalogo() { ID = 18, Value = "18" },
                    new ItemCatalogo() { ID = 19, Value = "19" },
                    new ItemCatalogo() { ID = 20, Value = "20" },
                    new ItemCatalogo() { ID = 21, Value = "21" },
                    new ItemCatalogo() { ID = 22, Value = "22" },
                    new ItemCatalogo() { ID = 23, Value = "23" },
                    new ItemCatalogo() { ID = 24, Value = "24" },
                    new ItemCatalogo() { ID = 25, Value = "25" },
                    new ItemCatalogo() { ID = 26, Value = "26" },
                    new ItemCatalogo() { ID = 27, Value = "27" },
                    new ItemCatalogo() { ID = 28, Value = "28" },
                    new ItemCatalogo() { ID = 29, Value = "29" },
                    new ItemCatalogo() { ID = 30, Value = "30" },
                    new ItemCatalogo() { ID = 31, Value = "31" },
                    new ItemCatalogo() { ID = 32, Value = "32" },
                    new ItemCatalogo() { ID = 33, Value = "33" },
                    new ItemCatalogo() { ID = 34, Value = "34" },
                    new ItemCatalogo() { ID = 35, Value = "35" },
                    new ItemCatalogo() { ID = 36, Value = "36" },
                    new ItemCatalogo() { ID = 37, Value = "37" },
                    new ItemCatalogo() { ID = 38, Value = "38" },
                    new ItemCatalogo() { ID = 39, Value = "39" },
                    new ItemCatalogo() { ID = 40, Value = "40" },
                    new ItemCatalogo() { ID = 41, Value = "41" },
                    new ItemCatalogo() { ID = 42, Value = "42" },
                    new ItemCatalogo() { ID = 43, Value = "43" },
                    new ItemCatalogo() { ID = 44, Value = "44" },
                    new ItemCatalogo() { ID = 45, Value = "45" },
                    new ItemCatalogo() { ID = 46, Value = "46" },
                    new ItemCatalogo() { ID = 47, Value = "47" },
                    new ItemCatalogo() { ID = 48, Value = "48" },
                    new ItemCatalogo() { ID = 49, Value = "49" },
                    new ItemCatalogo() { ID = 50, Value = "50" },
                    new ItemCatalogo() { ID = 51, Value = "51" },
                    new ItemCatalogo() { ID = 52, Value = "52" },
                    new ItemCatalogo() { ID = 53, Value = "53" },
                    new ItemCatalogo() { ID = 54, Value = "54" },
                    new ItemCatalogo() { ID = 55, Value = "55" },
                    new ItemCatalogo() { ID = 56, Value = "56" },
                    new ItemCatalogo() { ID = 57, Value = "57" }
                 };
                // Count is 58 here too, one placeholder plus 57 numbers, and position again equals
                // ID.
                return resultado;
            }
        }
    }
}
