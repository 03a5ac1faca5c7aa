using NorroRo.Common;
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using WELTEZO.WebAuth.Models.Entities;

namespace NorroRo.Database.Models.Entity
{
    /// <summary>
    /// An inspection of one location, optionally grouped into a campaign.
    /// </summary>
    public class TB_Inspeccion
    {
        [Key]
        public int InspeccionId { get; set; }
        [Required]
        public string Inspeccion { get; set; }        
        /// <summary>
        /// Nullable, so an inspection may belong to no campaign.
        /// </summary>
        public int? CampaniaId { get; set; }
        public TIPO_INSPECCION TipoInspeccion { get; set; }

        // Corresponde a Numero de Registro en BD de Incisos
        [Required]
        public int IncisoId { get; set; }
        [ForeignKey("IncisoId")]
        public TB_Inciso Inciso { get; set; }

        // las siguientes 2 fechas tienen que ser iguales cuando se empieza a usar el parametro
        [Required]
        public DateTime FechaCreacion { get; set; }
        /// <summary>
        /// Not marked Required, unlike FechaCreacion; being a DateTime, it is never null anyway.
        /// </summary>
        public DateTime FechaActualizacion { get; set; }
        public Guid AppUserId { get; set; }
        
        public TB_Campania Campania { get; set; }        
    }
}
