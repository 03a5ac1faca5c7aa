/*
 * Notification row keyed by a Guid, with a type, message text, creation time, the id of the record
 * it refers to and an optional portfolio id.
 */
using System;
using NorroRo.Common;
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Database.Models.Entity
{
    public class TB_Notificacion
    {        
        [Key]
        public Guid NotificacionId { get; set; }
        public TIPO_NOTIFICATION TipoNotificacion { get; set; }
        public string Mensaje { get; set; }
        public DateTime FechaCreacion { get; set; }
        public int IdReferencia { get; set; }
        public int? CarteraId { get; set; }
    }
}
