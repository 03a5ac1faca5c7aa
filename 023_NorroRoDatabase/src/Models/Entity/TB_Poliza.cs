/*
 * Describes a TB_Poliza database row: a database-generated int key, a NumPoliza text of at most
 * 250 characters, TipoPoliza and Ramo enums, date-only start and end, a validity flag with summary
 * text, links to an AppUser and a TB_Cartera, and child collections of TB_Capa and TB_Inciso.
 */
using WELTEZO.WebAuth.Models.Entities;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Diagnostics.CodeAnalysis;
using NorroRo.Common;

namespace NorroRo.Database.Models.Entity
{
    public class TB_Poliza
    {
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.Identity)]
        public int PolizaId { get; set; }

        [StringLength(250)]
        public string NumPoliza { get; set; }

        public TIPO_POLIZA TipoPoliza { get; set; }
        public RAMO Ramo { get; set; }

        [DataType(DataType.Date)]
        public DateTime FechaInicio { get; set; } /* no date time */
        [DataType(DataType.Date)]
        public DateTime FechaFin { get; set; } /* no date time */
        public bool IsValid { get; set; }
        public string ValidationResumen { get; set; }

        public Guid AppUserId { get; set; }
        public AppUser AppUser { get; set; }

        /* Nexo de navegacion con TB_Cartera */
        public int CarteraId { get; set; }
        public TB_Cartera Cartera { get; set; }

        /* Collections */
        public ICollection<TB_Capa> Capas { get; set; }
        /// <summary>
        /// Both collections start as null, since nothing here initializes them.
        /// </summary>
        public ICollection<TB_Inciso> Incisos { get; set; }
    }
}
