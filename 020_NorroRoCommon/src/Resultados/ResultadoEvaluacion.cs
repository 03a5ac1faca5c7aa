/*
 * Carries the totals of one RNV evaluation. These are the insurable, insured and retained values,
 * plus premium, PML, SP, earned and unearned figures in total, retained and GroundUp forms, along
 * with the periods, grouping zones and reserves. Rate properties are derived from these totals on
 * each read and are kept out of database mapping and JSON.
 */
using NorroRo.Common.Evaluacion;
using NorroRo.Locale;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;

namespace NorroRo.Common.Resultados
{
	/// <summary>
	/// Resultado de la evaluacion del RNV.
	/// </summary>
	public class ResultadoEvaluacion
	{

		#region RNV_T
		public string FechaCorte { get; set; }
		public string FechaEvaluacion { get; set; }
		public string Version { get; set; }
		public double ValorAsegurable { get; set; }
		public double ValorAsegurado { get; set; }
		public double ValorRetenido { get; set; }
		public double Prima_Total { get; set; }
		public double Prima_Retenida { get; set; }
		public double Prima_GroundUp { get; set; }
		public double PML_Total { get; set; }
		public double PML_Retenido { get; set; }
		public double PML_GroundUp { get; set; }
		public double SP_Total { get; set; }
		public double SP_Retenido { get; set; }
		public double SP_GroundUp { get; set; }
		public double Devengado_Total { get; set; }
		public double Devengado_Retenido { get; set; }
		public double Devengado_GroundUp { get; set; }
		public double NoDevengado_Total { get; set; }
		public double NoDevengado_Retenido { get; set; }
		public double NoDevengado_GroundUp { get; set; }
		public int RNVRecords { get; set; }
		#endregion



		/// <summary>
		/// Periodos evaluados en el Corte.
		/// </summary>
		public List<Periodo> Periodos { get; set; }

		#region LIST_ZONA

		[NotMapped()]
		[Newtonsoft.Json.JsonIgnore]
		public string CuotaTecnicaTotal
		{
			get
			{
				// Gives the rate per thousand: with Prima_Total 2500 and ValorAsegurable 1000000,
				// 2500 / 1000000 * 1000 = 2.5, shown as 2.5 followed by the localized Al_Millar
				// text. A zero value returns the fixed text Sin Prima, while
				// CuotaTecnicaTotal_Real returns 0 in that case.
				return this.ValorAsegurable != 0 ? $"{Math.Round(this.Prima_Total / this.ValorAsegurable * 1000, 4)}" + $" {CultureHelper.GetValue("Al_Millar")}" : $"Sin Prima";
			}
		}
		[NotMapped()]
		[Newtonsoft.Json.JsonIgnore]
		public string CuotaTecRetenida
		{
			get
			{
				// Applies the same rule on the retained side, dividing Prima_Retenida by
				// ValorRetenido and rounding to four decimals; the number is formatted with the
				// current culture.
				return this.ValorRetenido != 0 ? $"{Math.Round(this.Prima_Retenida / this.ValorRetenido * 1000, 4)}" + $" {CultureHelper.GetValue("Al_Millar")}" : $"Sin Prima";
			}
		}
		/// <summary>
		/// Cuota Técnica Compuesta del Total.
		/// </summary>
		[NotMapped()]
		[Newtonsoft.Json.JsonIgnore]
		public double CuotaTecnicaTotal_Real { get => this.ValorAsegurable != 0 ? Math.Round(this.Prima_Total / this.ValorAsegurable * 1000, 4) : 0; }
		/// <summary>
		/// Cuota Técnica Compuesta del valor retenido.
		/// </summary>
		[NotMapped()]
		[Newtonsoft.Json.JsonIgnore]
		public double CuotaTecRetenida_Real { get => this.ValorRetenido != 0 ? Math.Round(this.Prima_Retenida / this.ValorRetenido * 1000, 4) : 0; }

		#endregion

		/// <summary>
		/// Zonas de agrupación del corte.
		/// </summary>
		public List<Evaluacion.ZonaAgrupacion> ZonaAgrupacion { get; set; }

		/// <summary>
		/// Reserva de riesgos en curso generada por consecuencia.
		/// </summary>
		public List<Reserva> Reservas { get; set; }
	}
}
