/*
 * Records prior damage, the repairs or reinforcements applied, and damage still unrepaired. The
 * interventions are twelve separate ints, P85_1–P85_12, one per labelled intervention, so answers
 * for several interventions can be held together instead of forming a single choice.
 */
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common
{
    public class Vulnerabilidad_Evaluacion
    {
        [Display(Name = "¿Existen daños previos?")]
        public int P84 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | ¿Existen daños previos?")]
        public string N84 { get; set; }

        /// <summary>
        /// Each intervention has its own int defaulting to 0, so an unset value and an explicit 0
        /// cannot be told apart.
        /// </summary>
        [Display(Name = "Reparacíon de daños")]
        public int P85_1 { get; set; }

        [Display(Name = "Recimentación ")]
        public int P85_2 { get; set; }

        [Display(Name = "Reforzamiento de columnas: Encamisado concreto ")]
        public int P85_3 { get; set; }

        [Display(Name = "Reforzamiento de columnas: Encamisado acero ")]
        public int P85_4 { get; set; }

        [Display(Name = "Reforzamiento de Muros: malla y mortero")]
        public int P85_5 { get; set; }

        [Display(Name = "Contraventeo ")]
        public int P85_6 { get; set; }

        [Display(Name = "Adición de muros concreto ")]
        public int P85_7 { get; set; }

        [Display(Name = "Adición muros mampostería")]
        public int P85_8 { get; set; }

        [Display(Name = "Contrafuertes externos")]
        public int P85_9 { get; set; }

        [Display(Name = "Reforzamiento con Fibra carbono / sintéticos ")]
        public int P85_10 { get; set; }

        [Display(Name = "Demolición de niveles superiores")]
        public int P85_11 { get; set; }

        [Display(Name = "Otros")]
        public int P85_12 { get; set; }

        /// <summary>
        /// Carries the detail for P85_12 "Otros" and is the only text field for the P85 group,
        /// allowing up to 500 characters.
        /// </summary>
        [StringLength(500)]
        [Display(Name = "Nota | Otros")]
        public string N85 { get; set; }

        [Display(Name = "¿Existen daños que no han sido reparados?")]
        public int P86 { get; set; }

        [StringLength(500)]
        [Display(Name = "Nota | ¿Existen daños que no han sido reparados?")]
        public string N86 { get; set; }
    }
}
