/*
 * Holds one evaluation's summary for display: its ID, currency and portfolio type, eight PML
 * values, and two dictionaries of sums, one general and one hydrometeorological, with all figures
 * already stored as text.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Resultados
{
	public class ResultadosGenerales
	{
		public int EvaluacionId { get; set; }
		public TIPO_MONEDA Moneda { get; set; }

		#region PML

		/// <summary>
		/// Stored as strings, so no arithmetic is done on these values here.
		/// </summary>
		public string Pml_P { get; set; }
		public string Pml_T { get; set; }
		public string Pml_R { get; set; }
		public string Pml_G { get; set; }
		public string Pml_P2 { get; set; }
		public string Pml_T2 { get; set; }
		public string Pml_R2 { get; set; }
		public string Pml_G2 { get; set; }

		#endregion

		/// <summary>
		/// Sumas del Corte General
		/// </summary>
		public Dictionary<string, string> GS { get; set; }
		/// <summary>
		/// Sumas del Corte Hidrometeorológico
		/// </summary>
		public Dictionary<string, string> GH { get; set; }

		public TIPO_CARTERA Tipo_Cartera { get; set; }
	}
}
