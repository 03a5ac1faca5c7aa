/*
 * Describes one imported cumulus row: the fields inherited from Inciso_Importacion, plus four
 * insurable-value amounts, a line-of-business string, a cumulus number, deductible, coinsurance,
 * country and location data.
 */
using NorroRo.Common.Interfaces;
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common.Cumulos
{
    public class TB_Cumulo_Importacion : Inciso_Importacion
    {
        /// <summary>
        /// The four insurable-value amounts are non-nullable doubles, so a row that never sets them
        /// reads 0.
        /// </summary>
        [Display(Name = "INM_VALOR_ASEGURABLE", Description = "INM_VALOR_ASEGURABLE_D")]
        public double INM_VALOR_ASEGURABLE { get; set; }

        [Display(Name = "CONT_VALOR_ASEGURABLE", Description = "CONT_VALOR_ASEGURABLE_D")]
        public double CONT_VALOR_ASEGURABLE { get; set; }

        [Display(Name = "CONSEC_VALOR_ASEGURABLE", Description = "CONSEC_VALOR_ASEGURABLE_D")]
        public double CONSEC_VALOR_ASEGURABLE { get; set; }

        [Display(Name = "CONVENIO_VALOR_ASEGURABLE", Description = "CONVENIO_VALOR_ASEGURABLE_D")]
        public double CONVENIO_VALOR_ASEGURABLE { get; set; }

        [Display(Name = "GIRO", Description = "GIRO_D")]
        public string GIRO { get; set; }

        [Display(Name = "NUM_CUMULO", Description = "NUM_CUMULO_D")]
        public string NUM_CUMULO { get; set; }

        /// <summary>
        /// DEDUCIBLE and COASEGURO are nullable, so a row can leave them unset, which is different
        /// from a value of 0.
        /// </summary>
        [Display(Name = "Deducible", Description = "DEDUCIBLE_D")]
        public double? DEDUCIBLE { get; set; }

        [Display(Name = "Coaseguro", Description = "COASEGURO_D")]
        public double? COASEGURO { get; set; }

        /// <summary>
        /// This is the only property whose Display attribute has a Name and no Description.
        /// </summary>
        [Display(Name = "Pais")]
        public int CLAVE_PAIS { get; set; }

        /// <summary>
        /// CODIGO_LOCALIZACION, LONGITUD and LATITUD are all nullable, so a row may have no
        /// location code, no coordinates, or either one without the other.
        /// </summary>
        [Display(Name = "CODIGO_LOCALIZACION", Description = "CODIGO_LOCALIZACION_D")]
        public int? CODIGO_LOCALIZACION { get; set; }

        [Display(Name = "LONGITUD", Description = "LONGITUD_D")]
        public double? LONGITUD { get; set; }

        [Display(Name = "LATITUD", Description = "LATITUD_D")]
        public double? LATITUD { get; set; }
    }
}
