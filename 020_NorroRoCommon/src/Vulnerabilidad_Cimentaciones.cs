/*
 * Holds the foundation section of a vulnerability survey as plain properties. Each integer
 * question P88–P97 sits next to a note N88–N97 with the same number, and the only validation is
 * the data-annotation attributes, which apply only when a validator runs them. Every question is a
 * non-nullable int, so an unanswered question reads as 0, and nothing here checks which codes are
 * allowed.
 */
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common
{
    public class Vulnerabilidad_Cimentaciones
    {
        /// <summary>
        /// Caps this text at 150 characters, tighter than the 250 allowed for the notes; a null
        /// value passes StringLength validation.
        /// </summary>
        [StringLength(150)]
        [Display(Name = "Presenta grietas en el terreno circundante")]
        public string P88_NOMBRE { get; set; }

        /// <summary>
        /// No other member uses the 87 number, so this value has no companion note or question.
        /// </summary>
        [Display(Name = "Nuevo elemento dañado")]
        public int P87_DANIO { get; set; }

        [Display(Name = "Presenta grietas en el terreno circundante")]
        public int P88 { get; set; }

        /// <summary>
        /// A 251-character note fails validation here, while a null or empty note passes.
        /// </summary>
        [Display(Name = "Nota")]
        [StringLength(250)]
        public string N88 { get; set; }

        [Display(Name = "Presenta hundimientos diferenciales")]
        public int P89 { get; set; }

        [StringLength(250)]
        [Display(Name="Nota")]
        public string N89 { get; set; }

        [Display(Name = "Presenta deslizamiento de ladera")]
        public int P90 { get; set; }

        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N90 { get; set; }

        [Display(Name = "Presenta socavación o Erosión")]
        public int P91 { get; set; }

        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N91 { get; set; }

        [Display(Name = "Presenta licuación de arenas")]
        public int P92 { get; set; }

        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N92 { get; set; }

        [Display(Name = "Presenta hundimiento general")]
        public int P93 { get; set; }

        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N93 { get; set; }

        [Display(Name = "Presenta emersión general")]
        public int P94 { get; set; }

        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N94 { get; set; }

        [Display(Name = "Presenta inclinación del edificio")]
        public int P95 { get; set; }

        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N95 { get; set; }

        [Display(Name = "Presenta falla por capacidad de carga")]
        public int P96 { get; set; }

        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N96 { get; set; }

        [Display(Name = "¿Existe daño en algun elemento de la cimentación?")]
        public int P97 { get; set; }

        [StringLength(250)]
        [Display(Name = "Nota")]
        public string N97 { get; set; }
    }
}
