/*
 * Configures ValidaAccess for the non-valuable import with ValidacionNoValuable, where only the
 * incisos table has expected columns.
 */
using System.Collections.Generic;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Locale;

namespace NorroRo.Input.Validation
{

    public class ValidaAccessNoValuable : ValidaAccess
    {

        public ValidaAccessNoValuable(ILogger logger, TypeImportDB _typeAccess, bool toleranciaErrores, IHubService noticationService = null)
         : base(logger, toleranciaErrores)
        {
            accessValidador = new ValidacionNoValuable(logger, _typeAccess);

            // These are empty lists rather than null, so a loop over them finds no columns instead
            // of failing on a null reference.
            FieldsTB_Capas = new List<string>() {};
            FieldsTB_DatosGenerales = new List<string>() {};
            FieldsTB_Incisos = new List<string>() { "NUM_REGISTRO", "NUM_POLIZA", "TIPO_RIESGO", "DESCRIPCION", "FECHA_INICIO", "FECHA_FIN",
                    "SUMA_ASEGURADA", "PRIMA_EMITIDA", "FACTOR_RETENCION"};

        }


    }

}
