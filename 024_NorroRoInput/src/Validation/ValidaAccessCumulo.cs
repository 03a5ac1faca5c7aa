/*
 * Configures ValidaAccess for cumulus imports, pairing ValidacionCumulo with column lists keyed by
 * ID_Contrato rather than a policy number.
 */
using System.Collections.Generic;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Locale;

namespace NorroRo.Input.Validation
{

    public class ValidaAccessCumulo : ValidaAccess
    {

        public ValidaAccessCumulo(ILogger logger, TypeImportDB _typeAccess, bool toleranciaErrores, IHubService noticationService = null)
         : base(logger, toleranciaErrores)
        {
            accessValidador = new ValidacionCumulo(logger, _typeAccess);

            FieldsTB_Capas = new List<string>() { "ID_Contrato", "NumeroCapa", "Retencion",
                    "LimiteMaximo", "Coaseguro"};
            // Uses Tipo where the policy-based variants use TipoPoliza.
            FieldsTB_DatosGenerales = new List<string>() { "ID_Contrato", "Tipo", "FechaInicio", "FechaFin",
                    "Ramo" };
            // Adds GIRO and NUM_CUMULO and has single DEDUCIBLE and COASEGURO columns instead of
            // the INM_/CONT_/CONSEC_/CONVENIO_ split used elsewhere.
            FieldsTB_Incisos = new List<string>() { "ID_Contrato","CLAVE_PAIS", "RAMO" ,"GIRO", "NUM_CUMULO",
                    "INM_VALOR_ASEGURABLE", "CONT_VALOR_ASEGURABLE", "CONSEC_VALOR_ASEGURABLE",
                    "CONVENIO_VALOR_ASEGURABLE", "DEDUCIBLE", "COASEGURO"};
        }

    }

}
