/*
 * Records the assessment of one neighbouring building. Two unannotated ints, EntornoId and Numero,
 * come first, and ten labelled VALn answers each sit beside an unlabelled SPn int with the same
 * index. Nothing here computes or checks the SP values from the VAL ones, and all twenty-two
 * members are non-nullable ints defaulting to 0.
 */
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common
{
    public class Vulnerabilidad_Vecinos
    {
        /// <summary>
        /// Carries no attributes, so it has no display name or validation rule of its own.
        /// </summary>
        public int EntornoId { get; set; }
        public int Numero { get; set; }

        [Display(Name = "Sistema Estructural")]
        public int VAL1 { get; set; }
        /// <summary>
        /// Each SPn lacks a Display attribute, so label helpers fall back to the bare property
        /// name.
        /// </summary>
        public int SP1 { get; set; }

        [Display(Name = "Golpeteo")]
        public int VAL2 { get; set; }
        public int SP2 { get; set; }

        [Display(Name = "Separación entre edificios")]
        public int VAL3 { get; set; }
        public int SP3 { get; set; }

        [Display(Name = "Suceptible a golpeteo")]
        public int VAL4 { get; set; }
        public int SP4 { get; set; }

        [Display(Name = "No. Niveles sobre terreno")]
        public int VAL5 { get; set; }
        public int SP5 { get; set; }

        [Display(Name = "No. Niveles subterráneos")]
        public int VAL6 { get; set; }
        public int SP6 { get; set; }

        [Display(Name = "Irregularidad en planta")]
        public int VAL7 { get; set; }
        public int SP7 { get; set; }

        [Display(Name = "Irregularidad en altura")]
        public int VAL8 { get; set; }
        public int SP8 { get; set; }

        [Display(Name = "Sistema de piso")]
        public int VAL9 { get; set; }
        public int SP9 { get; set; }

        [Display(Name = "Presenta daños")]
        public int VAL10 { get; set; }
        public int SP10 { get; set; }
    }
}
