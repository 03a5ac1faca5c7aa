using NorroRo.Common.Plus.Catalogos;

namespace NorroRo.Common.Cumulos
{
    /// <summary>
    /// Gives the text of one value in the cumulus catalogues.
    /// </summary>
    public class DetalleCatalogoCumulo : Plus.DetalleCatalogoPlus
    {
        public string GetGiro(string value, int region)
        {
            return new TB_Cat_Giros(region).GetInfoValue(value);
        }
    }
}
