using Microsoft.EntityFrameworkCore;
using NorroRo.Common;
using NorroRo.Config;
using System;
using System.Collections.Generic;
using System.Linq;


namespace NorroRo.Core.Validator
{
    /// <summary>
    /// Validator for one business line. Each check appends its findings to fields instead of
    /// throwing, so a reused instance keeps the results of earlier calls.
    /// </summary>
    public class AValidador : Validador, IValidador 
    {
        protected Database.Models.ApplicationDbContext _applicationDbContext;

        public AValidador(Database.Models.ApplicationDbContext applicationDbContext)
        {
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
                // DateTime.MinValue is the default of an unset DateTime, so it is treated as a
                // missing date.
                if (poliza.FechaInicio.Equals(DateTime.MinValue))
                {
                    // Policy-level findings carry no inciso Id.
                    fields.Add(new FieldValidator("FECHA_INICIO", "El campo es obligatorio", RVALIDACION.ERROR));
                }
                if (poliza.FechaFin.Equals(DateTime.MinValue))
                {
                    fields.Add(new FieldValidator("FECHA_FIN", "El campo es obligatorio", RVALIDACION.ERROR));
                }
            }
        }

        public void ValidaFinancieros(Database.Models.Entity.TB_Poliza poliza, Database.Models.Entity.TB_Inciso incisos)
        { 
            if(poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                ValidaPorcentaje("PORCENTAJE_RETENCION", incisos.Id, incisos.PORCENTAJE_RETENCION);

                // A null or empty type records one error, and none of the per-coverage checks run.
                if (string.IsNullOrEmpty(incisos.TIPO_PRIMER_RIESGO))
                {
                    fields.Add(new FieldValidator("TIPO_PRIMER_RIESGO", "El campo de tipo primer riesgo es obligatorio.", incisos.Id, RVALIDACION.ERROR));
                }
                else
                {
                    // TIPO_PRIMER_RIESGO must be exactly four characters, one per coverage block
                    // below. A '0' at a position turns on that block's checks, and any other
                    // character skips it. For example, "0101" runs only the first and third
                    // blocks.
                    if (incisos.TIPO_PRIMER_RIESGO.Length != 4)
                    {
                        fields.Add(new FieldValidator("TIPO_PRIMER_RIESGO", "El formato del campo es incorrecto.", incisos.Id, RVALIDACION.ERROR));
                    }
                    else
                    {
                        // VALIDACIONES =>> EDIFICIO PPAL // EDIFICIO REAL
                        if (incisos.TIPO_PRIMER_RIESGO.ElementAt(0) == '0')
                        {
                            
                            // A limit equal to the insurable value passes. Only a strictly greater
                            // limit is an error.
                            if (incisos.INM_LIMITE_MAXIMO > incisos.INM_VALOR_ASEGURABLE)
                                fields.Add(new FieldValidator("INM_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", incisos.Id, RVALIDACION.ERROR));

                            ValidaPorcentaje("INM_DEDUCIBLE", incisos.Id, incisos.INM_DEDUCIBLE);
                            ValidaPorcentaje("INM_COASEGURO", incisos.Id, incisos.INM_COASEGURO);
                        }

                        // VALIDACIONES =>> CONTS
                        if (incisos.TIPO_PRIMER_RIESGO.ElementAt(1) == '0')
                        {

                            if (incisos.CONT_LIMITE_MAXIMO > incisos.CONT_VALOR_ASEGURABLE)
                                fields.Add(new FieldValidator("CONT_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", incisos.Id, RVALIDACION.ERROR));

                            ValidaPorcentaje("CONT_DEDUCIBLE", incisos.Id, incisos.CONT_DEDUCIBLE);
                            ValidaPorcentaje("CONT_COASEGURO", incisos.Id, incisos.CONT_COASEGURO);
                        }

                        // VALIDACIONES =>> CONSECUENCIALES
                        if (incisos.TIPO_PRIMER_RIESGO.ElementAt(2) == '0')
                        {

                            if (incisos.CONSEC_LIMITE_MAXIMO > incisos.CONSEC_VALOR_ASEGURABLE)
                                fields.Add(new FieldValidator("CONSEC_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", incisos.Id, RVALIDACION.ERROR));

                            ValidaPorcentaje("CONSEC_DEDUCIBLE", incisos.Id, incisos.CONSEC_DEDUCIBLE);
                            ValidaPorcentaje("CONSEC_COASEGURO", incisos.Id, incisos.CONSEC_COASEGURO);
                        }

                        // VALIDACIONES =>> ENTORNO
                        if (incisos.TIPO_PRIMER_RIESGO.ElementAt(3) == '0')
                        {

                            if (incisos.CONVENIO_LIMITE_MAXIMO > incisos.CONVENIO_VALOR_ASEGURABLE)
                                fields.Add(new FieldValidator("CONVENIO_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", incisos.Id, RVALIDACION.ERROR));

                            ValidaPorcentaje("CONVENIO_DEDUCIBLE", incisos.Id, incisos.CONVENIO_DEDUCIBLE);
                            ValidaPorcentaje("CONVENIO_COASEGURO", incisos.Id, incisos.CONVENIO_COASEGURO);
                        }
                    }
                }
            }

            // VALIDACIONES =>> ESQUEMA I
            if(poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
            {
                ValidaPorcentaje("INM_DEDUCIBLE", incisos.Id, incisos.INM_DEDUCIBLE);
                ValidaPorcentaje("CONT_DEDUCIBLE", incisos.Id, incisos.CONT_DEDUCIBLE);
                ValidaPorcentaje("CONSEC_DEDUCIBLE", incisos.Id, incisos.CONSEC_DEDUCIBLE);
                ValidaPorcentaje("CONVENIO_DEDUCIBLE", incisos.Id, incisos.CONVENIO_DEDUCIBLE);

                ValidaPorcentaje("INM_COASEGURO", incisos.Id, incisos.INM_COASEGURO);
                ValidaPorcentaje("CONT_COASEGURO", incisos.Id, incisos.CONT_COASEGURO);
                ValidaPorcentaje("CONSEC_COASEGURO", incisos.Id, incisos.CONSEC_COASEGURO);
                ValidaPorcentaje("CONVENIO_COASEGURO", incisos.Id, incisos.CONVENIO_COASEGURO);
            }
        }

        public void ValidaLocalizacion(Database.Models.Entity.TB_Inciso incisos)
        {
            // Only HIDRO checks the ground-floor elevation. A null value is skipped, and -10
            // and 10 are both accepted. Out-of-range values give a warning, not an error.
            if (incisos.RAMO == RAMO.HIDRO)
            {
                if (incisos.SOBREELEVACION_DESPLANTE != null && (incisos.SOBREELEVACION_DESPLANTE < -10 || incisos.SOBREELEVACION_DESPLANTE > 10))
                {
                    fields.Add(new FieldValidator("SOBREELEVACION_DESPLANTE", "Verifique el valor del campo Sobreelevación de desplante de la planta baja. El rango es de -10 metros a 10 metros.", incisos.Id, RVALIDACION.WARNING));

                }
            }

            // Lookup and errors happen only when a coordinate is null. If both are set, even to 0,
            // this block is skipped entirely.
            if (incisos.LONGITUD == null || incisos.LATITUD == null)
            {
                // The reported field name depends on the line: SISMO calls the code
                // CODIGO_LOCALIZACION, others call it CODIGO_POSTAL.
                if (incisos.CODIGO_LOCALIZACION == null)
                {
                    if (incisos.RAMO == RAMO.SISMO)
                    {
                        fields.Add(new FieldValidator("CODIGO_LOCALIZACION", "El campo se encuentra vacío. Imposible de asingar coordendas.", incisos.Id, RVALIDACION.ERROR));
                    }
                    else
                    {
                        fields.Add(new FieldValidator("CODIGO_POSTAL", "El campo se encuentra vacío. Imposible de asingar coordendas.", incisos.Id, RVALIDACION.ERROR));
                    }
                }
                else
                {
                    // The country key must be one of the configured regions before any postal-code
                    // lookup is tried.
                    if (!ConfigManager.GetConfig().REGION.Contains(incisos.CLAVE_PAIS))
                    {
                        fields.Add(new FieldValidator("CLAVE_PAIS", "El campo no corresponde a ninguna de las regiones configuradas.", incisos.Id, RVALIDACION.ERROR));
                    }
                    else
                    {
                        double[] coordenadas = new double[2];
                        if (incisos.RAMO == RAMO.SISMO)
                        {
                            if (incisos.LATITUD == null || incisos.LONGITUD == null || incisos.LATITUD == 0 || incisos.LONGITUD == 0)
                            {
                                // This is a read-only query that takes the first row whose CP
                                // matches. If no row is found, nothing is assigned and no error is
                                // recorded.
                                Database.Models.Entity.TB_CodigoPostal tB_CodigoPostal = _applicationDbContext.TB_CodigoPostal.AsNoTracking().FirstOrDefault(i => i.CP == incisos.CODIGO_LOCALIZACION);
                                if (tB_CodigoPostal != null)
                                {
                                    coordenadas[1] = tB_CodigoPostal.LatitudFPL;
                                    coordenadas[0] = tB_CodigoPostal.LongitudFPL;
                                    incisos.LATITUD = coordenadas[1];
                                    incisos.LONGITUD = coordenadas[0];
                                }
                            }
                        }
                        else
                        {
                            // Only PRIMERA_LINEA_MAR equal to 1 selects the EPL columns. Any other
                            // value, including null, uses the FPL columns.
                            if (incisos.PRIMERA_LINEA_MAR != 1)
                            {
                                if (incisos.LATITUD == null || incisos.LONGITUD == null || incisos.LATITUD == 0 || incisos.LONGITUD == 0)
                                {
                                    Database.Models.Entity.TB_CodigoPostal tB_CodigoPostal = _applicationDbContext.TB_CodigoPostal.AsNoTracking().FirstOrDefault(i => i.CP == incisos.CODIGO_LOCALIZACION);
                                    if (tB_CodigoPostal != null)
                                    {
                                        // Coordinates are written into the inciso itself, so the
                                        // caller sees the filled values after validation.
                                        incisos.LATITUD = tB_CodigoPostal.LatitudFPL;
                                        incisos.LONGITUD = tB_CodigoPostal.LongitudFPL;
                                    }
                                }
                            }
                            else
                            {
                                if (incisos.PRIMERA_LINEA_MAR == 1)
                                {
                                    if (incisos.LATITUD == null || incisos.LONGITUD == null || incisos.LATITUD == 0 || incisos.LONGITUD == 0)
                                    {
                                        Database.Models.Entity.TB_CodigoPostal tB_CodigoPostal = _applicationDbContext.TB_CodigoPostal.AsNoTracking().FirstOrDefault(i => i.CP == incisos.CODIGO_LOCALIZACION);
                                        if (tB_CodigoPostal != null)
                                        {
                                            incisos.LATITUD = tB_CodigoPostal.LatitudEPL;
                                            incisos.LONGITUD = tB_CodigoPostal.LongitudEPL;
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
        /// Each missing building field adds its own error, so one inciso can produce up to three.
        /// </summary>
        public void ValidaEstructura(Database.Models.Entity.TB_Inciso incisos)
        {
            if(incisos.USO_INMUEBLE == null)
            {
                fields.Add(new FieldValidator("USO_INMUEBLE", "El campo es obligatorio", incisos.Id, RVALIDACION.ERROR));
            }

            if (incisos.TIPO_CONSTRUCCION == null)
            {
                fields.Add(new FieldValidator("TIPO_CONSTRUCCION", "El campo es obligatorio", incisos.Id, RVALIDACION.ERROR));
            }

            if (incisos.NUM_PISOS == null)
            {
                fields.Add(new FieldValidator("NUM_PISOS", "El campo es obligatorio", incisos.Id, RVALIDACION.ERROR));
            }
        }
    }
}
