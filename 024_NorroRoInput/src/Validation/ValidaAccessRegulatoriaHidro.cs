/*
 * Configures ValidaAccess for regulatory hydro imports. The constructor passes the logging and
 * tolerance settings to the base and selects ValidacionRegulatoriaHidro. It fills the capas, datos
 * generales and incisos column lists and the hydro-specific group, and it sets no earthquake
 * group.
 */
using System.Collections.Generic;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Locale;

namespace NorroRo.Input.Validation
{

    public class ValidaAccessRegulatoriaHidro : ValidaAccess
    {

        public ValidaAccessRegulatoriaHidro(ILogger logger, TypeImportDB _typeAccess, bool toleranciaErrores, IHubService noticationService = null)
         : base(logger, toleranciaErrores)
        {
            accessValidador = new ValidacionRegulatoriaHidro(logger,_typeAccess);

            FieldsTB_Capas = new List<string>() {"NumeroPoliza", "NumeroCapa", "Retencion",
                "LimiteMaximo", "Coaseguro"};
            // There is no Ramo column here, unlike in the Actualizada and RegulatoriaSismo
            // variants.
            FieldsTB_DatosGenerales = new List<string>() { "NumeroPoliza", "TipoPoliza", "FechaInicio",
                "FechaFin"};

            // Location uses CLAVE_ESTADO and CODIGO_POSTAL instead of CLAVE_PAIS and
            // CODIGO_LOCALIZACION. There are no COMB_ columns, and limits appear only for the
            // CONSEC and CONVENIO parts, alongside MONTO_PRIMER_RIESGO and
            // CONSEC_PERIODO_COBERTURA.
            FieldsTB_Incisos = new List<string>() { "NUM_REGISTRO", "NUM_POLIZA", "FECHA_INICIO", "FECHA_FIN",
                    "INM_VALOR_ASEGURABLE", "CONT_VALOR_ASEGURABLE", "CONSEC_VALOR_ASEGURABLE",
                    "CONVENIO_VALOR_ASEGURABLE", "PORCENTAJE_RETENCION", "TIPO_PRIMER_RIESGO",
                    "MONTO_PRIMER_RIESGO", "CONSEC_LIMITE_MAXIMO", "CONSEC_PERIODO_COBERTURA",
                    "CONVENIO_LIMITE_MAXIMO", "INM_DEDUCIBLE", "CONT_DEDUCIBLE",
                    "CONSEC_DEDUCIBLE", "CONVENIO_DEDUCIBLE", "INM_COASEGURO", "CONT_COASEGURO",
                    "CONSEC_COASEGURO", "CONVENIO_COASEGURO", "CLAVE_ESTADO",
                    "CODIGO_POSTAL", "LONGITUD", "LATITUD",
                    "USO_INMUEBLE",
                    "NUM_PISOS", "IRRE_PLANTA"};

            // Compared with the Actualizada hydro group, this adds RUGOSIDAD and uses
            // OTROS_FACHADA in place of FACHADA.
            TB_IncisosHidro = new List<string>() { "SOBREELEVACION_DESPLANTE", "PRIMERA_LINEA_MAR", "PRIMERA_LINEA_LAGO",
                    "RUGOSIDAD", "PISO", "TIPO_CUBIERTA", "FORMA_CUBIERTA", "OBJETOS_CERCA", "AZOTEA",
                    "TAMAÑO_CRISTAL", "TIPO_VENTANAS", "TIPO_DOMOS", "SOPORTE_VENTANA",
                    "PORCENTAJE_CRISTAL_FACHADAS", "PORCENTAJE_DOMOS", "OTROS_FACHADA", "MUROS_CONTENCION"};

            // The service is optional and stays null when the caller leaves it out.
            this.noticationService = noticationService;
        }

    }

}
