/*
 * View model for a password change, checked by data annotations. Required, length and comparison
 * rules produce the Spanish error messages shown to the user.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace NorroRo.Common.ViewsModels
{
    public class UpdatePasswordViewModel
    {
        public Guid UserId { get; set; }

        [Display(Name = "Actual Contraseña")]
        [Required(ErrorMessage = "La {0} es requerida.")]
        [DataType(DataType.Password)]
        public string Password { get; set; }

        /// <summary>
        /// In the message, {0} is the display name, {1} is the maximum of 100 and {2} is the
        /// minimum length, which is 0 because none is set.
        /// </summary>
        [Required(ErrorMessage = "La {0} es requerida.")]
        [StringLength(100, ErrorMessage = "La {0} debe tener al menos {2} y un máximo de {1} caracteres.")]
        [DataType(DataType.Password)]
        [Display(Name = "Nueva contraseña")]
        public string NewPassword { get; set; }

        /// <summary>
        /// This field has no Required attribute. Compare only checks that it equals NewPassword.
        /// </summary>
        [DataType(DataType.Password)]
        [Display(Name = "Confirma la nueva contraseña")]
        [Compare("NewPassword", ErrorMessage = "La nueva contraseña y la contraseña de confirmación no coinciden.")]
        public string ConfirmPassword { get; set; }

        public string StatusMessage { get; set; }
    }
}
