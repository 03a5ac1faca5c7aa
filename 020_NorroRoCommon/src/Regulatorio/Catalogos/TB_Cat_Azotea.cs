/*
 * Supplies the rooftop catalog as a Spanish list and an English list that override those of
 * CatalogoNorroRo. Both lists share IDs 0 to 2, with 0 as the prompt, so a stored ID reads the
 * same in either language.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Regulatorio.Catalogos
{
	/// <summary>
	/// Tipos de azoteas
	/// </summary>
	public class TB_Cat_Azotea : CatalogoNorroRo
	{
		public override ICollection<ItemCatalogo> catalogo { get => new List<ItemCatalogo>() {
					new ItemCatalogo(){ ID = 0, Value = "Seleccione una opción"},
					new ItemCatalogo(){ ID = 1, Value = "1. Si tiene objetos"},
					new ItemCatalogo(){ ID = 2, Value = "2. No tiene objetos"}
		}; }
		public override ICollection<ItemCatalogo> catalogo_en { get => new List<ItemCatalogo>() {
					new ItemCatalogo(){ ID = 0, Value = "Select an option"},
					new ItemCatalogo(){ ID = 1, Value = "1. Yes, there are objects which might fall off"},
					new ItemCatalogo(){ ID = 2, Value = "2. No, there are not objects which might fall off"}
		}; }
	}
}
