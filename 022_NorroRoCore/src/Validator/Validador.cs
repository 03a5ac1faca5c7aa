using NorroRo.Common;

namespace NorroRo.Core.Validator
{
    /// <summary>
    /// Base for validators that gather FieldValidator entries; subclasses must set fields before
    /// any check runs.
    /// </summary>
    public abstract class Validador
    {
        /// <summary>
        /// Lista declarada como publica pues por momento no se crean funciones para no llenar de validaciones
        /// </summary>
        public List<FieldValidator> fields;
        /// <summary>
        /// Returns the value when it is within 0 to 100 inclusive. Otherwise it records an error
        /// and returns 0, so a caller can't tell a real 0 from a rejected value by the result
        /// alone.
        /// </summary>
        protected double? ValidaPorcentaje(string NombreCampo, int incisoId, double? Valor)
        {
            if (Valor == null)
            {
                fields.Add(new FieldValidator(NombreCampo, "El campo es obligatorio.", incisoId, RVALIDACION.ERROR));

            }
            else if(Valor >= 0 && Valor <= 100)
            {
               return Valor;
            }
            else
            {
                fields.Add(new FieldValidator(NombreCampo, "El campo se encuentra fuera del rango válido (0 - 100).", incisoId, RVALIDACION.ERROR));
            }
            return 0;
        }

        /// <summary>
        /// Records an error only when the value is null; returns the value, or 0 when it is null.
        /// </summary>
        protected double? ValidaValorAsegurable(string NombreCampo, int incisoId, double? Valor)
        {
            if (Valor == null)
            {
                fields.Add(new FieldValidator(NombreCampo, "El campo es obligatorio.", incisoId, RVALIDACION.ERROR));
            }
            return Valor ?? 0;
        }

        /// <summary>
        /// Cuenta errores existentes en listado de campos con errores agregados a la lista desde las validaciones
        /// </summary>
        /// <returns></returns>
        public int CountErrors()
        {
            // Only ERROR and ERROR_WARNING entries count; warnings (WARNING) do not affect the result.
            return fields.Count(i => i.Tipo == RVALIDACION.ERROR || i.Tipo == RVALIDACION.ERROR_WARNING);
        }

        /// <summary>
        /// Replaces the list instead of clearing it, so any list reference taken earlier keeps its
        /// old entries.
        /// </summary>
        public void ResetErrors()
        {
            fields = new List<FieldValidator>();
        }
    }
}
