/*
 * Supplies a graded Spanish and English scale for how much of the exposed facade and roof area
 * carries certain materials, as a prompt plus four levels. Unlike the yes/no catalogs, the prompt
 * here uses ID 0 and sets no DefaultSelected, and the answer IDs form an ordered scale. IDs and
 * order are the same in both languages.
 */
#region

using System.Collections.Generic;

#endregion

namespace NorroRo.Common.Plus.Catalogos
{
    public class TB_Cat_Fachadas : CatalogoNorroRo
    {
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // Each read builds a new list, so a caller can alter it without affecting the next
                // read.
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        // ID 0 is the prompt, not a level; the levels rise with coverage: 1 is 0%,
                        // 2 is below 20%, 3 is from 20% to 50%, 4 is above 50%. For example,
                        // materials over 35% of the area fall in ID 3.
                        ID = 0,
                        Value = "Seleccione una opción"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "1. No tiene (0% del área expuesta en fachadas y techos)"
                    },
                    new()
                    {
                        ID = 2,
                        Value = "2. Contiene estos materiales solo en algunas partes (menor al 20% del área expuesta en fachadas y techos)"
                    },
                    new()
                    {
                        ID = 3,
                        Value = "3. Contiene estos materiales en muchas áreas (entre el 20% y 50% del área expuesta en fachadas y techos)"
                    },
                    new()
                    {
                        ID = 4,
                        Value = "4. Presencia generalizada (mayor al 50% del área expuesta en fachadas y techos)"
                    },
                };
            }
        }
        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        // Mirrors the Spanish list ID for ID, so code comparing IDs need not know
                        // the language.
                        ID = 0,
                        Value = "Select an option"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "1. There is no presence of such materials (0% of the exposed area in facades and roots)"
                    },
                    new()
                    {
                        ID = 2,
                        Value = "2. There is presence of these materials only in some places (less than 20 % of the exposed area in facades and roofs)"
                    },
                    new()
                    {
                        ID = 3,
                        Value = "3. There is presence of these materials in many areas (between 20% and 50 % of the exposed area in facades and roofs)"
                    },
                    new()
                    {
                        ID = 4,
                        Value = "4. Widespread presence of these materials (greater than 50 % of the exposed area in facades and roofs)"
                    },
                };
            }
        }
    }
}
