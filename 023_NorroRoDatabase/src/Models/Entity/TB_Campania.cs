/*
 * Entity row for a campaign: a required identifier of at most 255 characters, a start and end
 * date, a status, the owning user, a portfolio id and the inspections linked to it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using NorroRo.Common;
using WELTEZO.WebAuth.Models.Entities;

namespace NorroRo.Database.Models.Entity
{
    public class TB_Campania
    {
        [Key]
        public int CampaniaId { get; set; }
        
        [Required]
        [MaxLength(255)]
        public string Identificador { get; set; }
        public DateTime Inicio { get; set; }
        public DateTime Fin { get; set; }
        public ESTATUS Estatus { get; set; }
        public Guid AppUserId { get; set; }
        public AppUser Usuario { get; set; }
        public int CarteraId { get; set; }
        public List<TB_Inspeccion> Inspecciones { get; set; }
    }
}
