using NorroRo.Common.Plus.Catalogos;
using System.Collections.Generic;

namespace NorroRo.Common.Cumulos
{
    /// <summary>
    /// Catalogues of cumulus portfolios: those of CatalogoPlus and the business lines (giros) of a
    /// region.
    /// </summary>
    public class CatalogoCumulo : Plus.CatalogoPlus
    {
        public List<SelectListItem> GetGiros(int region, string value = "")
        {
            return new TB_Cat_Giros(region).GetInfo_(value);
        }
    }
}
