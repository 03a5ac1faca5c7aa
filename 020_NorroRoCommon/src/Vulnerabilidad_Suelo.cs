/*
 * Section holding questions P25–P28 as int answers, plus one free-text note, N28, limited to 500
 * characters when validated.
 */
namespace NorroRo.Common
{
    using System.ComponentModel.DataAnnotations;
    public class Vulnerabilidad_Suelo
    {
        [Display(Name = "Topografía")]
        public int P25 { get; set; }

        [Display(Name = "Tipo de suelo ")]
        public int P26 { get; set; }

        [Display(Name = "Profundidad del nivel freático")]
        public int P27 { get; set; }

        [Display(Name = "Tipo de Pendiente")]
        public int P28 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota")]
        public string N28 { get; set; }
    }

}
