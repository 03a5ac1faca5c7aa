/*
 * Describes one wall element: a name, integer answers on reinforced masonry, load-bearing role,
 * dimensions, damage, crack widths and rehabilitation, plus two 250-character notes. It follows
 * the column and beam layouts but replaces their material and shape questions with masonry and
 * load-bearing ones.
 */
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common
{
    public class Vulnerabilidad_Muros
    {
        [StringLength(250)]
        [Display(Name = "Nombre")]
        public string P129_NOMBRE { get; set; }

        [Display(Name = "¿Es mampostería reforzada?")]
        public int P129 { get; set; }

        [Display(Name = "Nota")]
        public int P130 { get; set; }

        [Display(Name = "¿El muro es de carga?")]
        public int P131 { get; set; }

        /// <summary>
        /// Note paired with the load-bearing question P131 and limited, like the other wall notes,
        /// to 250 characters.
        /// </summary>
        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N131 { get; set; }

        [Display(Name = "Especificar dimensiones del elemento (cm)")]
        public int P132 { get; set; }

        [Display(Name = "Tipos de daños observados")]
        public int P133 { get; set; }

        [Display(Name = "Ancho de grietas por flexión (mm)")]
        public int P134 { get; set; }

        [Display(Name = "Ancho de grietas por cortante (mm)")]
        public int P135 { get; set; }

        [Display(Name = "¿Presenta alguna rehabilitación?")]
        public int P136 { get; set; }

        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N136 { get; set; }

        [Display(Name = "Tipo de Rehabilitación")]
        public int P137 { get; set; }

        [Display(Name = "Técnicas empleadas")]
        public int P138 { get; set; }

        [Display(Name = "Nivel de daño")]
        public int P139 { get; set; }
    }
}
