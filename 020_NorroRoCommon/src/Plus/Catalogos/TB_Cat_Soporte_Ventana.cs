/*
 * Supplies a three-level window support design option list with a placeholder at ID 0, Spanish via
 * catalogo and English via catalogo_en, each getter building a fresh list.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Soporte_Ventana : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // IDs run from 1, no structural design, to 3, design based on regulations; each
                // text opens with its ID.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Seleccione una opción" },
                    new ItemCatalogo() { ID = 1, Value = "1. Sin diseño estructural o artesanal" },
                    new ItemCatalogo() { ID = 2, Value = "2. Con diseño genérico" },
                    new ItemCatalogo() { ID = 3, Value = "3. Con diseño específico (con base a reglamentos)" }
                };
                return resultado;
            }
        }

        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                // English entries use the same IDs and order, so a stored ID resolves to the
                // matching option in either list.
                var resultado = new List<ItemCatalogo>()
                {
                    new ItemCatalogo() { ID = 0, Value = "Select an option" },
                    new ItemCatalogo() { ID = 1, Value = "1. Support without structural or craft design" },
                    new ItemCatalogo() { ID = 2, Value = "2. Support with generic design" },
                    new ItemCatalogo() { ID = 3, Value = "3. Support with specific design" }
                 };
                return resultado;
            }
        }
    }
}
