/*
 * Supplies the catalog of the 32 Mexican states as two lists, Spanish and English, that override
 * those of CatalogoNorroRo. CatalogoRegulatorio.GetEstados and
 * DetalleCatalogoRegulatorio.GetEstado each create a new instance per call and read it through the
 * inherited GetInfo and GetInfoValue. The CLAVE_ESTADO field of TB_Inciso_Importacion holds an int
 * from this range. Each list is rebuilt on every read, so nothing is cached or shared between
 * calls.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Regulatorio.Catalogos
{
	/// <summary>
	/// Estados de la República mexicana.
	/// </summary>
	public class TB_Cat_Estados : CatalogoNorroRo
	{
		/// <summary>
		/// IDs run from 1 to 32 and each text starts with its own ID; for example, ID 9 reads "9.
		/// Ciudad de México". ID 0 is the prompt, so a real state is always above 0. The ID 12 text
		/// ends with a space, so code that matches on text must keep it. The trailing comma after
		/// the last item is allowed in a C# collection initializer.
		/// </summary>
		public override ICollection<ItemCatalogo> catalogo { get => new List<ItemCatalogo>() {
					new ItemCatalogo(){ ID =  0, Value = "Seleccione un dato"},
					new ItemCatalogo(){ ID =  1, Value = "1. Aguascalientes"},
					new ItemCatalogo(){ ID =  2, Value = "2. Baja California"},
					new ItemCatalogo(){ ID =  3, Value = "3. Baja Calif. Sur"},
					new ItemCatalogo(){ ID =  4, Value = "4. Campeche"}	,			
					new ItemCatalogo(){ ID =  5, Value = "5. Coahuila"},
					new ItemCatalogo(){ ID =  6, Value = "6. Colima"},
					new ItemCatalogo(){ ID =  7, Value = "7. Chiapas"},
					new ItemCatalogo(){ ID =  8, Value = "8. Chihuahua"},
					new ItemCatalogo(){ ID =  9, Value = "9. Ciudad de México"},
					new ItemCatalogo(){ ID = 10, Value = "10. Durango"},
					new ItemCatalogo(){ ID = 11, Value = "11. Guanajuato"},
					new ItemCatalogo(){ ID = 12, Value = "12. Guerrero "},
					new ItemCatalogo(){ ID = 13, Value = "13. Hidalgo"},
					new ItemCatalogo(){ ID = 14, Value = "14. Jalisco"},
					new ItemCatalogo(){ ID = 15, Value = "15. México"},
					new ItemCatalogo(){ ID = 16, Value = "16. Michoacán"},
					new ItemCatalogo(){ ID = 17, Value = "17. Morelos"},
					new ItemCatalogo(){ ID = 18, Value = "18. Nayarit"},
					new ItemCatalogo(){ ID = 19, Value = "19. Nuevo León"},
					new ItemCatalogo(){ ID = 20, Value = "20. Oaxaca"},
					new ItemCatalogo(){ ID = 21, Value = "21. Puebla"},
					new ItemCatalogo(){ ID = 22, Value = "22. Querétaro"},
					new ItemCatalogo(){ ID = 23, Value = "23. Quintana Roo"},
					new ItemCatalogo(){ ID = 24, Value = "24. San Luis Potosí"},
					new ItemCatalogo(){ ID = 25, Value = "25. Sinaloa"},
					new ItemCatalogo(){ ID = 26, Value = "26. Sonora"},
					new ItemCatalogo(){ ID = 27, Value = "27. Tabasco"},
					new ItemCatalogo(){ ID = 28, Value = "28. Tamaulipas"},
					new ItemCatalogo(){ ID = 29, Value = "29. Tlaxcala"},
					new ItemCatalogo(){ ID = 30, Value = "30. Veracruz"},
					new ItemCatalogo(){ ID = 31, Value = "31. Yucatán"},
					new ItemCatalogo(){ ID = 32, Value = "32. Zacatecas"},
		}; }
		/// <summary>
		/// Holds the same IDs and names as the Spanish list and changes only the ID 0 prompt. An
		/// edit to one list must be repeated here, or a stored ID would show a different state
		/// depending on the language.
		/// </summary>
		public override ICollection<ItemCatalogo> catalogo_en { get => new List<ItemCatalogo>() {
					new ItemCatalogo(){ ID =  0, Value = "Select an option"},
					new ItemCatalogo(){ ID =  1, Value = "1. Aguascalientes"},
					new ItemCatalogo(){ ID =  2, Value = "2. Baja California"},
					new ItemCatalogo(){ ID =  3, Value = "3. Baja Calif. Sur"},
					new ItemCatalogo(){ ID =  4, Value = "4. Campeche"}	,			
					new ItemCatalogo(){ ID =  5, Value = "5. Coahuila"},
					new ItemCatalogo(){ ID =  6, Value = "6. Colima"},
					new ItemCatalogo(){ ID =  7, Value = "7. Chiapas"},
					new ItemCatalogo(){ ID =  8, Value = "8. Chihuahua"},
					new ItemCatalogo(){ ID =  9, Value = "9. Ciudad de México"},
					new ItemCatalogo(){ ID = 10, Value = "10. Durango"},
					new ItemCatalogo(){ ID = 11, Value = "11. Guanajuato"},
					new ItemCatalogo(){ ID = 12, Value = "12. Guerrero "},
					new ItemCatalogo(){ ID = 13, Value = "13. Hidalgo"},
					new ItemCatalogo(){ ID = 14, Value = "14. Jalisco"},
					new ItemCatalogo(){ ID = 15, Value = "15. México"},
					new ItemCatalogo(){ ID = 16, Value = "16. Michoacán"},
					new ItemCatalogo(){ ID = 17, Value = "17. Morelos"},
					new ItemCatalogo(){ ID = 18, Value = "18. Nayarit"},
					new ItemCatalogo(){ ID = 19, Value = "19. Nuevo León"},
					new ItemCatalogo(){ ID = 20, Value = "20. Oaxaca"},
					new ItemCatalogo(){ ID = 21, Value = "21. Puebla"},
					new ItemCatalogo(){ ID = 22, Value = "22. Querétaro"},
					new ItemCatalogo(){ ID = 23, Value = "23. Quintana Roo"},
					new ItemCatalogo(){ ID = 24, Value = "24. San Luis Potosí"},
					new ItemCatalogo(){ ID = 25, Value = "25. Sinaloa"},
					new ItemCatalogo(){ ID = 26, Value = "26. Sonora"},
					new ItemCatalogo(){ ID = 27, Value = "27. Tabasco"},
					new ItemCatalogo(){ ID = 28, Value = "28. Tamaulipas"},
					new ItemCatalogo(){ ID = 29, Value = "29. Tlaxcala"},
					new ItemCatalogo(){ ID = 30, Value = "30. Veracruz"},
					new ItemCatalogo(){ ID = 31, Value = "31. Yucatán"},
					new ItemCatalogo(){ ID = 32, Value = "32. Zacatecas"},
		}; }
	}
}
