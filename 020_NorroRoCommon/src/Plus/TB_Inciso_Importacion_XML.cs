/*
 * Holds one imported item's data as typed, settable properties on top of Inciso_Importacion, with
 * no logic of its own. Amount fields come in groups that repeat a suffix across prefixes:
 * VALOR_ASEGURABLE for INM, CONT, CONSEC and CONVENIO, and LIMITE_MAXIMO, DEDUCIBLE and COASEGURO
 * for those four plus COMB. Location and building features follow, most features as short? codes.
 * Display attributes pair a label key with a description key ending in _D.
 */
#region

using System.ComponentModel.DataAnnotations;
using System.Text.Json.Serialization;
using NorroRo.Common.Interfaces;

#endregion

namespace NorroRo.Common.Plus
{
    public class TB_Inciso_Importacion_XML : Inciso_Importacion
    {
        /// <summary>
        /// The four VALOR_ASEGURABLE amounts are non-nullable doubles, so one left unset reads as 0
        /// rather than null; every property after them is nullable or a string and stays null when
        /// unset.
        /// </summary>
        [Display(Name = "INM_VALOR_ASEGURABLE", Description = "INM_VALOR_ASEGURABLE_D")]
        public double INM_VALOR_ASEGURABLE { get; set; }
        /// <summary>
        /// With no ResourceType on the attribute, DisplayAttribute.GetName and GetDescription
        /// return these key strings unchanged.
        /// </summary>
        [Display(Name = "CONT_VALOR_ASEGURABLE", Description = "CONT_VALOR_ASEGURABLE_D")]
        public double CONT_VALOR_ASEGURABLE { get; set; }
        [Display(Name = "CONSEC_VALOR_ASEGURABLE", Description = "CONSEC_VALOR_ASEGURABLE_D")]
        public double CONSEC_VALOR_ASEGURABLE { get; set; }
        [Display(Name = "CONVENIO_VALOR_ASEGURABLE", Description = "CONVENIO_VALOR_ASEGURABLE_D")]
        public double CONVENIO_VALOR_ASEGURABLE { get; set; }
        /// <summary>
        /// Nullable, so a missing PORCENTAJE_RETENCION stays distinguishable from an explicit 0.
        /// </summary>
        [Display(Name = "PORCENTAJE_RETENCION", Description = "PORCENTAJE_RETENCION_D")]
        public double? PORCENTAJE_RETENCION { get; set; }
        /// <summary>
        /// Kept as free text; nothing in this class limits TIPO_PRIMER_RIESGO to known values.
        /// </summary>
        [Display(Name = "TIPO_PRIMER_RIESGO", Description = "TIPO_PRIMER_RIESGO_D")]
        public string TIPO_PRIMER_RIESGO { get; set; }
        [Display(Name = "COMB_LIMITE_MAXIMO", Description = "COMB_LIMITE_MAXIMO_D")]
        public double? COMB_LIMITE_MAXIMO { get; set; }
        [Display(Name = "INM_LIMITE_MAXIMO", Description = "INM_LIMITE_MAXIMO_D")]
        public double? INM_LIMITE_MAXIMO { get; set; }
        [Display(Name = "CONT_LIMITE_MAXIMO", Description = "CONT_LIMITE_MAXIMO_D")]
        public double? CONT_LIMITE_MAXIMO { get; set; }
        /// <summary>
        /// The one whole-number field in the CONSEC group; as a short? it holds values up to 32767.
        /// </summary>
        [Display(Name = "CONSEC_PERIODO_COBERTURA", Description = "CONSEC_PERIODO_COBERTURA_D")]
        public short? CONSEC_PERIODO_COBERTURA { get; set; }
        [Display(Name = "CONSEC_LIMITE_MAXIMO", Description = "CONSEC_LIMITE_MAXIMO_D")]
        public double? CONSEC_LIMITE_MAXIMO { get; set; }
        [Display(Name = "CONVENIO_LIMITE_MAXIMO", Description = "CONVENIO_LIMITE_MAXIMO_D")]
        public double? CONVENIO_LIMITE_MAXIMO { get; set; }
        [Display(Name = "COMB_DEDUCIBLE", Description = "COMB_DEDUCIBLE_D")]
        public double? COMB_DEDUCIBLE { get; set; }
        [Display(Name = "INM_DEDUCIBLE", Description = "INM_DEDUCIBLE_D")]
        public double? INM_DEDUCIBLE { get; set; }
        [Display(Name = "CONT_DEDUCIBLE", Description = "CONT_DEDUCIBLE_D")]
        public double? CONT_DEDUCIBLE { get; set; }
        public double? CONSEC_DEDUCIBLE { get; set; }
        [Display(Name = "CONVENIO_DEDUCIBLE", Description = "CONVENIO_DEDUCIBLE_D")]
        public double? CONVENIO_DEDUCIBLE { get; set; }
        [Display(Name = "COMB_COASEGURO", Description = "COMB_COASEGURO_D")]
        public double? COMB_COASEGURO { get; set; }
        [Display(Name = "INM_COASEGURO", Description = "INM_COASEGURO_D")]
        public double? INM_COASEGURO { get; set; }
        [Display(Name = "CONT_COASEGURO", Description = "CONT_COASEGURO_D")]
        public double? CONT_COASEGURO { get; set; }
        [Display(Name = "CONSEC_COASEGURO", Description = "CONSEC_COASEGURO_D")]
        public double? CONSEC_COASEGURO { get; set; }
        [Display(Name = "CONVENIO_COASEGURO", Description = "CONVENIO_COASEGURO_D")]
        public double? CONVENIO_COASEGURO { get; set; }
        /// <summary>
        /// CLAVE_PAIS and CODIGO_LOCALIZACION are int?, wide enough for codes beyond the 32767
        /// limit of short.
        /// </summary>
        [Display(Name = "CLAVE_PAIS", Description = "CLAVE_PAIS_D")]
        public int? CLAVE_PAIS { get; set; }
        [Display(Name = "CODIGO_LOCALIZACION", Description = "CODIGO_LOCALIZACION_D")]
        public int? CODIGO_LOCALIZACION { get; set; }
        /// <summary>
        /// LONGITUD and LATITUD are separate nullable doubles, so a record with only one of them
        /// set is possible; readers must check both before using a point.
        /// </summary>
        [Display(Name = "LONGITUD", Description = "LONGITUD_D")]
        public double? LONGITUD { get; set; }
        [Display(Name = "LATITUD", Description = "LATITUD_D")]
        public double? LATITUD { get; set; }
        /// <summary>
        /// PRIMERA_LINEA_MAR and PRIMERA_LINEA_LAGO share the Display name Primera_Linea and
        /// description key PRIMERA_LINEA_D, so any label read from the attribute is the same for
        /// both.
        /// </summary>
        [Display(Name = "Primera_Linea", Description = "PRIMERA_LINEA_D")]
        public short? PRIMERA_LINEA_MAR { get; set; }
        [Display(Name = "Primera_Linea", Description = "PRIMERA_LINEA_D")]
        public short? PRIMERA_LINEA_LAGO { get; set; }
        [Display(Name = "NUM_PISOS", Description = "NUM_PISOS_D")]
        public short? NUM_PISOS { get; set; }
        /// <summary>
        /// Like Primera_Linea and Piso, this Display name is mixed case and differs from the
        /// property name; labels come from the attribute text, not the property.
        /// </summary>
        [Display(Name = "Uso_Inmueble", Description = "USO_INMUEBLE_D")]
        public short? USO_INMUEBLE { get; set; }
        /// <summary>
        /// When IRRE_PLANTA takes an ID from TB_Cat_Irregularidad_Planta, 1 to 3 are levels and 0
        /// is that catalog's prompt.
        /// </summary>
        [Display(Name = "IRRE_PLANTA", Description = "IRRE_PLANTA_D")]
        public short? IRRE_PLANTA { get; set; }
        /// <summary>
        /// A string, unlike the numeric codes around it, so any code format passes through
        /// unchanged.
        /// </summary>
        [Display(Name = "TIPO_CONSTRUCCION", Description = "TIPO_CONSTRUCCION_D")]
        public string TIPO_CONSTRUCCION { get; set; }
        /// <summary>
        /// ANIO_CONSTRUCCION is a short? while ANIO_REFUERZO further down is an int?; both hold any
        /// four-digit year.
        /// </summary>
        [Display(Name = "ANIO_CONSTRUCCION", Description = "ANIO_CONSTRUCCION_D")]
        public short? ANIO_CONSTRUCCION { get; set; }
        /// <summary>
        /// When COLUMNAS_CORTAS takes an ID from TB_Cat_Columnas_Cortas, 0 means no short columns,
        /// 1 means there are, and 3 is the unanswered prompt; the other 0/1 catalogs with a prompt
        /// at 3 follow the same pattern.
        /// </summary>
        [Display(Name = "COLUMNAS_CORTAS", Description = "COLUMNAS_CORTAS_D")]
        public short? COLUMNAS_CORTAS { get; set; }
        [Display(Name = "SOBREPESO", Description = "SOBREPESO_D")]
        public short? SOBREPESO { get; set; }
        /// <summary>
        /// When GOLPETEO takes an ID from TB_Cat_Golpeteo, 4 means pounding is not likely and 0 is
        /// the prompt, so a larger value is not a worse case.
        /// </summary>
        [Display(Name = "GOLPETEO", Description = "GOLPETEO_D")]
        public short? GOLPETEO { get; set; }
        [Display(Name = "ESQUINA", Description = "ESQUINA_D")]
        public short? ESQUINA { get; set; }
        [Display(Name = "IRRE_ELEVACION", Description = "IRRE_ELEVACION_D")]
        public short? IRRE_ELEVACION { get; set; }
        [Display(Name = "HUNDIMIENTOS", Description = "HUNDIMIENTOS_D")]
        public short? HUNDIMIENTOS { get; set; }
        [Display(Name = "DANIOS_PREVIOS", Description = "DANIOS_PREVIOS_D")]
        public short? DANIOS_PREVIOS { get; set; }
        [Display(Name = "FUE_REPARADO", Description = "FUE_REPARADO_D")]
        public short? FUE_REPARADO { get; set; }
        [Display(Name = "FUE_REFORZADO", Description = "FUE_REFORZADO_D")]
        public short? FUE_REFORZADO { get; set; }
        [Display(Name = "ANIO_REFUERZO", Description = "ANIO_REFUERZO_D")]
        public int? ANIO_REFUERZO { get; set; }
        /// <summary>
        /// The only field between NUM_PISOS and RESERVA stored as a double?, so it can hold
        /// fractional values.
        /// </summary>
        [Display(Name = "SOBREELEVACION_DESPLANTE", Description = "SOBREELEVACION_DESPLANTE_D")]
        public double? SOBREELEVACION_DESPLANTE { get; set; }
        [Display(Name = "Piso", Description = "PISO_D")]
        public short? PISO { get; set; }
        [Display(Name = "TIPO_CUBIERTA", Description = "TIPO_CUBIERTA_D")]
        public short? TIPO_CUBIERTA { get; set; }
        /// <summary>
        /// When FORMA_CUBIERTA takes an ID from TB_Cat_Forma_Cubierta, 1 to 5 are roof shapes and 0
        /// is the prompt.
        /// </summary>
        [Display(Name = "FORMA_CUBIERTA", Description = "FORMA_CUBIERTA_D")]
        public short? FORMA_CUBIERTA { get; set; }
        [Display(Name = "OBJETOS_CERCA", Description = "OBJETOS_CERCA_D")]
        public short? OBJETOS_CERCA { get; set; }
        [Display(Name = "AZOTEA", Description = "AZOTEA_D")]
        public short? AZOTEA { get; set; }
        [Display(Name = "TAMANIO_CRISTAL", Description = "TAMANIO_CRISTAL_D")]
        public short? TAMANIO_CRISTAL { get; set; }
        [Display(Name = "TIPO_VENTANAS", Description = "TIPO_VENTANAS_D")]
        public short? TIPO_VENTANAS { get; set; }
        [Display(Name = "TIPO_DOMOS", Description = "TIPO_DOMOS_D")]
        public short? TIPO_DOMOS { get; set; }
        [Display(Name = "SOPORTE_VENTANA", Description = "SOPORTE_VENTANA_D")]
        public short? SOPORTE_VENTANA { get; set; }
        /// <summary>
        /// PORCENTAJE_CRISTAL_FACHADAS and PORCENTAJE_DOMOS are short?, so a percentage here is a
        /// whole number.
        /// </summary>
        [Display(Name = "PORCENTAJE_CRISTAL_FACHADAS", Description = "PORCENTAJE_CRISTAL_FACHADAS_D")]
        public short? PORCENTAJE_CRISTAL_FACHADAS { get; set; }
        [Display(Name = "PORCENTAJE_DOMOS", Description = "PORCENTAJE_DOMOS_D")]
        public short? PORCENTAJE_DOMOS { get; set; }
        /// <summary>
        /// When FACHADA takes an ID from TB_Cat_Fachadas, 1 to 4 rise with the share of exposed
        /// area covered, from 0% to over 50%.
        /// </summary>
        [Display(Name = "FACHADA", Description = "FACHADA_D")]
        public short? FACHADA { get; set; }
        [Display(Name = "MUROS_CONTENCION", Description = "MUROS_CONTENCION_D")]
        public short? MUROS_CONTENCION { get; set; }
        /// <summary>
        /// DANO_CONSECUENCIAL and DISASTER_CASH are int? rather than short?, so they accept values
        /// above 32767.
        /// </summary>
        [Display(Name = "DANO_CONSECUENCIAL", Description = "DANO_CONSECUENCIAL_D")]
        public int? DANO_CONSECUENCIAL { get; set; }
        [Display(Name = "DISASTER_CASH", Description = "DISASTER_CASH_D")]
        public int? DISASTER_CASH { get; set; }
        [Display(Name = "RESERVA", Description = "RESERVA_D")]
        public short? RESERVA { get; set; }
        [Display(Name = "CP", Description = "CP_D")]
        public double? CP { get; set; }
        [Display(Name = "X1", Description = "X1_D")]
        public double? X1 { get; set; }
        [Display(Name = "X2", Description = "X2_D")]
        public double? X2 { get; set; }
        [Display(Name = "FAC", Description = "FAC_D")]
        public double? FAC { get; set; }
    }
}
