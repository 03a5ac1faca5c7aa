/*
 * Import row for a no-valuable risk policy. It adds to Inciso_Importacion a policy number, two
 * short codes, and the insured sum, written premium and retention factor as doubles. Each Display
 * attribute uses the property name as Name and that name plus _D as Description.
 */
using NorroRo.Common.Interfaces;
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common.NoValuables
{
    public class TB_RiesgosNoValuable : Inciso_Importacion
    {
        [Display(Name = "NUM_POLIZA", Description = "NUM_POLIZA_D")]
        public string NUM_POLIZA { get; set; }

        [Display(Name = "TIPO_RIESGO", Description = "TIPO_RIESGO_D")]
        public short TIPO_RIESGO { get; set; }

        [Display(Name = "DESCRIPCION", Description = "DESCRIPCION_D")]
        public short DESCRIPCION { get; set; }

        [Display(Name = "SUMA_ASEGURADA", Description = "SUMA_ASEGURADA_D")]
        public double SUMA_ASEGURADA { get; set; }

        [Display(Name = "PRIMA_EMITIDA", Description = "PRIMA_EMITIDA_D")]
        public double PRIMA_EMITIDA { get; set; }

        [Display(Name = "FACTOR_RETENCION", Description = "FACTOR_RETENCION_D")]
        public double FACTOR_RETENCION { get; set; }
    }
}
