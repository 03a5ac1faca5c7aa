/*
 * Describes one floor system entry: name, system and slab type, reinforcement and its material,
 * roof covering, observed damage, maximum crack width and damage level. The reinforcement question
 * P142 is the only one with a 250-character note.
 */
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common
{
    public class Vulnerabilidad_Pisos
    {
        [StringLength(250)]
        [Display(Name = "Nombre")]
        public string P140_NOMBRE { get; set; }

        [Display(Name = "Tipo de sistema piso")]
        public int P140 { get; set; }

        [Display(Name = "Tipo de losa de concreto:")]
        public int P141 { get; set; }

        [Display(Name = "¿Cuenta con armadura?")]
        public int P142 { get; set; }

        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N142 { get; set; }

        [Display(Name = "Material de la armadura:")]
        public int P143 { get; set; }

        [Display(Name = "Cubierta del techo:")]
        public int P144 { get; set; }

        [Display(Name = "Daño observado:")]
        public int P145 { get; set; }

        /// <summary>
        /// Only the largest crack width is kept, in whole millimetres.
        /// </summary>
        [Display(Name = "Ancho máximo de grietas (mm)")]
        public int P146 { get; set; }

        [Display(Name = "Nivel de daño")]
        public int P147 { get; set; }
    }
}
