/*
 * Checks a policy and its insured items for one family of risks, and records each problem as a
 * FieldValidator finding in the inherited fields list. Each finding carries the reported field
 * name, a message, the item Id where one applies, and ERROR or WARNING severity. The four public
 * checks are independent and only ever append, so a caller can run them in any order and read the
 * collected findings afterwards. The policy type decides which financial rules apply. The location
 * check can also fill in missing coordinates on the item by looking up its postal code through the
 * database context.
 */
using Microsoft.EntityFrameworkCore;
using NorroRo.Common;
using NorroRo.Config;
using System;
using System.Collections.Generic;
using System.Linq;


namespace NorroRo.Core.Validator
{
    public class AValidador : Validador, IValidador 
    {
        /// <summary>
        /// Used only by ValidaLocalizacion, for read-only postal-code lookups.
        /// </summary>
        protected Database.Models.ApplicationDbContext _applicationDbContext;

        public AValidador(Database.Models.ApplicationDbContext applicationDbContext)
        {
            // The findings list starts empty for each validator instance and nothing here clears
            // it, so one instance reused for several items collects all their findings together.
            fields = new List<FieldValidator>();
            _applicationDbContext = applicationDbContext;
        }

        /// <summary>
        /// Policy dates are required only for INDEPENDIENTE policies. Other types pass with no
        /// findings.
        /// </summary>
        public void ValidaPoliza(Database.Models.Entity.TB_Poliza poliza)
        {
            if(poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                // A date counts as missing when it equals DateTime.MinValue, the default of an
                // unset DateTime. These findings carry no item Id because they belong to the
                // policy, not to an item.
                if (poliza.FechaInicio.Equals(DateTime.MinValue))
                {
                    fields.Add(new FieldValidator("FECHA_INICIO", "El campo es obligatorio", RVALIDACION.ERROR));
                }
                if (poliza.FechaFin.Equals(DateTime.MinValue))
                {
                    fields.Add(new FieldValidator("FECHA_FIN", "El campo es obligatorio", RVALIDACION.ERROR));
                }
            }
        }

        /// <summary>
        /// INDEPENDIENTE and SEMIAGRUPADA are tested in two separate ifs, so a policy of any other
        /// type gets no financial findings. INDEPENDIENTE checks the retention percentage and then
        /// reads TIPO_PRIMER_RIESGO as four flags, one per coverage section. SEMIAGRUPADA checks
        /// all eight deductible and coinsurance percentages without looking at the flags or the
        /// limits.
        /// </summary>
        public void ValidaFinancieros(Database.Models.Entity.TB_Poliza poliza, Database.Models.Entity.TB_Inciso inciso)
        { 
            if(poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                ValidaPorcentaje("PORCENTAJE_RETENCION", inciso.Id, inciso.PORCENTAJE_RETENCION);

                // A null or empty code records one error and stops the section checks, since there
                // are no flags to read.
                if (string.IsNullOrEmpty(inciso.TIPO_PRIMER_RIESGO))
                {
                    fields.Add(new FieldValidator("TIPO_PRIMER_RIESGO", "El campo de tipo primer riesgo es obligatorio.", inciso.Id, RVALIDACION.ERROR));
                }
                else
                {
                    // Exactly four characters are required so that ElementAt(0) to ElementAt(3)
                    // below cannot run past the end. A wrong length records one error and skips
                    // every section.
                    if (inciso.TIPO_PRIMER_RIESGO.Length != 4)
                    {
                        fields.Add(new FieldValidator("TIPO_PRIMER_RIESGO", "El formato del campo es incorrecto.", inciso.Id, RVALIDACION.ERROR));
                    }
                    else
                    {
                        // VALIDACIONES =>> EDIFICIO PPAL // EDIFICIO REAL
                        if (inciso.TIPO_PRIMER_RIESGO.ElementAt(0) == '0')
                        {
                            
                            // A position holding '0' turns on the checks for its section, and any
                            // other character skips that section. For example, "0110" checks the
                            // INM section at position 0 and the CONVENIO section at position 3,
                            // and skips CONT and CONSEC. Within a section the maximum limit must
                            // not exceed the insurable value, and equal values pass.
                            if (inciso.INM_LIMITE_MAXIMO > inciso.INM_VALOR_ASEGURABLE)
                                fields.Add(new FieldValidator("INM_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", inciso.Id, RVALIDACION.ERROR));

                            ValidaPorcentaje("INM_DEDUCIBLE", inciso.Id, inciso.INM_DEDUCIBLE);
                            ValidaPorcentaje("INM_COASEGURO", inciso.Id, inciso.INM_COASEGURO);
                        }

                        // VALIDACIONES =>> CONTS
                        if (inciso.TIPO_PRIMER_RIESGO.ElementAt(1) == '0')
                        {

                            // Position 1 gates the CONT amounts with the same limit and percentage
                            // rules as position 0.
                            if (inciso.CONT_LIMITE_MAXIMO > inciso.CONT_VALOR_ASEGURABLE)
                                fields.Add(new FieldValidator("CONT_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", inciso.Id, RVALIDACION.ERROR));

                            ValidaPorcentaje("CONT_DEDUCIBLE", inciso.Id, inciso.CONT_DEDUCIBLE);
                            ValidaPorcentaje("CONT_COASEGURO", inciso.Id, inciso.CONT_COASEGURO);
                        }

                        // VALIDACIONES =>> CONSECUENCIALES
                        if (inciso.TIPO_PRIMER_RIESGO.ElementAt(2) == '0')
                        {

                            if (inciso.CONSEC_LIMITE_MAXIMO > inciso.CONSEC_VALOR_ASEGURABLE)
                                fields.Add(new FieldValidator("CONSEC_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", inciso.Id, RVALIDACION.ERROR));

                            ValidaPorcentaje("CONSEC_DEDUCIBLE", inciso.Id, inciso.CONSEC_DEDUCIBLE);
                            ValidaPorcentaje("CONSEC_COASEGURO", inciso.Id, inciso.CONSEC_COASEGURO);
                        }

                        // VALIDACIONES =>> ENTORNO
                        if (inciso.TIPO_PRIMER_RIESGO.ElementAt(3) == '0')
                        {

                            if (inciso.CONVENIO_LIMITE_MAXIMO > inciso.CONVENIO_VALOR_ASEGURABLE)
                                fields.Add(new FieldValidator("CONVENIO_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", inciso.Id, RVALIDACION.ERROR));

                            ValidaPorcentaje("CONVENIO_DEDUCIBLE", inciso.Id, inciso.CONVENIO_DEDUCIBLE);
                            ValidaPorcentaje("CONVENIO_COASEGURO", inciso.Id, inciso.CONVENIO_COASEGURO);
                        }
                    }
                }
            }

            // VALIDACIONES =>> ESQUEMA I
            if(poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
            {
                // Here every section is checked regardless of TIPO_PRIMER_RIESGO. No
                // limit-versus-insurable test is made, and the retention percentage is not checked
                // for this type.
                ValidaPorcentaje("INM_DEDUCIBLE", inciso.Id, inciso.INM_DEDUCIBLE);
                ValidaPorcentaje("CONT_DEDUCIBLE", inciso.Id, inciso.CONT_DEDUCIBLE);
                ValidaPorcentaje("CONSEC_DEDUCIBLE", inciso.Id, inciso.CONSEC_DEDUCIBLE);
                ValidaPorcentaje("CONVENIO_DEDUCIBLE", inciso.Id, inciso.CONVENIO_DEDUCIBLE);

                ValidaPorcentaje("INM_COASEGURO", inciso.Id, inciso.INM_COASEGURO);
                ValidaPorcentaje("CONT_COASEGURO", inciso.Id, inciso.CONT_COASEGURO);
                ValidaPorcentaje("CONSEC_COASEGURO", inciso.Id, inciso.CONSEC_COASEGURO);
                ValidaPorcentaje("CONVENIO_COASEGURO", inciso.Id, inciso.CONVENIO_COASEGURO);
            }
        }

        /// <summary>
        /// Besides recording findings, this method can change the item. When a coordinate is
        /// missing and the postal code is found, LATITUD and LONGITUD are overwritten in place, so
        /// callers see the filled values after it returns.
        /// </summary>
        public void ValidaLocalizacion(Database.Models.Entity.TB_Inciso inciso)
        {
            // Only HIDRO checks the ground-floor elevation. A null value is skipped, and -10
            // and 10 are both accepted. Out-of-range values give a warning, not an error.
            if (inciso.RAMO == RAMO.HIDRO)
            {
                if (inciso.SOBREELEVACION_DESPLANTE != null && (inciso.SOBREELEVACION_DESPLANTE < -10 || inciso.SOBREELEVACION_DESPLANTE > 10))
                {
                    fields.Add(new FieldValidator("SOBREELEVACION_DESPLANTE", "Verifique el valor del campo Sobreelevación de desplante de la planta baja. El rango es de -10 metros a 10 metros.", inciso.Id, RVALIDACION.WARNING));

                }
            }

            // The code and region checks run only when at least one coordinate is null. An item
            // with both coordinates set skips them entirely.
            if (inciso.LONGITUD == null || inciso.LATITUD == null)
            {
                // The reported field name depends on the line: SISMO calls the code
                // CODIGO_LOCALIZACION, others call it CODIGO_POSTAL.
                if (inciso.CODIGO_LOCALIZACION == null)
                {
                    if (inciso.RAMO == RAMO.SISMO)
                    {
                        fields.Add(new FieldValidator("CODIGO_LOCALIZACION", "El campo se encuentra vacío. Imposible de asingar coordendas.", inciso.Id, RVALIDACION.ERROR));
                    }
                    else
                    {
                        fields.Add(new FieldValidator("CODIGO_POSTAL", "El campo se encuentra vacío. Imposible de asingar coordendas.", inciso.Id, RVALIDACION.ERROR));
                    }
                }
                else
                {
                    // The country key must be one of the regions in the loaded configuration
                    // before any lookup is tried.
                    if (!ConfigManager.GetConfig().REGION.Contains(inciso.CLAVE_PAIS))
                    {
                        fields.Add(new FieldValidator("CLAVE_PAIS", "El campo no corresponde a ninguna de las regiones configuradas.", inciso.Id, RVALIDACION.ERROR));
                    }
                    else
                    {
                        if (inciso.RAMO == RAMO.SISMO)
                        {
                            if (inciso.LATITUD == null || inciso.LONGITUD == null || inciso.LATITUD == 0 || inciso.LONGITUD == 0)
                            {
                                // AsNoTracking reads the postal-code row without attaching it to
                                // the context. If no row matches, the coordinates stay as they
                                // were and no finding is recorded.
                                Database.Models.Entity.TB_CodigoPostal tB_CodigoPostal = _applicationDbContext.TB_CodigoPostal.AsNoTracking().FirstOrDefault(i => i.CP == inciso.CODIGO_LOCALIZACION);
                                if (tB_CodigoPostal != null)
                                {
                                    inciso.LATITUD = tB_CodigoPostal.LatitudFPL;
                                    inciso.LONGITUD = tB_CodigoPostal.LongitudFPL;
                                }
                            }
                        }
                        else
                        {
                            // Outside SISMO, the PRIMERA_LINEA_MAR flag picks the coordinate pair:
                            // 1 takes the EPL columns, and any other value takes the FPL columns.
                            if (inciso.PRIMERA_LINEA_MAR != 1)
                            {
                                if (inciso.LATITUD == null || inciso.LONGITUD == null || inciso.LATITUD == 0 || inciso.LONGITUD == 0)
                                {
                                    Database.Models.Entity.TB_CodigoPostal tB_CodigoPostal = _applicationDbContext.TB_CodigoPostal.AsNoTracking().FirstOrDefault(i => i.CP == inciso.CODIGO_LOCALIZACION);
                                    if (tB_CodigoPostal != null)
                                    {
                                        inciso.LATITUD = tB_CodigoPostal.LatitudFPL;
                                        inciso.LONGITUD = tB_CodigoPostal.LongitudFPL;
                                    }
                                }
                            }
                            else
                            {
                                if (inciso.PRIMERA_LINEA_MAR == 1)
                                {
                                    if (inciso.LATITUD == null || inciso.LONGITUD == null || inciso.LATITUD == 0 || inciso.LONGITUD == 0)
                                    {
                                        Database.Models.Entity.TB_CodigoPostal tB_CodigoPostal = _applicationDbContext.TB_CodigoPostal.AsNoTracking().FirstOrDefault(i => i.CP == inciso.CODIGO_LOCALIZACION);
                                        if (tB_CodigoPostal != null)
                                        {
                                            inciso.LATITUD = tB_CodigoPostal.LatitudEPL;
                                            inciso.LONGITUD = tB_CodigoPostal.LongitudEPL;
                                        }
                                    }
                                }

                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Each required field is tested on its own, so an item missing all three gets three
        /// separate errors.
        /// </summary>
        public void ValidaEstructura(Database.Models.Entity.TB_Inciso inciso)
        {
            if(inciso.USO_INMUEBLE == null)
            {
                fields.Add(new FieldValidator("USO_INMUEBLE", "El campo es obligatorio", inciso.Id, RVALIDACION.ERROR));
            }

            if (inciso.TIPO_CONSTRUCCION == null)
            {
                fields.Add(new FieldValidator("TIPO_CONSTRUCCION", "El campo es obligatorio", inciso.Id, RVALIDACION.ERROR));
            }

            if (inciso.NUM_PISOS == null)
            {
                fields.Add(new FieldValidator("NUM_PISOS", "El campo es obligatorio", inciso.Id, RVALIDACION.ERROR));
            }
        }
    }
}
