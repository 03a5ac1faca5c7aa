/*
 * Describes one column element in the survey: a free-text name plus integer codes for material,
 * shape, dimensions, observed damage, crack widths, rehabilitation and damage level. The same
 * field sequence recurs in the beam and diagonal classes under other question numbers, and only
 * the name and the rehabilitation note carry length limits.
 */
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common
{
    public class Vulnerabilidad_Columnas
    {
        [StringLength(250)]
        [Display(Name = "Nombre")]
        public string P98_NOMBRE { get; set; }

        [Display(Name = "Material del elemento:")]
        public int P98 { get; set; }

        [Display(Name = "Forma del elemento:")]
        public int P99 { get; set; }

        /// <summary>
        /// Dimensions are held in a single int, so fractional centimetres cannot be stored.
        /// </summary>
        [Display(Name = "Especificar dimensiones del elemento (cm)")]
        public int P100 { get; set; }

        [Display(Name = "Tipos de daños observados")]
        public int P101 { get; set; }

        [Display(Name = "Ancho de grietas por flexión (mm)")]
        public int P102 { get; set; }

        [Display(Name = "Ancho de grietas por cortante (mm)")]
        public int P103 { get; set; }

        [Display(Name = "¿Presenta alguna rehabilitación?")]
        public int P104 { get; set; }

        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N104 { get; set; }

        [Display(Name = "Tipo de Rehabilitación")]
        public int P105 { get; set; }

        [Display(Name = "Técnicas empleadas")]
        public int P106 { get; set; }

        [Display(Name = "Nivel de daño")]
        public int P107 { get; set; }
    }
}
