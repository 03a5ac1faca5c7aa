/*
 * Entity row for an evaluation run over one portfolio: dates, type, status, scope, hazard and
 * branch, seismic and hydro result files, result text and result items. The policies it covers are
 * stored as one semicolon-separated string, PolizasId, which the unmapped Polizas property turns
 * into an int array and back.
 */
using WELTEZO.WebAuth.Models.Entities;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace NorroRo.Database.Models.Entity
{
    public class TB_Evaluacion
    {
        // Key
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.Identity)]
        public int EvaluacionId { get; set; }

        public string Identificador { get; set; }

        [Display(Name = "Porcentaje de recargos")]
        public double? Recargo { get; set; }

        


        public Guid AppUserId { get; set; }

        [ForeignKey("AppUserId")]
        public AppUser AppUser { get; set; }
        
        public DateTime FechaCreacion { get; set; }

        public DateTime FechaEvaluacion { get; set; } // fecha inicio evaluacion
        
        public DateTime? FechaCorte { get; set; }

        public DateTime? FechaFinalizacion { get; set; }

        public int CarteraId { get; set; }
        public TB_Cartera Cartera { get; set; }

        public string PolizasId { get; set; }

        [NotMapped]
        public int[] Polizas
        {
            get
            {
                // Null or empty text gives an empty array; otherwise each piece is parsed, so
                // "3;7;12" gives [3, 7, 12], while an empty or non-numeric piece, as after a
                // trailing ";", makes int.Parse throw FormatException.
                return (!string.IsNullOrEmpty(PolizasId)) ? Array.ConvertAll(PolizasId.Split(';'), int.Parse) : new List<int>().ToArray();
            }
            set
            {
                // [3, 7, 12] is stored as "3;7;12" and an empty array as "", which the getter
                // reads back as empty; a null array throws.
                PolizasId = string.Join(";", value.Select(p => p.ToString()).ToArray());
            }
        }


        public TIPO_CALCULO TipoEvaluacion { get; set; }

        public ESTATUS_EVALUACION Estatus { get; set; }

        
        public SCOPE_EVALUACION Scope { get; set; }



        public List<Temporalidad> Temporalidades { get; set; }

        


        public List<Periodo> Periodos { get; set; }

        
        // Escenarios Sísmicos
        public string Escenario { get; set; }

        public ItemAmenaza Amenaza { get; set; }

        public RAMO Ramos { get; set; }

        public byte[] ArchivoResultadosSismo { get; set; }

        public byte[] ArchivoResultadosHidro { get; set; }

        [MaxLength(20000)]
        public string Resultados { get; set; }

        public ESTATUS Regulatoria { get; set; }

        public List<TB_Resultado> ResultadosItems { get; set; }

        public string ZonaAgrupacionSismo { get; set; }

        public string ZonaAgrupacionHidro { get; set; }

    }
}
