/*
 * Records one diagonal element with the same field sequence as the column class, numbered
 * P119–P128. It has a name limited to 250 characters, integer codes for material, shape,
 * dimensions, damage and rehabilitation, and a single note tied to the rehabilitation question
 * P125.
 */
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common
{
    public class Vulnerabilidad_Diagonales
    {
        [StringLength(250)]
        [Display(Name = "Nombre")]
        public string P119_NOMBRE { get; set; }

        [Display(Name = "Material del elemento:")]
        public int P119 { get; set; }

        [Display(Name = "Forma del elemento:")]
        public int P120 { get; set; }

        [Display(Name = "Especificar dimensiones del elemento (cm)")]
        public int P121 { get; set; }

        [Display(Name = "Tipos de daños observados")]
        public int P122 { get; set; }

        /// <summary>
        /// Crack widths are whole millimetres; a value such as 0.5 mm cannot be held by this int.
        /// </summary>
        [Display(Name = "Ancho de grietas por flexión (mm)")]
        public int P123 { get; set; }

        [Display(Name = "Ancho de grietas por cortante (mm)")]
        public int P124 { get; set; }

        [Display(Name = "¿Presenta alguna rehabilitación?")]
        public int P125 { get; set; }

        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N125 { get; set; }

        [Display(Name = "Tipo de Rehabilitación")]
        public int P126 { get; set; }

        [Display(Name = "Técnicas empleadas")]
        public int P127 { get; set; }

        [Display(Name = "Nivel de daño")]
        public int P128 { get; set; }
    }
}
