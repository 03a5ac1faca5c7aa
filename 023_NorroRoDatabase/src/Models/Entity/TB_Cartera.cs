/*
 * Entity row for a portfolio owned by one user: a required name, a client, type, currency and
 * status, the policies and evaluations that belong to it, a flag marking it as a quote, and
 * free-form custom fields kept as text of up to 20000 characters.
 */
using WELTEZO.WebAuth.Models.Entities;
using NorroRo.Common;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace NorroRo.Database.Models.Entity
{
    public class TB_Cartera
    {
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.Identity)]
        public int CarteraId { get; set; }

        [Required]
        [StringLength(255)]
        public string Cartera { get; set; }

        [StringLength(255)]
        public string Cliente { get; set; }
        public TIPO_CARTERA TipoCartera { get; set; }

        /// <summary>
        /// Nothing here gives it a default, so a row saved without setting it stores
        /// DateTime.MinValue.
        /// </summary>
        public DateTime FechaCreacion { get; set; }

        [Required]
        public TIPO_MONEDA Moneda { get; set; }

        [Required]
        [StringLength(50)]
        public ESTATUS Estatus { get; set; }

        [Required]
        public Guid AppUserId { get; set; }
        public AppUser AppUser { get; set; }
        public ICollection<TB_Poliza> Polizas { get; set; }

        [MaxLength(20000)]
        public string CustomFields { get; set; }

        public bool IsAQuote { get; set; }

        public ICollection<TB_Evaluacion> Evaluaciones { get; set; }



    }
}
