/*
 * Extends the Plus detail catalog with lookups that turn one descripción or riesgo code into its
 * text, using the inherited GetInfoValue of a newly created catalog.
 */
using NorroRo.Common.NoValuables.Catalogos;

namespace NorroRo.Common.NoValuables
{
    public class DetalleCatalogoRNV : Plus.DetalleCatalogoPlus
    {
        public string GetDescripcion(int value)
        {
            return new TB_Cat_Descripcion().GetInfoValue(value);
        }

        public string GetRiesgo(int value)
        {
            return new TB_Cat_Tipo_Riesgo().GetInfoValue(value);
        }
    }
}
