/*
 * Configures ValidaAccess for regulatory earthquake imports. The constructor passes the logging
 * and tolerance settings to the base and selects ValidacionRegulatoriaSismo. It fills the same
 * capas and datos generales columns as the Actualizada variant, an incisos list and the earthquake
 * group, and it sets no hydro group.
 */
using System.Collections.Generic;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Locale;

namespace NorroRo.Input.Validation
{

    public class ValidaAccessRegulatoriaSismo : ValidaAccess
    {

        public ValidaAccessRegulatoriaSismo(ILogger logger, TypeImportDB _typeAccess, bool toleranciaErrores, IHubService noticationService = null)
         : base(logger, toleranciaErrores)
        {
            accessValidador = new ValidacionRegulatoriaSismo(logger, _typeAccess);

            FieldsTB_Capas = new List<string>() { "NumeroPoliza", "NumeroCapa", "Retencion",
                    "LimiteMaximo", "Coaseguro"};
            FieldsTB_DatosGenerales = new List<string>() { "NumeroPoliza", "TipoPoliza", "FechaInicio", "FechaFin",
                    "Ramo" };
            // This matches the Actualizada incisos list entry for entry, except that CLASE_SISMO
            // takes the place of TIPO_CONSTRUCCION.
            FieldsTB_Incisos = new List<string>() { "NUM_REGISTRO", "NUM_POLIZA", "RAMO", "FECHA_INICIO", "FECHA_FIN",
                    "INM_VALOR_ASEGURABLE", "CONT_VALOR_ASEGURABLE", "CONSEC_VALOR_ASEGURABLE",
                    "CONVENIO_VALOR_ASEGURABLE", "PORCENTAJE_RETENCION", "TIPO_PRIMER_RIESGO",
                    "COMB_LIMITE_MAXIMO", "INM_LIMITE_MAXIMO", "CONT_LIMITE_MAXIMO", "CONSEC_LIMITE_MAXIMO",
                    "CONVENIO_LIMITE_MAXIMO", "COMB_DEDUCIBLE", "INM_DEDUCIBLE", "CONT_DEDUCIBLE",
                    "CONSEC_DEDUCIBLE", "CONVENIO_DEDUCIBLE", "COMB_COASEGURO", "INM_COASEGURO",
                    "CONT_COASEGURO", "CONSEC_COASEGURO", "CONVENIO_COASEGURO", "CLAVE_PAIS", "CODIGO_LOCALIZACION",
                    "LONGITUD", "LATITUD",
                    "CLASE_SISMO", "USO_INMUEBLE", "NUM_PISOS", "IRRE_PLANTA" };
            // These are the same earthquake columns, in the same order, as in the Actualizada
            // variant.
            TB_IncisosSismo = new List<string>() { "AÑO_CONSTRUCCION", "COLUMNAS_CORTAS", "SOBREPESO", "GOLPETEO", "ESQUINA",
                    "IRRE_ELEVACION", "HUNDIMIENTOS", "DAÑOS_PREVIOS", "FUE_REPARADO", "FUE_REFORZADO",
                    "AÑO_REFUERZO"};

            // The service is optional and is null when omitted.
            this.noticationService = noticationService;
        }

    }

}
