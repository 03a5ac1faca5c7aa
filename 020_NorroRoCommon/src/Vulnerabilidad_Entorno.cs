/*
 * Section holding questions P34–P39, each an int answer with a Display label. The N fields hold
 * 500-character notes that share a question's number, and Vecinos holds a list of
 * Vulnerabilidad_Vecinos entries.
 */
namespace NorroRo.Common
{
    using System.Collections.Generic;
    using System.ComponentModel.DataAnnotations;
    public class Vulnerabilidad_Entorno
    {
        [Display(Name = "¿Cuales son las características de los edificios vecinos?")]
        public int P34 { get; set; }
        /// <summary>
        /// Placing Display before StringLength here changes nothing, because attribute order
        /// carries no meaning.
        /// </summary>
        [Display(Name = "Notas | Edificios Vecinos")]
        [StringLength(500)]
        public string N34 { get; set; }

        [Display(Name = "¿Es susceptible a golpeteo?")]
        public int P35 { get; set; }

        [Display(Name = "¿La estructura se ubica en una esquina?")]
        public int P36 { get; set; }
        [Display(Name = "Nota | Estructura")]
        [StringLength(500)]
        public string N36 { get; set; }

        [Display(Name = "¿Existe un cuerpo de agua cercano?")]
        public int P37 { get; set; }
        [Display(Name = "Nota | Cuerpo de Agua")]
        [StringLength(500)]
        public string N37 { get; set; }

        [Display(Name = "¿Es una estructura de primer linea frente al mar?")]
        public int P38 { get; set; }
        [Display(Name = "Nota | Primera Linea Frente al Mar")]
        [StringLength(500)]
        public string N38 { get; set; }

        [Display(Name = "¿Es una estructura de primer linea frente al lago?")]
        public int P39 { get; set; }
        [Display(Name = "Nota | Primera Linea Frente al Lago")]
        [StringLength(500)]
        public string N39 { get; set; }
        /// <summary>
        /// This is the only virtual member, so a derived type can override it. The list is null
        /// until assigned.
        /// </summary>
        public virtual List<Vulnerabilidad_Vecinos> Vecinos { get; set; }
    }
}
