/*
 * Supplies a 35-entry lookup of construction types whose Value codes start with SPer_, exposed as
 * two lists of ItemCatalogo through the catalogo and catalogo_en overrides of CatalogoNorroRo.
 * Each entry pairs an integer ID, a code in Value and a Spanish label in Description. Both
 * properties build their lists anew on every read, so nothing is cached between calls and a
 * caller's edits to a returned list never reach later reads. The codes fall into families, each
 * numbered from 01: Industrial, LosaPlana, Madera, Muros, Panel and Porticos.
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
    public class TB_Cat_Tipo_Construccion_Peru : CatalogoNorroRo
    {
        /// <summary>
        /// ID 0 is a prompt entry with Value "0". IDs 1 to 34 run without gaps, so each ID equals
        /// its list index. Each family sits in a contiguous ID block, so a code's ID is its family
        /// offset plus its suffix. Industrial_n has ID n (1 to 7). LosaPlana_01 is 8 and Madera_01
        /// is 9. Muros_n has ID n + 9, so Muros_07 gives 16 and Muros_20 gives 29. Panel_01 is 30,
        /// and Porticos_n has ID n + 30, so Porticos_04 gives 34. Inserting an entry mid-list
        /// shifts every later ID, so new codes go at the end unless both lists are renumbered
        /// together.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo =>

                new List<ItemCatalogo>()
                {
                    new ItemCatalogo { ID = 0, Value = "0", Description = "Seleccione una opción" },
                    new ItemCatalogo{ ID = 1, Value = "SPer_Industrial_01", Description = "Industrial con muros de concreto reforzado." },
                    new ItemCatalogo{ ID = 2, Value = "SPer_Industrial_02", Description = "Industrial con columnas y muros de concreto reforzado." },
                    new ItemCatalogo{ ID = 3, Value = "SPer_Industrial_03", Description = "Industrial con columnas de acero y muros de concreto reforzado." },
                    new ItemCatalogo{ ID = 4, Value = "SPer_Industrial_04", Description = "Industrial con pórticos de concreto reforzado arriostrados." },
                    new ItemCatalogo{ ID = 5, Value = "SPer_Industrial_05", Description = "Industrial con pórticos de concreto reforzado no arriostrados." },
                    new ItemCatalogo{ ID = 6, Value = "SPer_Industrial_06", Description = "Industrial con pórticos de acero arriostrados." },
                    new ItemCatalogo{ ID = 7, Value = "SPer_Industrial_07", Description = "Industrial con pórticos de acero no arriostrados." },
                    new ItemCatalogo{ ID = 8, Value = "SPer_LosaPlana_01", Description = "Columnas y losas planas de concreto." },
                    new ItemCatalogo{ ID = 9, Value = "SPer_Madera_01", Description = "Estructura de madera." },
                    new ItemCatalogo{ ID = 10, Value = "SPer_Muros_01", Description = "Muros de concreto reforzado." },
                    new ItemCatalogo{ ID = 11, Value = "SPer_Muros_02", Description = "Muros de albañilería armada con bloques de concreto." },
                    new ItemCatalogo{ ID = 12, Value = "SPer_Muros_03", Description = "Muros de albañilería armada con ladrillos cerámicos industriales." },
                    new ItemCatalogo{ ID = 13, Value = "SPer_Muros_04", Description = "Muros de albañilería confinada con bloques de concreto." },
                    new ItemCatalogo{ ID = 14, Value = "SPer_Muros_05", Description = "Muros de albañilería confinada con ladrillos cerámicos industriales." },
                    new ItemCatalogo{ ID = 15, Value = "SPer_Muros_06", Description = "Muros de albañilería confinada con ladrillos cerámicos artesanales." },
                    new ItemCatalogo{ ID = 16, Value = "SPer_Muros_07", Description = "Muros y pórticos de concreto reforzado." },
                    new ItemCatalogo{ ID = 17, Value = "SPer_Muros_08", Description = "Muros de concreto reforzado y pórticos de acero." },
                    new ItemCatalogo{ ID = 18, Value = "SPer_Muros_09", Description = "Muros de albañilería armada con bloques de concreto y pórticos de concreto." },
                    new ItemCatalogo{ ID = 19, Value = "SPer_Muros_10", Description = "Muros de albañilería armada con ladrillos cerámicos industriales y pórticos de concreto." },
                    new ItemCatalogo{ ID = 20, Value = "SPer_Muros_11", Description = "Muros de albañilería confinada con bloques de concreto y pórticos de concreto." },
                    new ItemCatalogo{ ID = 21, Value = "SPer_Muros_12", Description = "Muros de albañilería confinada con ladrillos cerámicos industriales y pórticos de concreto." },
                    new ItemCatalogo{ ID = 22, Value = "SPer_Muros_13", Description = "Muros de albañilería confinada con ladrillos cerámicos artesanales y pórticos de concreto." },
                    new ItemCatalogo{ ID = 23, Value = "SPer_Muros_14", Description = "Muros de albañilería armada con bloques de concreto y pórticos de acero." },
                    new ItemCatalogo{ ID = 24, Value = "SPer_Muros_15", Description = "Muros de albañilería armada con ladrillos cerámicos industriales y pórticos de acero." },
                    new ItemCatalogo{ ID = 25, Value = "SPer_Muros_16", Description = "Muros de albañilería confinada con bloques de concreto y pórticos de acero." },
                    new ItemCatalogo{ ID = 26, Value = "SPer_Muros_17", Description = "Muros de albañilería confinada con ladrillos cerámicos industriales y pórticos de acero." },
                    new ItemCatalogo{ ID = 27, Value = "SPer_Muros_18", Description = "Muros de albañilería confinada con ladrillos cerámicos artesanales y pórticos de acero." },
                    new ItemCatalogo{ ID = 28, Value = "SPer_Muros_19", Description = "Muros de adobe confinado." },
                    new ItemCatalogo{ ID = 29, Value = "SPer_Muros_20", Description = "Muros de mampostería sin diafragma c/cubierta ligera." },
                    new ItemCatalogo{ ID = 30, Value = "SPer_Panel_01", Description = "Estructura a base de paneles Covintec o equivalente." },
                    new ItemCatalogo{ ID = 31, Value = "SPer_Porticos_01", Description = "Pórticos de concreto reforzado arriostrados."  },
                    new ItemCatalogo{ ID = 32, Value = "SPer_Porticos_02", Description = "Pórticos de concreto reforzado no arriostrados." },
                    new ItemCatalogo{ ID = 33, Value = "SPer_Porticos_03", Description = "Pórticos de acero arriostrados." },
                    new ItemCatalogo{ ID = 34, Value = "SPer_Porticos_04", Description = "Pórticos de acero no arriostrados." }
                };

        /// <summary>
        /// Repeats catalogo entry for entry, with the same IDs, codes and Spanish Descriptions. The
        /// two lists stay in step only if every change is made to both. Because the text is
        /// identical, choosing between catalogo and catalogo_en doesn't change what a caller gets
        /// for any ID or Value in this catalog.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en =>

                new List<ItemCatalogo>()
                {
                    new ItemCatalogo { ID = 0, Value = "0", Description = "Seleccione una opción" },
                    new ItemCatalogo{ ID = 1, Value = "SPer_Industrial_01", Description = "Industrial con muros de concreto reforzado." },
                    new ItemCatalogo{ ID = 2, Value = "SPer_Industrial_02", Description = "Industrial con columnas y muros de concreto reforzado." },
                    new ItemCatalogo{ ID = 3, Value = "SPer_Industrial_03", Description = "Industrial con columnas de acero y muros de concreto reforzado." },
                    new ItemCatalogo{ ID = 4, Value = "SPer_Industrial_04", Description = "Industrial con pórticos de concreto reforzado arriostrados." },
                    new ItemCatalogo{ ID = 5, Value = "SPer_Industrial_05", Description = "Industrial con pórticos de concreto reforzado no arriostrados." },
                    new ItemCatalogo{ ID = 6, Value = "SPer_Industrial_06", Description = "Industrial con pórticos de acero arriostrados." },
                    new ItemCatalogo{ ID = 7, Value = "SPer_Industrial_07", Description = "Industrial con pórticos de acero no arriostrados." },
                    new ItemCatalogo{ ID = 8, Value = "SPer_LosaPlana_01", Description = "Columnas y losas planas de concreto." },
                    new ItemCatalogo{ ID = 9, Value = "SPer_Madera_01", Description = "Estructura de madera." },
                    new ItemCatalogo{ ID = 10, Value = "SPer_Muros_01", Description = "Muros de concreto reforzado." },
                    new ItemCatalogo{ ID = 11, Value = "SPer_Muros_02", Description = "Muros de albañilería armada con bloques de concreto." },
                    new ItemCatalogo{ ID = 12, Value = "SPer_Muros_03", Description = "Muros de albañilería armada con ladrillos cerámicos industriales." },
                    new ItemCatalogo{ ID = 13, Value = "SPer_Muros_04", Description = "Muros de albañilería confinada con bloques de concreto." },
                    new ItemCatalogo{ ID = 14, Value = "SPer_Muros_05", Description = "Muros de albañilería confinada con ladrillos cerámicos industriales." },
                    new ItemCatalogo{ ID = 15, Value = "SPer_Muros_06", Description = "Muros de albañilería confinada con ladrillos cerámicos artesanales." },
                    new ItemCatalogo{ ID = 16, Value = "SPer_Muros_07", Description = "Muros y pórticos de concreto reforzado." },
                    new ItemCatalogo{ ID = 17, Value = "SPer_Muros_08", Description = "Muros de concreto reforzado y pórticos de acero." },
                    new ItemCatalogo{ ID = 18, Value = "SPer_Muros_09", Description = "Muros de albañilería armada con bloques de concreto y pórticos de concreto." },
                    new ItemCatalogo{ ID = 19, Value = "SPer_Muros_10", Description = "Muros de albañilería armada con ladrillos cerámicos industriales y pórticos de concreto." },
                    new ItemCatalogo{ ID = 20, Value = "SPer_Muros_11", Description = "Muros de albañilería confinada con bloques de concreto y pórticos de concreto." },
                    new ItemCatalogo{ ID = 21, Value = "SPer_Muros_12", Description = "Muros de albañilería confinada con ladrillos cerámicos industriales y pórticos de concreto." },
                    new ItemCatalogo{ ID = 22, Value = "SPer_Muros_13", Description = "Muros de albañilería confinada con ladrillos cerámicos artesanales y pórticos de concreto." },
                    new ItemCatalogo{ ID = 23, Value = "SPer_Muros_14", Description = "Muros de albañilería armada con bloques de concreto y pórticos de acero." },
                    new ItemCatalogo{ ID = 24, Value = "SPer_Muros_15", Description = "Muros de albañilería armada con ladrillos cerámicos industriales y pórticos de acero." },
                    new ItemCatalogo{ ID = 25, Value = "SPer_Muros_16", Description = "Muros de albañilería confinada con bloques de concreto y pórticos de acero." },
                    new ItemCatalogo{ ID = 26, Value = "SPer_Muros_17", Description = "Muros de albañilería confinada con ladrillos cerámicos industriales y pórticos de acero." },
                    new ItemCatalogo{ ID = 27, Value = "SPer_Muros_18", Description = "Muros de albañilería confinada con ladrillos cerámicos artesanales y pórticos de acero." },
                    new ItemCatalogo{ ID = 28, Value = "SPer_Muros_19", Description = "Muros de adobe confinado." },
                    new ItemCatalogo{ ID = 29, Value = "SPer_Muros_20", Description = "Muros de mampostería sin diafragma c/cubierta ligera." },
                    new ItemCatalogo{ ID = 30, Value = "SPer_Panel_01", Description = "Estructura a base de paneles Covintec o equivalente." },
                    new ItemCatalogo{ ID = 31, Value = "SPer_Porticos_01", Description = "Pórticos de concreto reforzado arriostrados."  },
                    new ItemCatalogo{ ID = 32, Value = "SPer_Porticos_02", Description = "Pórticos de concreto reforzado no arriostrados." },
                    new ItemCatalogo{ ID = 33, Value = "SPer_Porticos_03", Description = "Pórticos de acero arriostrados." },
                    new ItemCatalogo{ ID = 34, Value = "SPer_Porticos_04", Description = "Pórticos de acero no arriostrados." }
                };
    }
}
