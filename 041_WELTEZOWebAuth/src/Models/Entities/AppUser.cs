using System;
using Microsoft.AspNetCore.Identity;
using NorroRo.Common;

namespace WELTEZO.WebAuth.Models.Entities
{
    /// <summary>
    /// A user of the web platform (ASP.NET Core Identity, Guid keys) with the person's name,
    /// initials and phone, the account status, and the single-session state: IsLogin and the time
    /// of the last login.
    /// </summary>
    public class AppUser : IdentityUser<Guid>
    {
        public string Nombre { get; set; }
        public string Apellido { get; set; }
        public string Iniciales { get; set; }
        public string Telefono { get; set; }
        public ESTATUS Estatus { get; set; }
        public ESTATUS IsLogin { get; set; }
        public DateTime? LastLogin { get; set; }
    }
}
