/*
 * Supplies a two-answer option list about overloading, Spanish via catalogo and English via
 * catalogo_en, each a new list per read.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Sobrepeso : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // The placeholder takes ID 3 because ID 0 means "No tiene sobrepeso"; it is the
                // only entry here with DefaultSelected set to true, and the English list sets it
                // the same way.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 3, Value = "Seleccione una opción",  DefaultSelected=true },
                    new ItemCatalogo() { ID = 0, Value = "No tiene sobrepeso" },
                    new ItemCatalogo() { ID = 1, Value = "Tiene sobrepeso" }
                };
                return resultado;
            }
        }

        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 3, Value = "Select an option", DefaultSelected=true },
                    new ItemCatalogo() { ID = 0, Value = "The structure of the asset is not being overloaded" },
                    new ItemCatalogo() { ID = 1, Value = "The structure of the asset is being overloaded" }

                 };
                return resultado;
            }
        }
    }
}
