/*
 * Maps a TIPO_CARTERA to a catalogue object and turns catalogue rows into option lists or single
 * text lookups. CatalogosFactory builds either the list or the detail variant for each portfolio
 * type. CatalogoNorroRo keeps a Spanish and an English row collection and picks one by the current
 * UI culture on every call, so a culture change takes effect at once. ItemCatalogo is the row
 * shape. SelectListItem and SelectListGroup are the option shapes the GetInfo methods return.
 */
using System.Collections.Generic;
using System.Linq;
using NorroRo.Common.Cumulos;
using NorroRo.Common.NoValuables;
using NorroRo.Common.Plus;
using NorroRo.Common.Regulatorio;

namespace NorroRo.Common
{
    public class CatalogosFactory
    {
        /// <summary>
        /// Each of the four known types gets its own class; any other value returns null, so
        /// callers must check before use.
        /// </summary>
        public static ICatalogo GetCatalogo(TIPO_CARTERA tipoCartera)
        {
            switch (tipoCartera)
            {
                case TIPO_CARTERA.ACTUALIZADA:
                    return new NorroRo.Common.Plus.CatalogoPlus();
                case TIPO_CARTERA.REGULATORIA:
                    return new NorroRo.Common.Regulatorio.CatalogoRegulatorio();
                case TIPO_CARTERA.CUMULOS:
                    return new NorroRo.Common.Cumulos.CatalogoCumulo();
                case TIPO_CARTERA.RNV:
                    return new NorroRo.Common.NoValuables.CatalogoRNV();
                default: 
                    return null;
            }
            
        }
        /// <summary>
        /// Same mapping as GetCatalogo but to the detail classes, again null for an unmapped type.
        /// </summary>
        public static ICatalogo GetDetalleCatalogo(TIPO_CARTERA tipoCartera)
        {
            switch (tipoCartera)
            {
                case TIPO_CARTERA.ACTUALIZADA:
                    return new NorroRo.Common.Plus.DetalleCatalogoPlus();
                case TIPO_CARTERA.REGULATORIA:
                    return new NorroRo.Common.Regulatorio.DetalleCatalogoRegulatorio();
                case TIPO_CARTERA.CUMULOS:
                    return new NorroRo.Common.Cumulos.DetalleCatalogoCumulo();                
                case TIPO_CARTERA.RNV:
                    return new NorroRo.Common.NoValuables.DetalleCatalogoRNV();
                default:
                    return null;
            }
        }
    }

    public abstract class CatalogoNorroRo : ICatalogoNorroRo
    {
        public virtual ICollection<ItemCatalogo> catalogo { get; set; }
        public virtual ICollection<ItemCatalogo> catalogo_en { get; set; }

        /// <summary>
        /// Uses Value as the option value and Description as its text. An item is selected only on
        /// an exact string match, so the default empty option selects only items whose Value is
        /// empty.
        /// </summary>
        public virtual List<SelectListItem> GetInfo_(string option = "")
        {
            var lstObjReturn = new List<SelectListItem>();
            // Only the exact name es-MX picks catalogo here, so es-ES falls to catalogo_en, while
            // the other methods take any culture containing "es-".
            var cat = NorroRo.Locale.CultureHelper.GetCurrentUICultureName() == "es-MX" ? catalogo : catalogo_en;
            // A null collection for the chosen culture throws here.
            foreach (ItemCatalogo row in cat)
            {
                lstObjReturn.Add(new SelectListItem()
                {
                    Value = row.Value,
                    Text = row.Description,
                    Selected = row.Value == option
                });
            }
            return lstObjReturn;
        }

        /// <summary>
        /// Uses ID as the option value and Value as its text. The default -1 means no choice was
        /// given, so rows flagged DefaultSelected are selected. With option 3, only the row with ID
        /// 3 is selected and the DefaultSelected flags are ignored.
        /// </summary>
        public virtual List<SelectListItem> GetInfo(int option = -1)
        {
            var lstObjReturn = new List<SelectListItem>();
            // For example, es-ES and es-MX both pick catalogo, while en-US picks catalogo_en.
            var cat = NorroRo.Locale.CultureHelper.GetCurrentUICultureName().Contains("es-") ? catalogo : catalogo_en;
            foreach (ItemCatalogo row in cat)
            {
                lstObjReturn.Add(new SelectListItem()
                {
                    Value = row.ID.ToString(),
                    Text = row.Value,
                    Selected = (row.DefaultSelected && option == -1) || row.ID == option
                });
            }
            return lstObjReturn;
        }

        /// <summary>
        /// Returns the Value of the first row with this ID. A missing ID gives the localized
        /// Valor_No_Asignado text instead of an empty string.
        /// </summary>
        public virtual string GetInfoValue(int opcion)
        {
            var cat = NorroRo.Locale.CultureHelper.GetCurrentUICultureName().Contains("es-") ? catalogo : catalogo_en;
            var item = cat.FirstOrDefault(i => i.ID == opcion);
            if (item == null) return NorroRo.Locale.CultureHelper.GetValue("Valor_No_Asignado");
            return cat.FirstOrDefault(i => i.ID == opcion).Value;
        }

        /// <summary>
        /// Looks the row up by Value and returns its Description. An unknown Value gives "".
        /// </summary>
        public virtual string GetInfoValue(string opcion)
        {
            var cat = NorroRo.Locale.CultureHelper.GetCurrentUICultureName().Contains("es-") ? catalogo : catalogo_en;
            var item = cat.FirstOrDefault(i => i.Value == opcion);
            if (item == null) return "";
            return cat.FirstOrDefault(i => i.Value == opcion).Description;
        }

        /// <summary>
        /// Same lookup as GetInfoValue(int), but a missing ID gives "".
        /// </summary>
        public virtual string GetInfoValueId(int id)
        {
            var cat = NorroRo.Locale.CultureHelper.GetCurrentUICultureName().Contains("es-") ? catalogo : catalogo_en;
            var item = cat.FirstOrDefault(i => i.ID == id);
            if (item == null) return "";
            return cat.FirstOrDefault(i => i.ID == id).Value;
        }
    }

    /// <summary>
    /// ID and Value act as lookup keys; Description is the text shown by GetInfo_ and
    /// GetInfoValue(string).
    /// </summary>
    public class ItemCatalogo
    {
        public int ID { get; set; }
        public string Value { get; set; }
        public string Description { get; set; }
        public bool DefaultSelected { get; set; }
    }
    /// <summary>
    /// The GetInfo methods set only Value, Text and Selected; Disabled and Group keep their
    /// defaults.
    /// </summary>
    public class SelectListItem
    {
        public SelectListItem()
        {
        }
        public SelectListItem(string value, string text, bool selected = false)
        {
            Value = value;
            Text = text;
            Selected = selected;
        }
        public bool Disabled { get; set; }

        public SelectListGroup Group { get; set; }

        public bool Selected { get; set; }

        public string Text { get; set; }

        public string Value { get; set; }
    }
    public class SelectListGroup
    {
        public bool Disabled { get; set; }

        public string Name { get; set; }
    }
}
