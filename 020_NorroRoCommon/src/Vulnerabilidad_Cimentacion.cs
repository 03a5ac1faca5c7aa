/*
 * Section holding questions P29–P33. Each N field is a free-text note for the question with the
 * same number, limited to 500 characters when validated.
 */
namespace NorroRo.Common
{
    using System.ComponentModel.DataAnnotations;
    public class Vulnerabilidad_Cimentacion
    {
        [Display(Name = "Tipo de cimentación")]
        public int P29 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota - Tipo de Cimentación")]
        public string N29 { get; set; }

        [Display(Name = "Tipo de material")]
        public int P30 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota - Tipo de material")]
        public string N30 { get; set; }

        /// <summary>
        /// The areas are whole numbers, so fractional values cannot be stored.
        /// </summary>
        [Display(Name = "Área del terreno total")]
        public int P31 { get; set; }

        [Display(Name = "Área construida")]
        public int P32 { get; set; }

        [Display(Name = "Existen zonas de recarga de acuiferos")]
        public int P33 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | Existen zonas de recarga de acuiferos")]
        public string N33 { get; set; }
    }

}
