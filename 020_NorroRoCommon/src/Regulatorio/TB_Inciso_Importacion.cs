using NorroRo.Common.Interfaces;
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common.Regulatorio
{
	/// <summary>
	/// Estructura de datos para la importación de incisos del sistema regulatorio.
	/// </summary>
	public class TB_Inciso_Importacion : Inciso_Importacion
	{
		/// <summary>
		/// INM_VALOR_ASEGURABLE - Valor asegurable del inmueble
		/// </summary>
		[Display(Name = "INM_VALOR_ASEGURABLE", Description = "INM_VALOR_ASEGURABLE_D")]
		public double INM_VALOR_ASEGURABLE { get; set; }

		/// <summary>
		/// CONT_VALOR_ASEGURABLE - Valor de contenidos
		/// </summary>
		[Display(Name = "CONT_VALOR_ASEGURABLE", Description = "CONT_VALOR_ASEGURABLE_D")]
		public double CONT_VALOR_ASEGURABLE { get; set; }

		/// <summary>
		/// CONSEC_VALOR_ASEGURABLE - Valor de Daños consecuenciales
		/// </summary>
		[Display(Name = "CONSEC_VALOR_ASEGURABLE", Description = "CONSEC_VALOR_ASEGURABLE_D")]
		public double CONSEC_VALOR_ASEGURABLE { get; set; }

		/// <summary>
		/// CONVENIO_VALOR_ASEGURABLE - Valor convenio adicional
		/// </summary>
		[Display(Name = "CONVENIO_VALOR_ASEGURABLE", Description = "CONVENIO_VALOR_ASEGURABLE_D")]
		public double CONVENIO_VALOR_ASEGURABLE { get; set; }

		/// <summary>
		/// PORCENTAJE_RETENCION - Porcentaje de retención del asegurado.
		/// </summary>
		[Display(Name = "PORCENTAJE_RETENCION", Description = "PORCENTAJE_RETENCION_D")]
		public double? PORCENTAJE_RETENCION { get; set; }

		/// <summary>
		/// TIPO_PRIMER_RIESGO - Tipo de Primer Riesgo
		/// </summary>
		[StringLength(50)]
		[Display(Name = "TIPO_PRIMER_RIESGO", Description = "TIPO_PRIMER_RIESGO_D")]
		public string TIPO_PRIMER_RIESGO { get; set; }

		/// <summary>
		/// MONTO_PRIMER_RIESGO - monto o suma asegurada del primer riesgo
		/// </summary>
		[Display(Name = "MONTO_PRIMER_RIESGO", Description = "MONTO_PRIMER_RIESGO_D")]
		public double? MONTO_PRIMER_RIESGO { get; set; }

		/// <summary>
		/// COMB_LIMITE_MAXIMO
		/// </summary>
		[Display(Name = "COMB_LIMITE_MAXIMO", Description = "COMB_LIMITE_MAXIMO_D")]
		public double? COMB_LIMITE_MAXIMO { get; set; }

		/// <summary>
		/// INM_LIMITE_MAXIMO - Límite máximo de indemnización del inmueble.
		/// </summary>
		[Display(Name = "INM_LIMITE_MAXIMO", Description = "INM_LIMITE_MAXIMO_D")]
		public double? INM_LIMITE_MAXIMO { get; set; }

		/// <summary>
		/// CONT_LIMITE_MAXIMO - Límite máximo de indemnización de los contenidos.
		/// </summary>
		[Display(Name = "CONT_LIMITE_MAXIMO", Description = "CONT_LIMITE_MAXIMO_D")]
		public double? CONT_LIMITE_MAXIMO { get; set; }

		/// <summary>
		/// CONSEC_LIMITE_MAXIMO - Límite máximo de indemnización de daños consecuenciales.
		/// </summary>
		[Display(Name = "CONSEC_LIMITE_MAXIMO", Description = "CONSEC_LIMITE_MAXIMO_D")]
		public double? CONSEC_LIMITE_MAXIMO { get; set; }

		/// <summary>
		/// CONSEC_PERIODO_COBERTURA - Días de Indemnización por Lucro Cesante.
		/// </summary>
		[Display(Name = "CONSEC_PERIODO_COBERTURA", Description = "CONSEC_PERIODO_COBERTURA_D")]
		public short? CONSEC_PERIODO_COBERTURA { get; set; }

		/// <summary>
		/// CONVENIO_LIMITE_MAXIMO - Límite convenido del nivel adicional.
		/// </summary>
		[Display(Name = "CONVENIO_LIMITE_MAXIMO", Description = "CONVENIO_LIMITE_MAXIMO_D")]
		public double? CONVENIO_LIMITE_MAXIMO { get; set; }

		/// <summary>
		/// COMB_DEDUCIBLE
		/// </summary>
		[Display(Name = "COMB_DEDUCIBLE", Description = "COMB_DEDUCIBLE_D")]
		public double? COMB_DEDUCIBLE { get; set; }

		/// <summary>
		/// INM_DEDUCIBLE - Porcentaje del deducible del inmueble
		/// </summary>
		[Display(Name = "INM_DEDUCIBLE", Description = "INM_DEDUCIBLE_D")]
		public double? INM_DEDUCIBLE { get; set; }

		/// <summary>
		/// CONT_DEDUCIBLE
		/// </summary>
		[Display(Name = "CONT_DEDUCIBLE", Description = "CONT_DEDUCIBLE_D")]
		public double? CONT_DEDUCIBLE { get; set; }

		/// <summary>
		/// CONSEC_DEDUCIBLE - Tiempo de deducible para consecuenciales
		/// </summary>
		[Display(Name = "CONSEC_DEDUCIBLE", Description = "CONSEC_DEDUCIBLE_D")]
		public double? CONSEC_DEDUCIBLE { get; set; }

		/// <summary>
		/// CONVENIO_DEDUCIBLE - Deducible del convenio adicional.
		/// </summary>
		[Display(Name = "CONVENIO_DEDUCIBLE", Description = "CONVENIO_DEDUCIBLE_D")]
		public double? CONVENIO_DEDUCIBLE { get; set; }

		/// <summary>
		/// COMB_COASEGURO
		/// </summary>
		[Display(Name = "COMB_COASEGURO", Description = "COMB_COASEGURO_D")]
		public double? COMB_COASEGURO { get; set; }

		/// <summary>
		/// INM_COASEGURO
		/// </summary>
		[Display(Name = "INM_COASEGURO", Description = "INM_COASEGURO_D")]
		public double? INM_COASEGURO { get; set; }

		/// <summary>
		/// CONT_COASEGURO
		/// </summary>
		[Display(Name = "CONT_COASEGURO", Description = "CONT_COASEGURO_D")]
		public double? CONT_COASEGURO { get; set; }

		/// <summary>
		/// CONSEC_COASEGURO - Coaseguro para consecuenciales
		/// </summary>
		[Display(Name = "CONSEC_COASEGURO", Description = "CONSEC_COASEGURO_D")]
		public double? CONSEC_COASEGURO { get; set; }

		/// <summary>
		/// CONVENIO_COASEGURO - Coaseguro del convenio adicional.
		/// </summary>
		[Display(Name = "CONVENIO_COASEGURO", Description = "CONVENIO_COASEGURO_D")]
		public double? CONVENIO_COASEGURO { get; set; }

		/// <summary>
		/// CLAVE_PAIS
		/// </summary>
		[Display(Name = "CLAVE_PAIS")]
		public int CLAVE_PAIS { get; set; }

		/// <summary>
		/// CLAVE_ESTADO
		/// </summary>
		[Display(Name = "CLAVE_ESTADO", Description = "CLAVE_ESTADO_D")]
		public int CLAVE_ESTADO { get; set; }

		/// <summary>
		/// CODIGO_LOCALIZACION
		/// </summary>
		[Display(Name = "CODIGO_LOCALIZACION", Description = "CODIGO_LOCALIZACION_D")]
		public int? CODIGO_LOCALIZACION { get; set; }

		/// <summary>
		/// CODIGO_POSTAL
		/// </summary>
		[Display(Name = "CODIGO_POSTAL", Description = "CODIGO_POSTAL_D")]
		public int? CODIGO_POSTAL { get; set; }

		/// <summary>
		/// LONGITUD
		/// </summary>
		[Display(Name = "LONGITUD", Description = "LONGITUD_D")]
		public double? LONGITUD { get; set; }

		/// <summary>
		/// LATITUD
		/// </summary>
		[Display(Name = "LATITUD", Description = "LATITUD_D")]
		public double? LATITUD { get; set; }

		/// <summary>
		/// PRIMERA_LINEA_MAR
		/// </summary>
		[Display(Name = "PRIMERA_LINEA_MAR", Description = "PRIMERA_LINEA_MAR_D")]
		public short PRIMERA_LINEA_MAR { get; set; }

		/// <summary>
		/// PRIMERA_LINEA_LAGO
		/// </summary>
		[Display(Name = "PRIMERA_LINEA_LAGO", Description = "PRIMERA_LINEA_LAGO_D")]
		public short? PRIMERA_LINEA_LAGO { get; set; }

		/// <summary>
		/// SOBREELEVACION_DESPLANTE
		/// </summary>
		[Display(Name = "SOBREELEVACION_DESPLANTE", Description = "SOBREELEVACION_DESPLANTE_D")]
		public double? SOBREELEVACION_DESPLANTE { get; set; }

		/// <summary>
		/// RUGOSIDAD
		/// </summary>
		[Display(Name = "RUGOSIDAD", Description = "RUGOSIDAD_D")]
		public short? RUGOSIDAD { get; set; }

		/// <summary>
		/// Uso_Inmueble - Uso del inmueble hidrometeorologico
		/// </summary>
		[Display(Name = "Uso_Inmueble", Description = "USO_INMUEBLE_D")]
		public short? USO_INMUEBLE { get; set; }

		/// <summary>
		/// NUM_PISOS
		/// </summary>
		[Display(Name = "NUM_PISOS", Description = "NUM_PISOS_D")]
		public short? NUM_PISOS { get; set; }

		/// <summary>
		/// PISO_UBICACION
		/// </summary>
		[Display(Name = "Piso", Description = "PISO_D")]
		public short? PISO { get; set; }

		/// <summary>
		/// TIPO_CUBIERTA
		/// </summary>
		[Display(Name = "TIPO_CUBIERTA", Description = "TIPO_CUBIERTA_D")]
		public short? TIPO_CUBIERTA { get; set; }

		/// <summary>
		/// FORMA_CUBIERTA  
		/// </summary>
		[Display(Name = "FORMA_CUBIERTA", Description = "FORMA_CUBIERTA_D")]
		public short? FORMA_CUBIERTA { get; set; }

		/// <summary>
		/// IRRE_PLANTA
		/// </summary>
		[Display(Name = "IRRE_PLANTA", Description = "IRRE_PLANTA_D")]
		public short? IRRE_PLANTA { get; set; }

		/// <summary>
		/// OBJETOS_CERCA
		/// </summary>
		[Display(Name = "OBJETOS_CERCA", Description = "OBJETOS_CERCA_D")]
		public short? OBJETOS_CERCA { get; set; }

		/// <summary>
		/// AZOTEA - Azotea, Terraza-Techo-Enladrillado y demás construcciones descubiertas
		/// </summary>
		[Display(Name = "AZOTEA", Description = "AZOTEA_D")]
		public short? AZOTEA { get; set; }

		/// <summary>
		/// TAMANIO_CRISTAL
		/// </summary>
		[Display(Name = "TAMANIO_CRISTAL", Description = "TAMANIO_CRISTAL_D")]
		public short? TAMANIO_CRISTAL { get; set; }

		/// <summary>
		/// TIPO_VENTANAS
		/// </summary>
		[Display(Name = "TIPO_VENTANAS", Description = "TIPO_VENTANAS_D")]
		public short? TIPO_VENTANAS { get; set; }

		/// <summary>
		/// TIPO_DOMOS
		/// </summary>
		[Display(Name = "TIPO_DOMOS", Description = "TIPO_DOMOS_D")]
		public short? TIPO_DOMOS { get; set; }

		/// <summary>
		/// SOPORTE_VENTANA
		/// </summary>
		[Display(Name = "SOPORTE_VENTANA", Description = "SOPORTE_VENTANA_D")]
		public short? SOPORTE_VENTANA { get; set; }

		/// <summary>
		/// PORCENTAJE_CRISTAL_FACHADAS
		/// </summary>
		[Display(Name = "PORCENTAJE_CRISTAL_FACHADAS", Description = "PORCENTAJE_CRISTAL_FACHADAS_D")]
		public short? PORCENTAJE_CRISTAL_FACHADAS { get; set; }

		/// <summary>
		/// PORCENTAJE_DOMOS
		/// </summary>		
		[Display(Name = "PORCENTAJE_DOMOS", Description = "PORCENTAJE_DOMOS_D")]
		public short? PORCENTAJE_DOMOS { get; set; }

		/// <summary>
		/// OTROS_FACHADA
		/// </summary>
		[Display(Name = "OTROS_FACHADA", Description = "OTROS_FACHADA_D")]
		public short? OTROS_FACHADA { get; set; }

		/// <summary>
		/// MUROS_CONTENCION
		/// </summary>
		[Display(Name = "MUROS_CONTENCION", Description = "MUROS_CONTENCION_D")]
		public short? MUROS_CONTENCION { get; set; }

		/// <summary>
		/// CLASE_SISMO
		/// </summary>
		[StringLength(50)]
		[Display(Name = "CLASE_SISMO", Description = "CLASE_SISMO_D")]
		public string CLASE_SISMO { get; set; }

		/// <summary>
		/// ANIO_CONSTRUCCION
		/// </summary>
		[Display(Name = "ANIO_CONSTRUCCION", Description = "ANIO_CONSTRUCCION_D")]
		public short? ANIO_CONSTRUCCION { get; set; }

		/// <summary>
		/// COLUMNAS_CORTAS
		/// </summary>
		[Display(Name = "COLUMNAS_CORTAS", Description = "COLUMNAS_CORTAS_D")]
		public short? COLUMNAS_CORTAS { get; set; }

		/// <summary>
		/// SOBREPESO
		/// </summary>
		[Display(Name = "SOBREPESO", Description = "SOBREPESO_D")]
		public short? SOBREPESO { get; set; }

		/// <summary>
		/// GOLPETEO
		/// </summary>
		[Display(Name = "GOLPETEO", Description = "GOLPETEO_D")]
		public short? GOLPETEO { get; set; }

		/// <summary>
		/// ESQUINA
		/// </summary>
		[Display(Name = "ESQUINA", Description = "ESQUINA_D")]
		public short? ESQUINA { get; set; }

		/// <summary>
		/// IRRE_ELEVACION
		/// </summary>
		[Display(Name = "IRRE_ELEVACION", Description = "IRRE_ELEVACION_D")]
		public short? IRRE_ELEVACION { get; set; }

		/// <summary>
		/// HUNDIMIENTOS
		/// </summary>
		[Display(Name = "HUNDIMIENTOS", Description = "HUNDIMIENTOS_D")]
		public short? HUNDIMIENTOS { get; set; }

		/// <summary>
		/// Daños previos a la fecha de suscripción
		/// </summary>
		[Display(Name = "DANIOS_PREVIOS", Description = "DANIOS_PREVIOS_D")]
		public short? DANIOS_PREVIOS { get; set; }

		/// <summary>
		/// FUE_REPARADO
		/// </summary>
		[Display(Name = "FUE_REPARADO", Description = "FUE_REPARADO_D")]
		public short? FUE_REPARADO { get; set; }

		/// <summary>
		/// FUE_REFORZADO
		/// </summary>
		[Display(Name = "FUE_REFORZADO", Description = "FUE_REFORZADO_D")]
		public short? FUE_REFORZADO { get; set; }

		/// <summary>
		/// ANIO_REFUERZO
		/// </summary>
		[Display(Name = "ANIO_REFUERZO", Description = "ANIO_REFUERZO_D")]
		public int? ANIO_REFUERZO { get; set; }

		/// <summary>
		/// RESERVA
		/// </summary>
		[Display(Name = "RESERVA", Description = "RESERVA_D")]
		public short? RESERVA { get; set; }
	}
}
