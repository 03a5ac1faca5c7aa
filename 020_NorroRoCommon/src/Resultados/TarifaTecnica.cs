/*
 * Holds one flat row of technical tariff figures with no logic: policy and zone text, insurable,
 * insured and retained values, premium and maximum pairs whose names end in _T and _R, a GroundUp
 * value, the RAMO, coordinates and a long identifier.
 */
namespace NorroRo.Common.Resultados
{
	public class TarifaTecnica
	{
		public int TIPO { get; set; }
		public int NUMREG { get; set; }
		public string NUMPOLIZA { get; set; }
		public string ZAGR { get; set; }
		public double ASEGURABLE { get; set; }
		public double ASEGURADA { get; set; }
		public double RETENIDA { get; set; }
		public double PR_T { get; set; }
		public double PR_R { get; set; }
		public double PR_T_AM { get; set; }
		public double PR_R_AM { get; set; }
		public double PR_T_DEV { get; set; }
		public double PR_R_DEV { get; set; }
		public double PR_T_NODEV { get; set; }
		public double PR_R_NODEV { get; set; }
		public double PMAX_T { get; set; }
		public double PMAX_R { get; set; }
		public double GroundUp { get; set; }
		public RAMO RAMO { get; set; }
		public double LATITUD { get; set; }
		public double LONGITUD { get; set; }
		public long IDENTIFICADOR { get; set; }
	}
}
