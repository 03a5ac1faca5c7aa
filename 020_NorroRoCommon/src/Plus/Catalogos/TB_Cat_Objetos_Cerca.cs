/*
 * Supplies a two-answer option list about nearby objects, in Spanish through catalogo and in
 * English through catalogo_en, each built fresh on every read.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Objetos_Cerca : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // The placeholder uses ID 3 because ID 0 is a real answer ("0. No hay objetos");
                // entries are listed as placeholder, then 1, then 0, and callers enumerate them in
                // that order.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 3, Value = "Seleccione una opción" },
                    new ItemCatalogo() { ID = 1, Value = "1. Si hay objetos" },
                    new ItemCatalogo() { ID = 0, Value = "0. No hay objetos" }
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
                    new ItemCatalogo() { ID = 3, Value = "Select an option" },
                    new ItemCatalogo() { ID = 1, Value = "1. There are nearby objects" },
                    new ItemCatalogo() { ID = 0, Value = "0. There are no nearby objects" }
                 };
                return resultado;
            }
        }
    }
}
