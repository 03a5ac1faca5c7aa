/*
 * Adds the descripción and riesgo catalogs to the Plus catalog as select lists. Each call creates
 * a new catalog object and passes value, which is -1 when omitted, to that object's inherited
 * GetInfo.
 */
using NorroRo.Common.NoValuables.Catalogos;
using System.Collections.Generic;

namespace NorroRo.Common.NoValuables
{
    public class CatalogoRNV : Plus.CatalogoPlus
    {
        public List<SelectListItem> GetDescripcion(int value = -1)
        {
            return new TB_Cat_Descripcion().GetInfo(value);
        }

        public List<SelectListItem> GetRiesgo(int value = -1)
        {
            return new TB_Cat_Tipo_Riesgo().GetInfo(value);
        }
    }
}
