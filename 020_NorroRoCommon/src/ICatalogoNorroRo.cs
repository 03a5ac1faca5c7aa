using System.Collections.Generic;

namespace NorroRo.Common
{
    /// <summary>
    /// Declares catalog lookups: list queries keyed by a string (default "") or an int (default 0),
    /// and single-value lookups by int, string or id.
    /// </summary>
    public interface ICatalogoNorroRo
    {
        List<SelectListItem> GetInfo_(string option = "");

        List<SelectListItem> GetInfo(int option = 0);
        string GetInfoValue(int opcion);
        string GetInfoValue(string opcion);
        string GetInfoValueId(int id);


    }
}
