/*
 * Stores one TB_Resultado row tied to a required TB_Evaluacion, holding an int Tipo, a Ramo,
 * Asegurable, Asegurada and Retenida values, an NUMREG int with ZAGR and NUM_POLIZA text, T and R
 * pairs of PR_ and PMAX_ figures, a GroundUp value and optional coordinates.
 */
using NorroRo.Common;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Diagnostics.CodeAnalysis;

namespace NorroRo.Database.Models.Entity
{
    public class TB_Resultado
    {
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.Identity)]
        public int ResultadosId { get; set; }

        public int Tipo { get; set; }
        public RAMO Ramo { get; set; }
        public double Asegurable { get; set; }
        public double Asegurada { get; set; }
        public double Retenida { get; set; }
        public int NUMREG { get; set; }
        public string ZAGR { get; set; } /* CNAE -- ZAGR */
        public string NUM_POLIZA { get; set; }
        public double PR_T { get; set; }
        public double PR_R { get; set; }
        public double PR_T_AM { get; set; }
        public double PR_R_AM { get; set; }
        public double PR_T_DEV { get; set; }
        public double PR_R_DEV { get; set; }
        public double PR_T_NODEV { get; set; }
        public double PR_R_NODEV { get; set; }
        public double PMAX_T { get; set; }
        public double PMAX_R { get; set; }
        public double GroundUp { get; set; }

        /// <summary>
        /// Required together with the ForeignKey on Evaluacion makes EvaluacionId the mandatory
        /// link, so each result row must point at an evaluation.
        /// </summary>
        [Required]
        public int EvaluacionId { get; set; }
        [ForeignKey("EvaluacionId")]
        public TB_Evaluacion Evaluacion { get; set; }
        /// <summary>
        /// Both coordinates are nullable, so a row may have no location.
        /// </summary>
        public double? LONGITUD { get; set; }
        public double? LATITUD { get; set; }
    }
}
