/*
 * Gathers the general structural description of a surveyed building: level counts, design
 * regulation, construction and rehabilitation years, and a long run of integer answers on roof
 * appendages, stairs, elevator, services, plan and height irregularity, structural and roof
 * systems, windows and retaining walls. Many questions are followed by a 500-character note whose
 * label repeats the question after "Nota |", which is how each note is tied to its question. Apart
 * from the two years, every answer is a non-nullable int that defaults to 0, and no range or
 * allowed set of codes is checked here.
 */
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common
{
    public class Vulnerabilidad_Estructura
    {
        /// <summary>
        /// Above-ground and underground levels are separate ints, so a building with no basements
        /// leaves P41 at 0, the same value an untouched property has.
        /// </summary>
        [Display(Name = "Número de niveles (superestructura)")]
        public int P40 { get; set; }

        [Display(Name = "Número de niveles (subestructura)")]
        public int P41 { get; set; }

        /// <summary>
        /// The design regulation is free text of at most 150 characters rather than an integer
        /// code.
        /// </summary>
        [Display(Name = "Reglamento con el que se diseño ")]
        [StringLength(150)]
        public string P42 { get; set; }

        /// <summary>
        /// Nullable so an unknown year stays null rather than 0; no range check applies, so any
        /// integer is accepted.
        /// </summary>
        [Display(Name = "Año de construcción")]
        public int? P43 { get; set; }

        /// <summary>
        /// Also nullable, so a building with no rehabilitation can leave this empty.
        /// </summary>
        [Display(Name = "Año de rehabilitación")]
        public int? P44 { get; set; }

        [Display(Name = "¿Existen apéndices en azoteas?")]
        public int P45 { get; set; }

        /// <summary>
        /// Notes in this class allow 500 characters, twice the limit used by the per-element
        /// classes.
        /// </summary>
        [StringLength(500)]
        [Display(Name = "Nota | Azotea")]
        public string N45 { get; set; }

        [Display(Name = "¿Existe mezanine?")]
        public int P46 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | ¿Existe mezanine?")]
        public string N46 { get; set; }

        [Display(Name = "¿Existen pisos a media altura?")]
        public int P47 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | ¿Existen pisos a media altura?")]
        public string N47 { get; set; }

        [Display(Name = "¿Hay escaleras?")]
        public int P48 { get; set; }

        /// <summary>
        /// Stored separately from P48 and never checked against it, so any consistency between the
        /// two answers is left to callers.
        /// </summary>
        [Display(Name = "¿Las escaleras han tenido daño?")]
        public int P49 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | ¿Las escaleras han tenido daño?")]
        public string N49 { get; set; }

        [Display(Name = "¿Hay elevador?")]
        public int P50 { get; set; }

        /// <summary>
        /// As with the stairs, this damage answer is independent of P50 within this class.
        /// </summary>
        [Display(Name = "¿El elevador se ha tenido daño?")]
        public int P51 { get; set; }
        [StringLength(500)]
        [Display(Name = "Nota | ¿El elevador se ha tenido daño?")]
        public string N51 { get; set; }

        [Display(Name = "¿Existe un semisotano?")]
        public int P52 { get; set; }
        /// <summary>
        /// The label asks for a floor-plan description when a semi-basement exists, but the note is
        /// stored whatever P52 holds.
        /// </summary>
        [Display(Name = "Nota | En caso afirmativo, describa la planta.")]
        [StringLength(500)]
        public string N52 { get; set; }

        [Display(Name = "¿Las instalaciones de agua, gases, eléctica, hvac, datos, tienen daño?")]
        public int P53 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | Instalaciones")]
        public string N53 { get; set; }

        [Display(Name = "¿Cuál es la geometría tipo de la planta?")]
        public int P54 { get; set; }

        [Display(Name = "Tiene irregularidad geométrica en planta (IP)")]
        public int P55 { get; set; }

        /// <summary>
        /// Torsion from the offset between the stiffness and mass centres is stored as an integer
        /// answer, not as a measured eccentricity.
        /// </summary>
        [Display(Name = "Sobre la torsión por excentricidad entre centro de rigidez y de masa:")]
        public int P56 { get; set; }

        [Display(Name = "Tiene irregularidad geométrica en altura (IA)")]
        public int P57 { get; set; }

        [Display(Name = "Dimensiones de la planta del edificio en niveles inferiores y superiores:")]
        public int P58 { get; set; }

        /// <summary>
        /// Storey heights P59–P62 are ints with no unit in their labels, so they cannot hold
        /// fractional values and callers must agree on the unit.
        /// </summary>
        [Display(Name = "Altura de entrepiso en planta baja:")]
        public int P59 { get; set; }

        [Display(Name = "Altura de entrepiso en niveles superiores:")]
        public int P60 { get; set; }

        [Display(Name = "Altura total del edificio desde nivel del terreno:")]
        public int P61 { get; set; }

        [Display(Name = "Altura de entrepiso en sótanos:")]
        public int P62 { get; set; }

        [Display(Name = "¿Existen conexiones exentricas trabe-columna?")]
        public int P63 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | Conexiones exentricas")]
        public string N63 { get; set; }

        [Display(Name = "¿Existen estructuras de pendulo invertido?")]
        public int P64 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | ¿Existen estructuras de pendulo invertido?")]
        public string N64 { get; set; }

        /// <summary>
        /// The 35% threshold exists only in the label; the stored value is an int answer, not a
        /// computed share.
        /// </summary>
        [Display(Name = "¿Hay elementos que aporten mas del 35% de la resistencia lateral?")]
        public int P65 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | Resistencia lateral")]
        public string N65 { get; set; }

        [Display(Name = "¿Existe la condición de columna debil viga fuerte?")]
        public int P66 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | Condición de columna debil viga fuerte")]
        public string N66 { get; set; }

        [Display(Name = "¿Cuál es el sistema estructural?")]
        public int P67 { get; set; }

        [Display(Name = "¿Cuál es el sistema de techo?")]
        public int P68 { get; set; }

        [Display(Name = "¿Cuál es la forma de la cubierta?")]
        public int P69 { get; set; }

        [Display(Name = "¿Presenta sobrelevación?")]
        public int P70 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | Sobrelevación")]
        public string N70 { get; set; }

        [Display(Name = "¿Hay objetos cercanos que se pueden desprender con el viento?")]
        public int P71 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | Objetos que se pueden desprender")]
        public string N71 { get; set; }

        [Display(Name = "¿Existen objetos en la azotea que se puedan desprender?")]
        public int P72 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | Objetos en la Azotea")]
        public string N72 { get; set; }

        [Display(Name = "¿Cuál es el tamaño de las ventanas?")]
        public int P73 { get; set; }

        [Display(Name = "Tipo de ventanería:")]
        public int P74 { get; set; }

        [Display(Name = "¿Cuál es el tipo de domo?")]
        public int P75 { get; set; }

        [Display(Name = "¿Qué soporte se presenta en las ventanas?")]
        public int P76 { get; set; }

        /// <summary>
        /// The glass and dome percentages P77–P78 are ints with no 0–100 bound enforced here.
        /// </summary>
        [Display(Name = "¿Cuál es el porcentaje de cristal en las fachadas?")]
        public int P77 { get; set; }

        [Display(Name = "¿Cuál es el porcentaje de domos?")]
        public int P78 { get; set; }

        [Display(Name = "¿Presenta materiales fragiles en las fachadas?")]
        public int P79 { get; set; }

        [Display(Name = "¿Cuál es el tipo de muro de contencion hacia el mar, rio o laguna?")]
        public int P80 { get; set; }
    }
}
