/*
 * Configures ValidaAccess for the updated import format. The constructor hands the logger and
 * error-tolerance flag to the base class and picks ValidacionActualizado as the validator. It then
 * fills the inherited column-name lists for capas, datos generales and incisos, plus both an
 * earthquake group and a hydro group.
 */
using System.Collections.Generic;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Locale;

namespace NorroRo.Input.Validation
{

    public class ValidaAccessActualizada : ValidaAccess
    {

        public ValidaAccessActualizada(ILogger logger, TypeImportDB _typeAccess, bool toleranciaErrores, IHubService noticationService = null)
         : base(logger, toleranciaErrores)
        {
            // The validator gets the same logger together with _typeAccess, which is used only
            // here and never reaches the base constructor.
            accessValidador = new ValidacionActualizado(logger, _typeAccess);

            FieldsTB_Capas = new List<string>() { "NumeroPoliza", "NumeroCapa", "Retencion",
                    "LimiteMaximo", "Coaseguro"};
            FieldsTB_DatosGenerales = new List<string>() { "NumeroPoliza", "TipoPoliza", "FechaInicio", "FechaFin",
                    "Ramo" };
            // Location is given by CLAVE_PAIS and CODIGO_LOCALIZACION, and TIPO_CONSTRUCCION sits
            // where the RegulatoriaSismo list has CLASE_SISMO.
            FieldsTB_Incisos = new List<string>() { "NUM_REGISTRO", "NUM_POLIZA", "RAMO", "FECHA_INICIO", "FECHA_FIN",
                    "INM_VALOR_ASEGURABLE", "CONT_VALOR_ASEGURABLE", "CONSEC_VALOR_ASEGURABLE",
                    "CONVENIO_VALOR_ASEGURABLE", "PORCENTAJE_RETENCION", "TIPO_PRIMER_RIESGO",
                    "COMB_LIMITE_MAXIMO", "INM_LIMITE_MAXIMO", "CONT_LIMITE_MAXIMO", "CONSEC_LIMITE_MAXIMO",
                    "CONVENIO_LIMITE_MAXIMO", "COMB_DEDUCIBLE", "INM_DEDUCIBLE", "CONT_DEDUCIBLE",
                    "CONSEC_DEDUCIBLE", "CONVENIO_DEDUCIBLE", "COMB_COASEGURO", "INM_COASEGURO","CONT_COASEGURO","CONSEC_COASEGURO","CONVENIO_COASEGURO","CLAVE_PAIS", "CODIGO_LOCALIZACION",
                    "LONGITUD", "LATITUD", "TIPO_CONSTRUCCION", "USO_INMUEBLE",

                    "NUM_PISOS", "IRRE_PLANTA"};

            // Both the earthquake and hydro groups are filled here, whereas the regulatory
            // variants each fill only their own group.
            TB_IncisosSismo = new List<string>() { "AÑO_CONSTRUCCION", "COLUMNAS_CORTAS", "SOBREPESO", "GOLPETEO", "ESQUINA",
                    "IRRE_ELEVACION", "HUNDIMIENTOS", "DAÑOS_PREVIOS", "FUE_REPARADO", "FUE_REFORZADO",
                    "AÑO_REFUERZO"};

            // This group uses FACHADA where RegulatoriaHidro has OTROS_FACHADA, and it has no
            // RUGOSIDAD column.
            TB_IncisosHidro = new List<string>() { "SOBREELEVACION_DESPLANTE", "PRIMERA_LINEA_MAR", "PRIMERA_LINEA_LAGO",
                    "PISO", "TIPO_CUBIERTA", "FORMA_CUBIERTA", "OBJETOS_CERCA", "AZOTEA",
                    "TAMAÑO_CRISTAL", "TIPO_VENTANAS", "TIPO_DOMOS", "SOPORTE_VENTANA",
                    "PORCENTAJE_CRISTAL_FACHADAS", "PORCENTAJE_DOMOS", "FACHADA", "MUROS_CONTENCION"};

            // The service parameter defaults to null and is stored without a check, so this field
            // may hold null.
            this.noticationService = noticationService;
        }
    }

}
