/*
 * Holds one imported insured item as a flat set of mutable properties: insured values, maximum
 * limits, sismo and hidro deductibles and coinsurance, and building risk attributes, most labelled
 * through DisplayAttribute keys. Nearly every member is a plain auto-property. The only logic is
 * in four pairs in which a CONSEC_ percentage of a 365-day year and a DIAS_ day count share one
 * private nullable field. Reading a DIAS_ value goes through the rounded CONSEC_ getter, so both
 * read 0 when nothing is stored. Writes depend on order: a DIAS_ write always replaces the field,
 * while a null or 0 CONSEC_ write leaves a stored nonzero value alone.
 */
using NorroRo.Common.Interfaces;
using System;
using System.ComponentModel.DataAnnotations;
using Newtonsoft.Json;
using System.Text.Json.Serialization;
using System.ComponentModel.DataAnnotations.Schema;
namespace NorroRo.Common.Plus
{
    /// <summary>
    /// Extends Inciso_Importacion with the import columns below. Apart from the four DIAS_/CONSEC_
    /// pairs, values are stored exactly as written, with no checks or conversion.
    /// </summary>
    public class TB_Inciso_Importacion : Inciso_Importacion
    {
        /// <summary>
        /// Name is the property name and Description is the name plus _D, a pattern most members
        /// follow. The four VALOR_ASEGURABLE values are non-nullable Double, so an unset one reads
        /// 0 rather than null.
        /// </summary>
        [Display(Name = nameof(INM_VALOR_ASEGURABLE), Description = nameof(INM_VALOR_ASEGURABLE) + "_D")]
        public Double INM_VALOR_ASEGURABLE { get; set; }

        [Display(Name = nameof(CONT_VALOR_ASEGURABLE), Description = nameof(CONT_VALOR_ASEGURABLE) + "_D")]
        public Double CONT_VALOR_ASEGURABLE { get; set; }

        [Display(Name = nameof(CONSEC_VALOR_ASEGURABLE), Description = nameof(CONSEC_VALOR_ASEGURABLE)+"_D")]
        public Double CONSEC_VALOR_ASEGURABLE { get; set; }

        [Display(Name = nameof(CONVENIO_VALOR_ASEGURABLE), Description = nameof(CONVENIO_VALOR_ASEGURABLE) + "_D")]
        public Double CONVENIO_VALOR_ASEGURABLE { get; set; }

        /// <summary>
        /// Retention and the limits below are nullable, unlike the insured values, so an absent
        /// figure stays distinct from 0.
        /// </summary>
        [Display(Name = nameof(PORCENTAJE_RETENCION), Description = nameof(PORCENTAJE_RETENCION) + "_D")]
        public Double? PORCENTAJE_RETENCION { get; set; }

        [Display(Name = nameof(TIPO_PRIMER_RIESGO), Description = nameof(TIPO_PRIMER_RIESGO) + "_D")]
        public String TIPO_PRIMER_RIESGO { get; set; }

        [Display(Name = nameof(COMB_LIMITE_MAXIMO), Description = nameof(COMB_LIMITE_MAXIMO) + "_D")]
        public Double? COMB_LIMITE_MAXIMO { get; set; }

        [Display(Name = nameof(INM_LIMITE_MAXIMO), Description = nameof(INM_LIMITE_MAXIMO) + "_D")]
        public Double? INM_LIMITE_MAXIMO { get; set; }

        [Display(Name = nameof(CONT_LIMITE_MAXIMO), Description = nameof(CONT_LIMITE_MAXIMO)+"_D")]
        public Double? CONT_LIMITE_MAXIMO { get; set; }
        /// <summary>
        /// A plain Int16? with no link to the DIAS_ day conversions further down.
        /// </summary>
        [Display(Name = nameof(CONSEC_PERIODO_COBERTURA), Description = nameof(CONSEC_PERIODO_COBERTURA) + "_D")]
        public Int16? CONSEC_PERIODO_COBERTURA { get; set; }
        [Display(Name = nameof(CONSEC_LIMITE_MAXIMO), Description = nameof(CONSEC_LIMITE_MAXIMO)+"_D")]
        public Double? CONSEC_LIMITE_MAXIMO { get; set; }

        [Display(Name = nameof(CONVENIO_LIMITE_MAXIMO), Description = nameof(CONVENIO_LIMITE_MAXIMO) + "_D")]
        public Double? CONVENIO_LIMITE_MAXIMO { get; set; }

        #region sismo deducible e coaseguro
        /// <summary>
        /// The sismo members use literal Display keys without a peril suffix, and the hidro region
        /// repeats the same keys, so for example COMB_DEDUCIBLE_SISMO and COMB_DEDUCIBLE_HIDRO
        /// resolve to one label and description.
        /// </summary>
        [Display(Name = "COMB_DEDUCIBLE", Description = "COMB_DEDUCIBLE_D")]
        public Double? COMB_DEDUCIBLE_SISMO { get; set; }

        [Display(Name = "INM_DEDUCIBLE", Description = "INM_DEDUCIBLE_D")]
        public Double? INM_DEDUCIBLE_SISMO { get; set; }

        [Display(Name = "CONT_DEDUCIBLE", Description = "CONT_DEDUCIBLE_D")]
        public Double? CONT_DEDUCIBLE_SISMO { get; set; }
        /// <summary>
        /// Day view of the sismo deductible percentage kept in deducibleConsecSismo; it has no
        /// field of its own.
        /// </summary>
        [Display(Name = "CONSEC_DEDUCIBLE_DIAS", Description = "CONSEC_DEDUCIBLE_DIAS_D")]
        public Int32? DIAS_DEDUCIBLE_SISMO {
            // CONSEC_DEDUCIBLE_SISMO reports an empty field as 0, so an unset deductible reads 0
            // days. For example, 20 percent gives 20 / 100 * 365 = 73. The rounded double is
            // turned into Int32 by formatting it and parsing the text.
            get => CONSEC_DEDUCIBLE_SISMO == null ? 0 : Int32.Parse(Math.Round((Double)(CONSEC_DEDUCIBLE_SISMO / 100 * 365)).ToString());
            // Writing days stores the percentage in deducibleConsecSismo, computed in float arithmetic: 30 days
            // becomes 30 / 365 * 100, about 8.2192. Null clears deducibleConsecSismo. This setter overwrites deducibleConsecSismo
            // even when a percentage is already stored.
            set => deducibleConsecSismo = value == null ? null : value / 365F * 100; }
        /// <summary>
        /// Round trip example: writing 30 days stores about 8.219178 in float precision, this
        /// getter returns 8.2192, and DIAS_DEDUCIBLE_SISMO then reads 8.2192 / 100 * 365 ≈ 30.0001,
        /// which rounds to 30.
        /// </summary>
        [Display(Name = "CONSEC_DEDUCIBLE", Description = "CONSEC_DEDUCIBLE_D")]
        public Double? CONSEC_DEDUCIBLE_SISMO { 
            // Rounds to four decimals on read only, so the field keeps full precision. A null
            // field reads as 0, so callers cannot tell unset from zero.
            get => deducibleConsecSismo == null ? 0 : Math.Round((Double)(deducibleConsecSismo), 4); 
            // A nonzero percentage written here always replaces deducibleConsecSismo. A null or 0 is kept only while
            // deducibleConsecSismo is null or 0, so it does not clear a value set through DIAS_DEDUCIBLE_SISMO.
            // When both properties arrive, as during deserialization, the exact percentage wins
            // over the rounded days.
            set => deducibleConsecSismo = deducibleConsecSismo == null || deducibleConsecSismo == 0 || (value != null && value != 0) ? value : deducibleConsecSismo; }

        [Display(Name = "CONVENIO_DEDUCIBLE", Description = "CONVENIO_DEDUCIBLE_D")]
        public Double? CONVENIO_DEDUCIBLE_SISMO { get; set; }

        [Display(Name = "COMB_COASEGURO", Description = "COMB_COASEGURO_D")]
        public Double? COMB_COASEGURO_SISMO { get; set; }

        [Display(Name = "INM_COASEGURO", Description = "INM_COASEGURO_D")]
        public Double? INM_COASEGURO_SISMO { get; set; }

        [Display(Name = "CONT_COASEGURO", Description = "CONT_COASEGURO_D")]
        public Double? CONT_COASEGURO_SISMO { get; set; }
        /// <summary>
        /// Days equivalent of CONSEC_COASEGURO_SISMO, stored in coaseguroConsecSismo. It follows the same rules as
        /// DIAS_DEDUCIBLE_SISMO: percent × 365 / 100, rounded to even, with 0 when there is no
        /// value.
        /// </summary>
        [Display(Name = "CONSEC_COASEGURO_DIAS", Description = "CONSEC_COASEGURO_DIAS_D")]
        public Int32? DIAS_COASEGURO_SISMO {
            get => CONSEC_COASEGURO_SISMO == null ? 0 : Int32.Parse(Math.Round((Double)(CONSEC_COASEGURO_SISMO / 100 * 365)).ToString());
            // Uses the same float-precision conversion as the deducible setter. Writing 0 days
            // stores 0, which lets the next CONSEC_COASEGURO_SISMO write replace it with any
            // value.
            set => coaseguroConsecSismo = value == null ? null : value / 365F * 100; }
        [Display(Name = "CONSEC_COASEGURO", Description = "CONSEC_COASEGURO_D")]
        public Double? CONSEC_COASEGURO_SISMO { 
            get => coaseguroConsecSismo == null ? 0 : Math.Round((Double)(coaseguroConsecSismo),4); 
            // Same guard as CONSEC_DEDUCIBLE_SISMO. With 5 stored, writing 0 or null keeps 5 and
            // writing 2 stores 2. With null or 0 stored, any value is taken, null included.
            set => coaseguroConsecSismo = coaseguroConsecSismo == null || coaseguroConsecSismo == 0 || (value != null && value != 0) ? value : coaseguroConsecSismo; }

        [Display(Name = "CONVENIO_COASEGURO", Description = "CONVENIO_COASEGURO_D")]
        public Double? CONVENIO_COASEGURO_SISMO { get; set; }
        #endregion sismo deducible e coaseguro

        #region hidro deducible e coaseguro
        /// <summary>
        /// The hidro members mirror the sismo ones, shared Display keys included, but they use
        /// their own backing fields, so sismo and hidro values never affect each other.
        /// </summary>
        [Display(Name = "COMB_DEDUCIBLE", Description = "COMB_DEDUCIBLE_D")]
        public Double? COMB_DEDUCIBLE_HIDRO { get; set; }

        [Display(Name = "INM_DEDUCIBLE", Description = "INM_DEDUCIBLE_D")]
        public Double? INM_DEDUCIBLE_HIDRO { get; set; }

        [Display(Name = "CONT_DEDUCIBLE", Description = "CONT_DEDUCIBLE_D")]
        public Double? CONT_DEDUCIBLE_HIDRO { get; set; }
        /// <summary>
        /// Days equivalent of CONSEC_DEDUCIBLE_HIDRO, stored in deducibleConsecHidro. Reading rounds percent × 365 /
        /// 100 to the nearest day, so 5 gives 18.25, which becomes 18. Writing converts days back
        /// to a percentage of the year.
        /// </summary>
        [Display(Name = "CONSEC_DEDUCIBLE_DIAS", Description = "CONSEC_DEDUCIBLE_DIAS_D")]
        public Int32? DIAS_DEDUCIBLE_HIDRO {
            get => CONSEC_DEDUCIBLE_HIDRO == null ? 0 : Int32.Parse(Math.Round((Double)(CONSEC_DEDUCIBLE_HIDRO / 100 * 365)).ToString());
            // Overwrites without any guard, so a DIAS_DEDUCIBLE_HIDRO write made after a
            // CONSEC_DEDUCIBLE_HIDRO write replaces the exact percentage with the one derived from
            // days.
            set => deducibleConsecHidro = value == null ? null : value / 365F * 100; }
        [Display(Name = "CONSEC_DEDUCIBLE", Description = "CONSEC_DEDUCIBLE_D")]
        public Double? CONSEC_DEDUCIBLE_HIDRO { 
            get => deducibleConsecHidro == null ? 0 : Math.Round((Double)(deducibleConsecHidro), 4); 
            // Replaces the stored percentage unless the new value is null or 0 while the field
            // already holds a nonzero value. With 18.25 stored, writing 0 keeps 18.25.
            set => deducibleConsecHidro = deducibleConsecHidro == null || deducibleConsecHidro == 0 || (value != null && value != 0) ? value : deducibleConsecHidro;
        }
        [Display(Name = "CONVENIO_DEDUCIBLE", Description = "CONVENIO_DEDUCIBLE_D")]
        public Double? CONVENIO_DEDUCIBLE_HIDRO { get; set; }

        [Display(Name = "COMB_COASEGURO", Description = "COMB_COASEGURO_D")]
        public Double? COMB_COASEGURO_HIDRO { get; set; }

        [Display(Name = "INM_COASEGURO", Description = "INM_COASEGURO_D")]
        public Double? INM_COASEGURO_HIDRO { get; set; }

        [Display(Name = "CONT_COASEGURO", Description = "CONT_COASEGURO_D")]
        public Double? CONT_COASEGURO_HIDRO { get; set; }

        /// <summary>
        /// Days equivalent of CONSEC_COASEGURO_HIDRO, stored in coaseguroConsecHidro. It uses the same 365-day
        /// conversion and rounding as the other days properties.
        /// </summary>
        [Display(Name = "CONSEC_COASEGURO_DIAS", Description = "CONSEC_COASEGURO_DIAS_D")]
        public Int32? DIAS_COASEGURO_HIDRO {
            get => CONSEC_COASEGURO_HIDRO == null ? 0 : Int32.Parse(Math.Round((Double)(CONSEC_COASEGURO_HIDRO / 100 * 365)).ToString());
            // Null days clear coaseguroConsecHidro, which CONSEC_COASEGURO_HIDRO then reads as 0.
            set => coaseguroConsecHidro = value == null ? null : value / 365F * 100; }
        [Display(Name = "CONSEC_COASEGURO", Description = "CONSEC_COASEGURO_D")]
        public Double? CONSEC_COASEGURO_HIDRO { 
            get => coaseguroConsecHidro == null ? 0 : Math.Round((Double)(coaseguroConsecHidro), 4); 
            // Uses the same keep-nonzero guard as the other three CONSEC_ setters, so a null or 0
            // write never erases a value already stored here.
            set => coaseguroConsecHidro = coaseguroConsecHidro == null || coaseguroConsecHidro == 0 || (value != null && value != 0) ? value : coaseguroConsecHidro; }

        [Display(Name = "CONVENIO_COASEGURO", Description = "CONVENIO_COASEGURO_D")]
        public Double? CONVENIO_COASEGURO_HIDRO { get; set; }
        #endregion hidro deducible e coaseguro

        /// <summary>
        /// Each field is the single store for one CONSEC_/DIAS_ pair and holds the percentage
        /// unrounded. Only that pair's two properties touch it, so changing one pair never alters
        /// another.
        /// </summary>
        private Double? deducibleConsecSismo;
        private Double? coaseguroConsecSismo;
        private Double? deducibleConsecHidro;
        private Double? coaseguroConsecHidro;

        #region caracteristicas del riesgo
        /// <summary>
        /// The risk attributes start here. None has logic, so no value is derived, checked or
        /// limited on write.
        /// </summary>
        [Display(Name = nameof(CLAVE_PAIS), Description = nameof(CLAVE_PAIS)+"_D")]
        public Int32? CLAVE_PAIS { get; set; }

        [Display(Name = nameof(CODIGO_LOCALIZACION), Description = nameof(CODIGO_LOCALIZACION)+"_D")]
        public Int32? CODIGO_LOCALIZACION { get; set; }

        /// <summary>
        /// Coordinates are stored as given, without a range check or conversion.
        /// </summary>
        [Display(Name = nameof(LONGITUD), Description = nameof(LONGITUD)+"_D")]
        public Double? LONGITUD { get; set; }

        [Display(Name = nameof(LATITUD), Description = nameof(LATITUD)+"_D")]
        public Double? LATITUD { get; set; }

        /// <summary>
        /// PRIMERA_LINEA_MAR and PRIMERA_LINEA_LAGO share the Primera_Linea name and
        /// PRIMERA_LINEA_D description keys, so both resolve to the same label.
        /// </summary>
        [Display(Name = "Primera_Linea", Description = "PRIMERA_LINEA_D")]
        public Int16? PRIMERA_LINEA_MAR { get; set; }

        [Display(Name = "Primera_Linea", Description = "PRIMERA_LINEA_D")]
        public Int16? PRIMERA_LINEA_LAGO { get; set; }

        [Display(Name = nameof(NUM_PISOS), Description = nameof(NUM_PISOS)+"_D")]
        public Int16? NUM_PISOS { get; set; }

        /// <summary>
        /// Name is the literal Uso_Inmueble, which differs in case from the property name, while
        /// Description is built with nameof as USO_INMUEBLE_D. PISO below follows the same split.
        /// </summary>
        [Display(Name = "Uso_Inmueble", Description = nameof(USO_INMUEBLE)+"_D")]
        public Int16? USO_INMUEBLE { get; set; }

        [Display(Name = nameof(IRRE_PLANTA), Description = nameof(IRRE_PLANTA)+"_D")]
        public Int16? IRRE_PLANTA { get; set; }

        [Display(Name = nameof(TIPO_CONSTRUCCION_SISMO), Description = nameof(TIPO_CONSTRUCCION_SISMO) + "_D")]
        public String TIPO_CONSTRUCCION_SISMO { get; set; }

        [Display(Name = nameof(ANIO_CONSTRUCCION), Description = nameof(ANIO_CONSTRUCCION)+"_D")]
        public Int16? ANIO_CONSTRUCCION { get; set; }

        [Display(Name = nameof(COLUMNAS_CORTAS), Description = nameof(COLUMNAS_CORTAS)+"_D")]
        public Int16? COLUMNAS_CORTAS { get; set; }

        [Display(Name = nameof(SOBREPESO), Description = nameof(SOBREPESO)+"_D")]
        public Int16? SOBREPESO { get; set; }

        [Display(Name = nameof(GOLPETEO), Description = nameof(GOLPETEO)+"_D")]
        public Int16? GOLPETEO { get; set; }

        [Display(Name = nameof(ESQUINA), Description = nameof(ESQUINA)+"_D")]
        public Int16? ESQUINA { get; set; }

        [Display(Name = nameof(IRRE_ELEVACION), Description = nameof(IRRE_ELEVACION)+"_D")]
        public Int16? IRRE_ELEVACION { get; set; }

        [Display(Name = nameof(HUNDIMIENTOS), Description = nameof(HUNDIMIENTOS)+"_D")]
        public Int16? HUNDIMIENTOS { get; set; }

        [Display(Name = nameof(DANIOS_PREVIOS), Description = nameof(DANIOS_PREVIOS)+"_D")]
        public Int16? DANIOS_PREVIOS { get; set; }

        [Display(Name = nameof(FUE_REPARADO), Description = nameof(FUE_REPARADO)+"_D")]
        public Int16? FUE_REPARADO { get; set; }

        [Display(Name = nameof(FUE_REFORZADO), Description = nameof(FUE_REFORZADO)+"_D")]
        public Int16? FUE_REFORZADO { get; set; }

        [Display(Name = nameof(ANIO_REFUERZO), Description = nameof(ANIO_REFUERZO)+"_D")]
        public Int32? ANIO_REFUERZO { get; set; }

        [Display(Name = nameof(SOBREELEVACION_DESPLANTE), Description = nameof(SOBREELEVACION_DESPLANTE)+"_D")]
        public Double? SOBREELEVACION_DESPLANTE { get; set; }

        /// <summary>
        /// The hidro construction type is a separate String from TIPO_CONSTRUCCION_SISMO, so each
        /// peril carries its own value.
        /// </summary>
        [Display(Name = nameof(TIPO_CONSTRUCCION_HIDRO), Description = nameof(TIPO_CONSTRUCCION_HIDRO) + "_D")]
        public String TIPO_CONSTRUCCION_HIDRO { get; set; }

        [Display(Name = "Piso", Description = nameof(PISO)+"_D")]
        public Int16? PISO { get; set; }

        [Display(Name = nameof(TIPO_CUBIERTA), Description = nameof(TIPO_CUBIERTA)+"_D")]
        public Int16? TIPO_CUBIERTA { get; set; }

        [Display(Name = nameof(FORMA_CUBIERTA), Description = nameof(FORMA_CUBIERTA)+"_D")]
        public Int16? FORMA_CUBIERTA { get; set; }

        [Display(Name = nameof(OBJETOS_CERCA), Description = nameof(OBJETOS_CERCA)+"_D")]
        public Int16? OBJETOS_CERCA { get; set; }

        [Display(Name = nameof(AZOTEA), Description = nameof(AZOTEA)+"_D")]
        public Int16? AZOTEA { get; set; }

        [Display(Name = nameof(TAMANIO_CRISTAL), Description = nameof(TAMANIO_CRISTAL)+"_D")]
        public Int16? TAMANIO_CRISTAL { get; set; }

        [Display(Name = nameof(TIPO_VENTANAS), Description = nameof(TIPO_VENTANAS)+"_D")]
        public Int16? TIPO_VENTANAS { get; set; }

        [Display(Name = nameof(TIPO_DOMOS), Description = nameof(TIPO_DOMOS)+"_D")]
        public Int16? TIPO_DOMOS { get; set; }

        [Display(Name = nameof(SOPORTE_VENTANA), Description = nameof(SOPORTE_VENTANA)+"_D")]
        public Int16? SOPORTE_VENTANA { get; set; }

        [Display(Name = nameof(PORCENTAJE_CRISTAL_FACHADAS), Description = nameof(PORCENTAJE_CRISTAL_FACHADAS)+"_D")]
        public Int16? PORCENTAJE_CRISTAL_FACHADAS { get; set; }

        [Display(Name = nameof(PORCENTAJE_DOMOS), Description = nameof(PORCENTAJE_DOMOS)+"_D")]
        public Int16? PORCENTAJE_DOMOS { get; set; }

        [Display(Name = nameof(FACHADA), Description = nameof(FACHADA)+"_D")]
        public Int16? FACHADA { get; set; }

        [Display(Name = nameof(MUROS_CONTENCION), Description = nameof(MUROS_CONTENCION)+"_D")]
        public Int16? MUROS_CONTENCION { get; set; }

        [Display(Name = nameof(DANO_CONSECUENCIAL), Description = nameof(DANO_CONSECUENCIAL)+"_D")]
        public Int32? DANO_CONSECUENCIAL { get; set; }

        [Display(Name = nameof(DISASTER_CASH), Description = nameof(DISASTER_CASH)+"_D")]
        public Int32? DISASTER_CASH { get; set; }

        [Display(Name = nameof(RESERVA), Description = nameof(RESERVA)+"_D")]
        public Int16? RESERVA { get; set; }

        #region INICIO EXTRAER DATO DE APP WS FOGA

        /// <summary>
        /// CP, X1, X2 and FAC are plain Double? values. For X1, X2 and FAC the literal Display name
        /// equals the property name, so they match the nameof pattern used elsewhere.
        /// </summary>
        [Display(Name = nameof(CP), Description = nameof(CP)+"_D")]
        public Double? CP { get; set; }

        [Display(Name = "X1", Description = nameof(X1)+"_D")]
        public Double? X1 { get; set; }

        [Display(Name = "X2", Description = nameof(X2)+"_D")]
        public Double? X2 { get; set; }

        [Display(Name = "FAC", Description = nameof(FAC)+"_D")]
        public Double? FAC { get; set; }

        #endregion FIN EXTRAER DATO DE APP WS FOGA
        #endregion caracteristicas del riesgo

    }
}
