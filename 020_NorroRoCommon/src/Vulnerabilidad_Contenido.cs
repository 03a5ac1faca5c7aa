/*
 * Holds three integer answers about building contents and non-structural elements. Each is a plain
 * non-nullable int that defaults to 0, and no range is enforced, not even on the percentage in
 * P81.
 */
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common
{
    public class Vulnerabilidad_Contenido
    {
        [Display(Name = "Porcentaje de contenidos  anclados a la estructura principal:")]
        public int P81 { get; set; }

        [Display(Name = "Estado de los elementos no estructurales")]
        public int P82 { get; set; }

        [Display(Name = "Estado de los elementos independientes de la estructura")]
        public int P83 { get; set; }
    }
}
