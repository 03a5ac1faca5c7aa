/*
 * Catalog of policy categories, such as reinsurance from foreign insurers, assets abroad, or
 * assets that cannot be valued with the cited technical bases. It is held as Spanish and English
 * lists of ID and text pairs overriding the CatalogoNorroRo members. ID 0 is a select-an-option
 * prompt, and IDs 1 to 5 carry their number as a prefix. CatalogoRNV.GetRiesgo and
 * DetalleCatalogoRNV.GetRiesgo read it through the inherited GetInfo and GetInfoValue.
 */
using System.Collections.Generic;

namespace NorroRo.Common.NoValuables.Catalogos
{
    public class TB_Cat_Tipo_Riesgo : CatalogoNorroRo
    {
        /// <summary>
        /// Spanish list, rebuilt on every read, so changes made to a returned collection never
        /// reach later reads.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo
        {
            get
            {
                // Six entries with IDs 0 to 5. A new category needs the next ID, the matching
                // number prefix and an entry with the same ID in catalogo_en.
                var catalog = new List<ItemCatalogo>()
                {
                    new ItemCatalogo{ ID= 0, Value ="Seleccione una opción"},
                    new ItemCatalogo{ ID= 1, Value ="1. Pólizas que cubran riesgos de reaseguro tomado de entidades aseguradoras del extranjero."},
                    new ItemCatalogo{ ID= 2, Value ="2. Pólizas que cubran riesgos sobre bienes que se ubiquen en el extranjero."},
                    new ItemCatalogo{ ID= 3, Value ="3. Pólizas que cubran bienes ubicados en territorio nacional, pero que no cuenten con las características de construcción regular que se requieren para que puedan ser valuados con las bases técnicas del Anexo 7.2.1."},
                    new ItemCatalogo{ ID= 4, Value ="4. Pólizas que, aun contando con toda la información sobre los bienes asegurados, sean cubiertas por los seguros de terremoto en condiciones o modalidades especiales que no puedan ser valuadas bajo las bases técnicas del Anexo 7.2.1."},
                    new ItemCatalogo{ ID= 5, Value ="5. Pólizas que amparen bienes en territorio nacional, que sean aseguradas en condiciones tales que se carezca de la información mínima necesaria para permitir la correcta aplicación de las bases técnicas del Anexo 7.2.1."},
                };
                return catalog;
            }
        }
        /// <summary>
        /// English list with the same IDs as catalogo, also rebuilt on every read.
        /// </summary>
        public override ICollection<ItemCatalogo> catalogo_en
        {
            get
            {
                // Each ID translates the Spanish entry with the same ID. For example, ID 2 covers
                // assets located abroad in both lists.
                var catalog = new List<ItemCatalogo>()
                {
                    new ItemCatalogo{ ID= 0, Value ="Select an option"},
                    new ItemCatalogo{ ID= 1, Value ="1. Policies that cover reinsurance risks taken from foreign insurance companies."},
                    new ItemCatalogo{ ID= 2, Value ="2. Policies that cover risks on assets located abroad."},
                    new ItemCatalogo{ ID= 3, Value ="3. Policies that cover goods located in the national territory, but that do not have the characteristics of regular construction that are required so that they can be valued with the technical bases of Annex 7.2.1."},
                    new ItemCatalogo{ ID= 4, Value ="4. Policies that, even with all the information on the insured assets, are covered by earthquake insurance under special conditions or modalities that cannot be valued under the technical bases of Annex 7.2.1."},
                    new ItemCatalogo{ ID= 5, Value ="5. Policies that cover assets in national territory, which are insured under conditions such that the minimum information necessary to allow the correct application of the technical bases of Annex 7.2.1."},
                };
                return catalog;
            }
        }
    }
}
