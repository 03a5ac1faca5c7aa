/*
 * Holds one TB_Queue row keyed by a Guid, storing a Porcentaje, start and update times, a
 * TIPO_QUEUE type, and plain id fields for CarteraId, ReferenceId, AppUserId and ProcesoPID with
 * no navigation properties behind them.
 */
using WELTEZO.WebAuth.Models.Entities;
using System;
using System.ComponentModel.DataAnnotations;
using System.Diagnostics.CodeAnalysis;
using NorroRo.Common;

namespace NorroRo.Database.Models.Entity
{
    public class TB_Queue
    {
        [Key]
        public Guid QueueId { get; set; }

        /* DATA */
        public double Porcentaje { get; set; }
        public DateTime FechaInicio { get; set; }
        public DateTime FechaUpdate { get; set; }
        public TIPO_QUEUE Tipo { get; set; }

        /* RELATIONS */
        public int CarteraId { get; set; }
        public int ReferenceId { get; set; }
        public Guid AppUserId { get; set; }
        public int ProcesoPID { get; set; }
        public string PATM { get; set; }

        public RAMO Ramo { get; set; }
        /// <summary>
        /// Core is nullable, so an entry may carry no CORE_EVALUACION value at all.
        /// </summary>
        public CORE_EVALUACION? Core { get; set; }
        public TIPO_CARTERA TipoCartera { get; set; }
    }
}
