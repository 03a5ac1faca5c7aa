/*
 * Lists the first-risk options in Spanish and English under matching IDs 0 to 2. Each getter
 * returns a newly built list on every read.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Regulatorio.Catalogos
{
    public class TB_Cat_TipoPrimerRiesgoH:CatalogoNorroRo
    {
        #region Propiedades
        /// <summary>
        /// Unlike the other catalogs, ID 0 here is a real answer (no first risk) and not a prompt,
        /// so 0 is a valid stored choice. Its label has no number prefix, unlike the labels of IDs
        /// 1 and 2.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                return new List<ItemCatalogo>()
                {
                    new ItemCatalogo(){ ID = 0, Value = "Sin primer riesgo." },
                    new ItemCatalogo(){ ID = 1, Value = "El límite máximo de responsabilidad es inferior al valor asegurable del edificio y sus contenidos" },
                    new ItemCatalogo(){ ID = 2, Value = "El límite máximo de responsabilidad es inferior al valor asegurable del edificio, sus contenidos y las pérdidas consecuenciales" },
                };
            }
        }
        /// <summary>
        /// Mirrors catalogo by ID; only the language of the text changes.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                return new List<ItemCatalogo>()
                {
                    new ItemCatalogo(){ ID = 0, Value = "Without first risk." },
                    new ItemCatalogo(){ ID = 1, Value = "The maximum limit of liability is less than the insurable value of the building and its contents" },
                    new ItemCatalogo(){ ID = 2, Value = "The maximum limit of liability is less than the insurable value of the building, its contents and the consequential losses" },
                };
            }
        }
        #endregion
    }
}
