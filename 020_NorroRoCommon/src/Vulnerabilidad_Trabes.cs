/*
 * Describes one beam element using the column field sequence shifted to P108–P118. An extra
 * leading P108 holds the beam type, so material starts at P109 instead of at the first number.
 */
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common
{
    public class Vulnerabilidad_Trabes
    {
        [StringLength(250)]
        [Display(Name = "Nombre")]
        public string P108_NOMBRE { get; set; }

        [Display(Name = "Tipo de Trabe")]
        public int P108 { get; set; }

        [Display(Name = "Material del elemento:")]
        public int P109 { get; set; }

        [Display(Name = "Forma del elemento:")]
        public int P110 { get; set; }

        [Display(Name = "Especificar dimensiones del elemento (cm)")]
        public int P111 { get; set; }

        [Display(Name = "Tipos de daños observados")]
        public int P112 { get; set; }

        [Display(Name = "Ancho de grietas por flexión (mm)")]
        public int P113 { get; set; }

        [Display(Name = "Ancho de grietas por cortante (mm)")]
        public int P114 { get; set; }

        [Display(Name = "¿Presenta alguna rehabilitación?")]
        public int P115 { get; set; }

        /// <summary>
        /// Holds the detail for the rehabilitation question P115; it allows at most 250 characters,
        /// and null passes validation.
        /// </summary>
        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N115 { get; set; }

        [Display(Name = "Tipo de Rehabilitación")]
        public int P116 { get; set; }

        [Display(Name = "Técnicas empleadas")]
        public int P117 { get; set; }

        /// <summary>
        /// Damage level closes the record here, as it does in the column, diagonal and wall
        /// classes.
        /// </summary>
        [Display(Name = "Nivel de daño")]
        public int P118 { get; set; }
    }
}
