/*
 * Supplies the previous-damage catalog in Spanish and English for
 * CatalogoRegulatorio.GetDaniosPrevios and DetalleCatalogoRegulatorio.GetDaniosPrevios, with
 * matching IDs in both lists.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Regulatorio.Catalogos
{
	/// <summary>
	/// Daños previos en la fecha de evaluacion
	/// </summary>
	public class TB_Cat_Danios_Previos : CatalogoNorroRo
	{
		/// <summary>
		/// The prompt takes ID 3 and DefaultSelected because 0 is a real answer: 0 means without
		/// damage and 1 means with damage.
		/// </summary>
		public override ICollection<ItemCatalogo> catalogo { get => new List<ItemCatalogo>(){
					new ItemCatalogo(){ ID = 3, Value = "Seleccione una opción", DefaultSelected = true}, 
					new ItemCatalogo(){ ID = 0, Value = "Inmueble sin daños previos"},
					new ItemCatalogo(){ ID = 1, Value = "Inmueble con daños previos"}
		}; }
		public override ICollection<ItemCatalogo> catalogo_en { get => new List<ItemCatalogo>() {
					new ItemCatalogo(){ ID = 3, Value = "Select an option", DefaultSelected = true},
					new ItemCatalogo(){ ID = 0, Value = "Building without previous damage"},
					new ItemCatalogo(){ ID = 1, Value = "Building with previous damage"}
		}; }
	}
}
