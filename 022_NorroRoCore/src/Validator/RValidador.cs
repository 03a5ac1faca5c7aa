/*
 * Validates policy and item records by appending FieldValidator entries to the fields list
 * inherited from Validador. Each entry carries a field name, a message, an ERROR or WARNING
 * severity and, for item checks, the item Id. None of these methods throws or returns a verdict. A
 * caller runs the checks on one instance and then asks CountErrors, which counts ERROR and
 * ERROR_WARNING entries but not warnings. Entries pile up across calls and items until ResetErrors
 * replaces the list. ValidaLocalizacion and ValidaEstructura can also write corrected values back
 * into the item.
 */
using NorroRo.Common;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;

namespace NorroRo.Core.Validator
{
    public class RValidador : Validador, IValidador
    {
        protected ApplicationDbContext _applicationDbContext;
        public RValidador(ApplicationDbContext applicationDbContext) 
        {
            // The base class declares fields without creating it, so the list must exist here
            // before any Add call.
            fields = new List<FieldValidator>();
            this._applicationDbContext = applicationDbContext;
        }

        /// <summary>
        /// DateTime.MinValue, the default of DateTime, is treated as an unset date. Policy entries
        /// use the FieldValidator constructor without an item Id. Other policy types get no checks
        /// here.
        /// </summary>
        public void ValidaPoliza(TB_Poliza poliza)
        {
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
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
        /// Only INDEPENDIENTE and SEMIAGRUPADA policies are checked, and they get different rule
        /// sets. Any other type records nothing.
        /// </summary>
        public void ValidaFinancieros(TB_Poliza poliza, TB_Inciso inciso)
        {
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                if (inciso.PORCENTAJE_RETENCION == null)
                {
                    fields.Add(new FieldValidator("PORCENTAJE_RETENCION", "El campo de porcentaje de retención es obligatorio.", inciso.Id, RVALIDACION.ERROR));
                }
                else
                {
                    // Zero passes the 0 to 100 range check below, so for HIDRO it gets its own
                    // error; other branches accept zero.
                    if (inciso.PORCENTAJE_RETENCION == 0 && inciso.RAMO == RAMO.HIDRO)
                    {
                        fields.Add(new FieldValidator("PORCENTAJE_RETENCION", "El valor 0 es no es válido para el porcentaje de retención.", inciso.Id, RVALIDACION.ERROR));
                    }
                    // The range is inclusive at both ends. For example, 150 or -5 each add one
                    // range error. A HIDRO zero adds only the zero-specific error, because 0 is
                    // inside the range.
                    if (inciso.PORCENTAJE_RETENCION < 0 || inciso.PORCENTAJE_RETENCION > 100)
                    {
                        fields.Add(new FieldValidator("PORCENTAJE_RETENCION", "El valor para el porcentaje de retención debe ser entre 0 y 100.", inciso.Id, RVALIDACION.ERROR));
                    }
                }
                // A null or empty type records the required-field error and skips all the
                // branch-specific limit checks below.
                if (string.IsNullOrEmpty(inciso.TIPO_PRIMER_RIESGO))
                {
                    fields.Add(new FieldValidator("TIPO_PRIMER_RIESGO", "El campo de tipo primer riesgo es obligatorio.", inciso.Id, RVALIDACION.ERROR));
                }
                else
                {
                    if (inciso.RAMO == RAMO.HIDRO)
                    {
                        // For HIDRO the first-risk type is a single character; only "1" and "2"
                        // trigger limit checks, and any other single character passes without
                        // them.
                        if (inciso.TIPO_PRIMER_RIESGO.Length != 1)
                        {
                            fields.Add(new FieldValidator("TIPO_PRIMER_RIESGO", "El formato del campo es incorrecto.", inciso.Id, RVALIDACION.ERROR));
                        }
                        else
                        {
                            // Example: INM 100000 plus CONT 50000 gives 150000, so a
                            // COMB_LIMITE_MAXIMO of 160000 is recorded as an error.
                            if (inciso.TIPO_PRIMER_RIESGO == "1")
                            {
                                double sumaAsegurable = inciso.INM_VALOR_ASEGURABLE + inciso.CONT_VALOR_ASEGURABLE;
                                if (inciso.COMB_LIMITE_MAXIMO > sumaAsegurable)
                                {
                                    fields.Add(new FieldValidator("MONTO_PRIMER_RIESGO", "El Monto primer riego no pueder ser mayor a la suma de los asegurables de Inmuebles y Contenido.", inciso.Id, RVALIDACION.ERROR));
                                }
                                if (inciso.CONSEC_LIMITE_MAXIMO > inciso.CONSEC_VALOR_ASEGURABLE)
                                {
                                    fields.Add(new FieldValidator("CONSEC_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", inciso.Id, RVALIDACION.ERROR));
                                }
                                // A HIDRO item keeps its CONSEC_PERIODO_COBERTURA (days) in
                                // INM_LIMITE_MAXIMO, as IncisoService stores it.
                                if (inciso.INM_LIMITE_MAXIMO > 365 || inciso.INM_LIMITE_MAXIMO < 0)
                                {
                                    fields.Add(new FieldValidator("CONSEC_PERIODO_COBERTURA", "El rango de valor es de 0 a 365 días.", inciso.Id, RVALIDACION.ERROR));
                                }
                                if (inciso.CONVENIO_LIMITE_MAXIMO > inciso.CONVENIO_VALOR_ASEGURABLE)
                                {
                                    fields.Add(new FieldValidator("CONVENIO_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", inciso.Id, RVALIDACION.ERROR));
                                }
                            }
                            // Here the total also includes CONSEC. Using the numbers above with
                            // CONSEC 20000, the sum is 170000, so 160000 passes. No CONSEC limit
                            // or period check runs under type "2".
                            if (inciso.TIPO_PRIMER_RIESGO == "2")
                            {
                                double sumaAsegurable = inciso.INM_VALOR_ASEGURABLE + inciso.CONT_VALOR_ASEGURABLE + inciso.CONSEC_VALOR_ASEGURABLE;
                                if (inciso.COMB_LIMITE_MAXIMO > sumaAsegurable)
                                {
                                    fields.Add(new FieldValidator("MONTO_PRIMER_RIESGO", "El Monto primer riego no pueder ser mayor a la suma de los asegurables de Inmuebles, Contenido y Consecuenciales.", inciso.Id, RVALIDACION.ERROR));
                                }
                                if (inciso.CONVENIO_LIMITE_MAXIMO > inciso.CONVENIO_VALOR_ASEGURABLE)
                                {
                                    fields.Add(new FieldValidator("MONTO_PRIMER_RIESGO", "El limite máximo no pueder ser mayor al asegurable.", inciso.Id, RVALIDACION.ERROR));
                                }
                            }
                        }
                    }
                    // For SISMO the first-risk type is four characters, one flag per
                    // coverage; a '0' in a position turns on the limit and percentage checks for
                    // that coverage. Any other character skips them.
                    if (inciso.RAMO == RAMO.SISMO)
                    {
                        if (inciso.TIPO_PRIMER_RIESGO.Length != 4)
                        {
                            fields.Add(new FieldValidator("TIPO_PRIMER_RIESGO", "El formato del campo es incorrecto.", inciso.Id, RVALIDACION.ERROR));
                        }
                        else
                        {
                            // Example: "0101" runs the checks for position 0 (INM) and position 2
                            // (CONSEC), and skips CONT and CONVENIO.
                            if (inciso.TIPO_PRIMER_RIESGO[0] == '0')
                            {
                                if (inciso.INM_LIMITE_MAXIMO > inciso.INM_VALOR_ASEGURABLE)
                                {
                                    fields.Add(new FieldValidator("INM_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", inciso.Id, RVALIDACION.ERROR));
                                }
                                // ValidaPorcentaje records an error for a null value or one
                                // outside 0 to 100. Its return value is not used here; only the
                                // recorded entries matter.
                                ValidaPorcentaje("INM_DEDUCIBLE", inciso.Id, inciso.INM_DEDUCIBLE);
                                ValidaPorcentaje("INM_COASEGURO", inciso.Id, inciso.INM_COASEGURO);
                            }
                            if (inciso.TIPO_PRIMER_RIESGO[1] == '0')
                            {
                                if (inciso.CONT_LIMITE_MAXIMO > inciso.CONT_VALOR_ASEGURABLE)
                                {
                                    fields.Add(new FieldValidator("CONT_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", inciso.Id, RVALIDACION.ERROR));
                                }
                                ValidaPorcentaje("CONT_DEDUCIBLE", inciso.Id, inciso.CONT_DEDUCIBLE);
                                ValidaPorcentaje("CONT_COASEGURO", inciso.Id, inciso.CONT_COASEGURO);
                            }
                            // Position 2 checks the CONSEC limit together with the CONSEC
                            // percentages.
                            if (inciso.TIPO_PRIMER_RIESGO[2] == '0')
                            {
                                if (inciso.CONSEC_LIMITE_MAXIMO > inciso.CONSEC_VALOR_ASEGURABLE)
                                {
                                    fields.Add(new FieldValidator("CONSEC_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", inciso.Id, RVALIDACION.ERROR));
                                }
                                ValidaPorcentaje("CONSEC_DEDUCIBLE", inciso.Id, inciso.CONSEC_DEDUCIBLE);
                                ValidaPorcentaje("CONSEC_COASEGURO", inciso.Id, inciso.CONSEC_COASEGURO);
                            }
                            // Position 3 checks the CONVENIO limit together with the CONVENIO
                            // percentages.
                            if (inciso.TIPO_PRIMER_RIESGO[3] == '0')
                            {
                                if (inciso.CONVENIO_LIMITE_MAXIMO > inciso.CONVENIO_VALOR_ASEGURABLE)
                                {
                                    fields.Add(new FieldValidator("CONVENIO_LIMITE_MAXIMO", "El limite máximo no pueder ser mayor al asegurable.", inciso.Id, RVALIDACION.ERROR));
                                }
                                ValidaPorcentaje("CONVENIO_DEDUCIBLE", inciso.Id, inciso.CONVENIO_DEDUCIBLE);
                                ValidaPorcentaje("CONVENIO_COASEGURO", inciso.Id, inciso.CONVENIO_COASEGURO);
                            }
                        }
                    }
                }
            }
            // For SEMIAGRUPADA, all eight percentages are checked whatever the RAMO or the
            // first-risk type. Retention and first-risk type are not required for these policies.
            if (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
            {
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
        /// This can change the item: a SISMO country code other than 52 is replaced with 52,
        /// and only a warning is recorded.
        /// </summary>
        public void ValidaLocalizacion(TB_Inciso inciso)
        {
            if (inciso.RAMO == RAMO.SISMO)
            {
                if (inciso.CLAVE_PAIS != 52)
                {
                    // Because this is a WARNING, CountErrors ignores it. The item then passes with
                    // the value replaced below.
                    fields.Add(new FieldValidator("CLAVE_PAIS", "El campo no corresponde al de México. Se realiza asingación", inciso.Id, RVALIDACION.WARNING));
                    inciso.CLAVE_PAIS = 52;
                }
            }
            if(inciso.RAMO == RAMO.HIDRO)
            {
                // The range is inclusive, so 10 passes and 12 adds a warning. That warning does
                // not count as an error.
                if(inciso.SOBREELEVACION_DESPLANTE < -10 || inciso.SOBREELEVACION_DESPLANTE > 10)
                {
                    fields.Add(new FieldValidator("SOBREELEVACION_DESPLANTE", "Verifique el valor del campo Sobreelevación de desplante de la planta baja. El rango es de -10 metros a 10 metros.", inciso.Id, RVALIDACION.WARNING));
                }
            }
            // A location code is required only when either coordinate is missing. When both
            // coordinates are present, CODIGO_LOCALIZACION is not checked.
            if (inciso.LONGITUD == null || inciso.LATITUD == null)
            {
                // The same CODIGO_LOCALIZACION property is tested for every RAMO. Only the field
                // name put on the entry changes: CODIGO_LOCALIZACION for SISMO and CODIGO_POSTAL
                // for any other RAMO.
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
            }
        }

        /// <summary>
        /// Has a side effect on items outside SISMO: a null TIPO_CONSTRUCCION becomes an
        /// empty string with no error, so later code sees a non-null value.
        /// </summary>
        public void ValidaEstructura(TB_Inciso inciso)
        {
            // USO_INMUEBLE and NUM_PISOS are required for every RAMO. The branch test below
            // decides only between requiring TIPO_CONSTRUCCION and requiring TIPO_CUBIERTA.
            if (inciso.USO_INMUEBLE == null)
            {
                fields.Add(new FieldValidator("USO_INMUEBLE", "El campo es obligatorio", inciso.Id, RVALIDACION.ERROR)); 
            }
            if (inciso.RAMO == RAMO.SISMO)
            {
                if (inciso.TIPO_CONSTRUCCION == null)
                {
                    fields.Add(new FieldValidator("TIPO_CONSTRUCCION", "El campo es obligatorio", inciso.Id, RVALIDACION.ERROR));
                }
            }
            else
            {
                if (inciso.TIPO_CUBIERTA == null)
                {
                    fields.Add(new FieldValidator("TIPO_CUBIERTA", "El campo es obligatorio", inciso.Id, RVALIDACION.ERROR));
                }
                if (inciso.TIPO_CONSTRUCCION == null)
                {
                    inciso.TIPO_CONSTRUCCION = "";
                }
            }
            // A null floor count is recorded here. CalculoTarifasSismo would still accept that
            // item and set TIPO_INMUEBLE_AMIS to an empty string.
            if (inciso.NUM_PISOS == null)
            {
                fields.Add(new FieldValidator("NUM_PISOS", "El campo es obligatorio", inciso.Id, RVALIDACION.ERROR));
            }
        }

    }
}
