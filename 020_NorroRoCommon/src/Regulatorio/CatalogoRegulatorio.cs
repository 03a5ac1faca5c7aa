using NorroRo.Common.Plus;
using NorroRo.Common.Regulatorio.Catalogos;
using System.Collections.Generic;

namespace NorroRo.Common.Regulatorio
{
	/// <summary>
	/// Catalogo de datos complemetarios para el sistema regulatorio
	/// </summary>
	public class CatalogoRegulatorio : CatalogoPlus
	{
		/// <summary>
		/// Se devuelven los tipos de primer riesgo del hidro.
		/// </summary>
		public List<SelectListItem> GetPrimerRiesgoH(int value = -1) => new TB_Cat_TipoPrimerRiesgoH().GetInfo(value);

		/// <summary>
		/// Se devuelven los estados de la república mexicana.
		/// </summary>
		public List<SelectListItem> GetEstados(int value = -1) => new TB_Cat_Estados().GetInfo(value);

		/// <summary>
		/// Se devuelven los daños previos a la fecha de evaluacion régimen regulatorio.
		/// </summary>
		public override List<SelectListItem> GetDaniosPrevios(int value = -1) => new TB_Cat_Danios_Previos().GetInfo(value);

		/// <summary>
		/// Se devuelven los tipos de rugosidad.
		/// </summary>
		/// <param name="value"></param>
		/// <returns></returns>
		public List<SelectListItem> GetRugosidad(int value = -1) => new TB_Cat_Rugosidad().GetInfo(value);

		/// <summary>
		/// Se devuelven los tipos de uso del inmueble.
		/// </summary>
		public List<SelectListItem> GetUsoInmueble_Hidro(int value = -1) => new TB_Cat_Uso_Inmueble_Hidro().GetInfo(value);

		/// <summary>
		/// Se devuelven los tipos de contrucción en el caso hidrometeorologico.
		/// </summary>
		public string GetConstruccionHidroRegulatorio(int value) => new Plus.Catalogos.TB_Cat_Tipo_Construccion_Hidro().GetInfoValueId(value);
	}
}
