/*
 * Describes one validation finding: the field, a message, its RVALIDACION kind (ERROR unless
 * given) and, optionally, the record number.
 */
namespace NorroRo.Common
{
    public class FieldValidator
    {
        public FieldValidator()
        {
        }

        /// <summary>
        /// Leaves Registro at 0. Use the overload below to tie the finding to a specific record.
        /// </summary>
        public FieldValidator(string campo, string mensaje, RVALIDACION tipo = RVALIDACION.ERROR)
        {
            this.Campo = campo;
            this.Mensaje = mensaje;
            this.Tipo = tipo;
        }

        public FieldValidator(string campo, string mensaje, int registro, RVALIDACION tipo = RVALIDACION.ERROR)
        {
            this.Campo = campo;
            this.Mensaje = mensaje;
            this.Registro = registro;
            this.Tipo = tipo;
        }

        public int Registro { get; set; }
        public RVALIDACION Tipo { get; set; }
        public string Campo { get; set; }
        public string Mensaje { get; set; }
    }
}
