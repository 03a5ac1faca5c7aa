/*
 * Serves a region-specific option list keyed by Spanish Value strings, with the display text in
 * Description chosen by UI culture. The REGION set by the constructor picks the list; only region
 * 52 is handled, and any other value makes both GetInfoValue and GetInfo_ throw
 * NotImplementedException. GetInfoValue maps a stored value to its label, while GetInfo_ turns the
 * list into SelectListItem entries and marks the one matching the given option.
 */
#region

using NorroRo.Locale;
using System.Collections.Generic;
using System.Linq;

#endregion

namespace NorroRo.Common.Plus.Catalogos
{
    // ReSharper disable once IdentifierTypo
    public class TB_Cat_Giros : CatalogoNorroRo
    {
        /// <summary>
        /// REGION is not checked here; an unsupported region only fails later, when GetInfoValue or
        /// GetInfo_ runs.
        /// </summary>
        public TB_Cat_Giros(int rEGION)
        {
            REGION = rEGION;
        }

        public int REGION { get; set; }


        public override string GetInfoValue(string opcion)
        {
            // Only the exact culture name es-MX gets the Spanish labels; any other culture,
            // including other Spanish ones such as es-ES, falls back to English. Example: under
            // en-US with REGION 52, catalogo_en_MX is used.
            var info_ = this.REGION switch
            {
                52 => CultureHelper.GetCurrentUICultureName() == "es-MX" ? catalogo_MX : catalogo_en_MX,
                _ => throw new System.NotImplementedException("REGION NO IMPLEMENTADA"),
            };
            // Matching is on Value, which is the same Spanish key in both lists, so a value stored
            // under one culture is found under the other; for example, Hipotecaria returns
            // Hypothecate under an English culture.
            var val_ = info_.FirstOrDefault(i => i.Value == opcion);
            // An unknown or null option yields an empty string instead of throwing, since no entry
            // has a null Value.
            if (val_ == null) return "";

            // Runs the same search again and returns the Description of the first entry whose
            // Value matches.
            return info_.FirstOrDefault(i => i.Value == opcion).Description;
        }

        public override List<SelectListItem> GetInfo_(string option = "")
        {
            var i = new List<SelectListItem>();
            // Assigns the chosen list to the inherited catalogo property and then iterates it
            // through that property; the region check throws here, before any item is built.
            this.catalogo = this.REGION switch
            {
                52 => CultureHelper.GetCurrentUICultureName() == "es-MX" ? catalogo_MX : catalogo_en_MX,
                _ => throw new System.NotImplementedException("REGION NO IMPLEMENTADA"),
            };
            foreach (var cat in this.catalogo)
            {
                // Value carries the stored key and Text the culture-specific label; Selected is
                // set only on an exact, case-sensitive match with option, so the default empty
                // option selects nothing because no entry has an empty Value.
                i.Add(new SelectListItem{
                    Value = cat.Value,
                    Text = cat.Description,
                    Selected = cat.Value == option
                });
            }
            // Items come out in catalog order, prompt first.
            return i;
        }

        /// <summary>
        /// A new list is built on each read; GetInfoValue and GetInfo_ pick this one under the
        /// es-MX culture.
        /// </summary>
        public ICollection<ItemCatalogo> catalogo_MX
        {
            get
            {
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        // The prompt uses Value 0, so calling GetInfo_ with option 0 preselects
                        // it.
                        ID = 0,
                        Value = "0",
                        Description = "Seleccione una opción"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "Residencial",
                        Description = "Residencial"
                    },
                    new()
                    {
                        ID = 2,
                        Value = "Comercial",
                        Description = "Comercial"
                    },
                    new()
                    {
                        ID = 3,
                        Value = "Industrial",
                        Description = "Industrial"
                    },
                    new()
                    {
                        ID = 4,
                        Value = "Hotel",
                        Description = "Hotel"
                    },
                    new()
                    {
                        ID = 5,
                        Value = "Hipotecaria",
                        Description = "Hipotecaria"
                    },
                };
            }
        }
        /// <summary>
        /// Mirrors catalogo_MX entry for entry; only Description is translated, so IDs and Values
        /// stay identical across cultures.
        /// </summary>
        public ICollection<ItemCatalogo> catalogo_en_MX
        {
            get
            {
                return new List<ItemCatalogo>
                {
                    new()
                    {
                        ID = 0,
                        Value = "0",
                        Description = "Select an option"
                    },
                    new()
                    {
                        ID = 1,
                        Value = "Residencial",
                        Description = "Residential"
                    },
                    new()
                    {
                        ID = 2,
                        Value = "Comercial",
                        Description = "Commercial"
                    },
                    new()
                    {
                        ID = 3,
                        Value = "Industrial",
                        Description = "Industrial"
                    },
                    new()
                    {
                        ID = 4,
                        Value = "Hotel",
                        Description = "Hotel"
                    },
                    new()
                    {
                        ID = 5,
                        Value = "Hipotecaria",
                        Description = "Hypothecate"
                    },
                };
            }
        }
    }
}
