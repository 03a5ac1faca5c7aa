using NorroRo.Common.Plus;
using NorroRo.Common.Regulatorio.Catalogos;
using NorroRo.Locale;

namespace NorroRo.Common.Regulatorio
{
	/// <summary>
	/// Detalle del los datos del catalogo.
	/// </summary>
	public class DetalleCatalogoRegulatorio : DetalleCatalogoPlus
	{
		/// <summary>
		/// Descripcion de el dato del daño previo en la fecha de evaluación
		/// </summary>
		public override string GetDaniosPrevios(short? value) => value == null ? CultureHelper.GetValue("Valor_No_Asignado") : new TB_Cat_Danios_Previos().GetInfoValue(value.Value) ;

		/// <summary>
		/// Descripcion del dato del Estado
		/// </summary>
		/// <param name="value">Estado</param>
		/// <returns></returns>
		public string GetEstado(int value) => new TB_Cat_Estados().GetInfoValue(value);

		/// <summary>
		/// Descripcion del dato del primer riesgo hidro
		/// </summary>
		/// <param name="value">Primer riesgo hidrometeorológico</param>
		/// <returns></returns>
		public string GetPrimerRiesgoH(int value) => new TB_Cat_TipoPrimerRiesgoH().GetInfoValue(value);

		/// <summary>
		/// Descripcion del dato de la Rugosidad
		/// </summary>
		public string GetRugosidad(int value = -1) => new TB_Cat_Rugosidad().GetInfoValue(value);

		/// <summary>
		/// Descripcion del dato del uso del inmueble hidro
		/// </summary>
		public string GetUsoInmueble_Hidro(int value = -1) => new TB_Cat_Uso_Inmueble_Hidro().GetInfoValue(value);
	}
}
