/*
 * Validates one record at a time from a DbDataReader. The checks cover the policy number, start
 * and end dates, risk and description codes, and some money and percentage fields. Each failed
 * rule appends a FieldValidator to fields instead of throwing. Valida runs ValidaGeneral and then
 * ValidaFinanciero and returns the latter's result, while the location, structure and layer entry
 * points add nothing. Whether the date checks run depends on the Capas flag of the TypeImportDB
 * passed to the constructor.
 */
using NorroRo.Common;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace NorroRo.Input.Validation
{
    public class ValidacionNoValuable : IAccessValidador
    {
        /// <summary>
        /// Collects the errors from every call on this instance, each tagged with its record
        /// number; GetFields returns this same list.
        /// </summary>
        public List<FieldValidator> fields;
        private readonly ILogger _logger;
        private readonly TypeImportDB _typeAccess;

        #region Constructores

        public ValidacionNoValuable(ILogger _logger, TypeImportDB _typeAccess)
        {
            this._logger = _logger;
            this._typeAccess = _typeAccess;
            fields = new List<FieldValidator>();
        }
        #endregion
        #region  Funciones
        public List<FieldValidator> GetFields()
        {
            return fields;
        }
        public double Valida(DbDataReader data, int numReg)
        {
            ValidaGeneral(data, numReg);
            return ValidaFinanciero(data, numReg);
        }
        /// <summary>
        /// NUM_POLIZA must be present and at most 50 characters; a DBNull value turns into an empty
        /// string and counts as missing.
        /// </summary>
        public void ValidaGeneral(DbDataReader data, int numReg)
        {
            if (String.IsNullOrEmpty(data["NUM_POLIZA"].ToString()))
            {
                this.fields.Add(new FieldValidator("NUM_POLIZA", $"El campo es obligatorio.", numReg
        , RVALIDACION.ERROR));
            }
            else if (data["NUM_POLIZA"].ToString().Length > 50)
            {
                this.fields.Add(new FieldValidator("NUM_POLIZA", $"La longitud máxima válida de caracteres es de {50}.", numReg
        , RVALIDACION.ERROR));
            }
            // When the import type has layers, the start and end dates are not checked at all.
            if (!_typeAccess.Capas)
            {
                // Only the first missing date is reported: when both are empty, only FECHA_INICIO
                // gets an entry.
                if (String.IsNullOrEmpty(data["FECHA_INICIO"].ToString()))
                {
                    this.fields.Add(new FieldValidator("FECHA_INICIO", $"El campo es obligatorio.", numReg
            , RVALIDACION.ERROR));
                }
                else if (String.IsNullOrEmpty(data["FECHA_FIN"].ToString()))
                {
                    this.fields.Add(new FieldValidator("FECHA_FIN", $"El campo es obligatorio.", numReg
            , RVALIDACION.ERROR));
                }
                else
                {
                    // Both dates are parsed with the thread default UI culture and adjusted to
                    // UTC, so the order test compares them in the same time base.
                    if (DateTime.TryParse(data["FECHA_INICIO"].ToString(), System.Globalization.CultureInfo.DefaultThreadCurrentUICulture, System.Globalization.DateTimeStyles.AdjustToUniversal, out DateTime FECHA_INICIO))
                    {
                        if (DateTime.TryParse(data["FECHA_FIN"].ToString(), System.Globalization.CultureInfo.DefaultThreadCurrentUICulture, System.Globalization.DateTimeStyles.AdjustToUniversal, out DateTime FECHA_FIN))
                        {
                            if (FECHA_FIN < FECHA_INICIO)
                            {
                                this.fields.Add(new FieldValidator("FECHA_FIN", $"El campo FECHA_FIN no puede ser menor al campo FECHA_INICIO.", numReg
                           , RVALIDACION.ERROR));
                            }
                            else if (FECHA_INICIO >= FECHA_FIN)
                            {
                                // Reached only when the two dates are equal, since an earlier end
                                // date was caught above; equal dates are reported against
                                // FECHA_INICIO.
                                this.fields.Add(new FieldValidator("FECHA_INICIO", $"El campo FECHA_INICIO no puede ser mayor o igual al campo FECHA_FIN.", numReg
                           , RVALIDACION.ERROR));
                            }
                        }
                        else
                        {
                            this.fields.Add(new FieldValidator("FECHA_FIN", $"El campo no tiene un formato correcto.", numReg
                   , RVALIDACION.ERROR));
                        }
                    }
                    else
                    {
                        this.fields.Add(new FieldValidator("FECHA_INICIO", $"El campo no tiene un formato correcto.", numReg
                   , RVALIDACION.ERROR));
                    }
                }
            }
            // TIPO_RIESGO and DESCRIPCION only need to be present and parse as integers; their
            // values are not range-checked.
            if (String.IsNullOrEmpty(data["TIPO_RIESGO"].ToString()))
            {
                this.fields.Add(new FieldValidator("TIPO_RIESGO", $"El campo es obligatorio.", numReg
      , RVALIDACION.ERROR));
            }
            else if (!int.TryParse(data["TIPO_RIESGO"].ToString(), out int VALID))
            {
                this.fields.Add(new FieldValidator("TIPO_RIESGO", $"El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
            }

            if (String.IsNullOrEmpty(data["DESCRIPCION"].ToString()))
            {
                this.fields.Add(new FieldValidator("DESCRIPCION", $"El campo es obligatorio.", numReg
      , RVALIDACION.ERROR));
                // This return ends the method early, but since it is the last check it skips
                // nothing.
                return;
            }
            else if (!int.TryParse(data["DESCRIPCION"].ToString(), out int VAL))
            {
                this.fields.Add(new FieldValidator("DESCRIPCION", $"El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
            }
        }
        /// <summary>
        /// Both money fields are checked for presence and format, and FACTOR_RETENCION must be a
        /// percentage from 0 to 100 inclusive.
        /// </summary>
        public double ValidaFinanciero(DbDataReader data, int numReg)
        {
            double SumaAsegurada = 0;
            ValidaValor(data, "SUMA_ASEGURADA", numReg, ref SumaAsegurada);
            ValidaValor(data, "PRIMA_EMITIDA", numReg, ref SumaAsegurada);
            ValidaPorcentaje(data, "FACTOR_RETENCION", numReg);
            return SumaAsegurada;
        }
        /// <summary>
        /// Returns the value when it parses and lies in 0 to 100 inclusive; any failure records one
        /// entry and returns 0.
        /// </summary>
        private double? ValidaPorcentaje(DbDataReader data, string NombreCampo, int numReg)
        {
            if (String.IsNullOrEmpty(data[NombreCampo].ToString()))
            {
                this.fields.Add(new FieldValidator(NombreCampo, $"El campo es obligatorio.", numReg
                   , RVALIDACION.ERROR));
            }
            else
            {
                double VAL;
                if (double.TryParse(data[NombreCampo].ToString(), out VAL))
                {
                    if (VAL >= 0 && VAL <= 100)
                        return VAL;
                    else
                        this.fields.Add(new FieldValidator(NombreCampo, $"El campo se encuentra fuera del rango válido (0 - 100).", numReg, RVALIDACION.ERROR));
                }
                else
                {
                    this.fields.Add(new FieldValidator(NombreCampo, $"El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }
            return 0;
        }
        /// <summary>
        /// Records an entry when the field is empty or not numeric, and returns 0 in every case.
        /// </summary>
        private double? ValidaValor(DbDataReader data, string NombreCampo, int numReg, ref double VA)
        {
            if (String.IsNullOrEmpty(data[NombreCampo].ToString()))
            {
                this.fields.Add(new FieldValidator(NombreCampo, $"El campo es obligatorio.", numReg, RVALIDACION.ERROR));
            }
            else
            {
                if (!double.TryParse(data[NombreCampo].ToString(), out double VALOR_ASEG))
                {
                    this.fields.Add(new FieldValidator(NombreCampo, $"El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }
            return 0;
        }
        /// <summary>
        /// Adds nothing to fields; ValidaEstructura and ValidaCapas below do the same.
        /// </summary>
        public void ValidaLocalizacion(DbDataReader data, int numReg)
        {
        }
        public void ValidaEstructura(DbDataReader data, int numReg)
        {
        }

        public void ValidaCapas(DataTable data, double ValorAsegurable)
        {
        }
        
        /// <summary>
        /// Has the same shape as the layer row in ValidacionCumulo; no code in this class creates
        /// one.
        /// </summary>
        private class Capa
        {
            public string NumeroPoliza { get; set; }
            public string NumeroCapa { get; set; }
            public double? Retencion { get; set; }
            public double? Coaseguro { get; set; }
            public double? LimiteMaximo { get; set; }
        }
        #endregion
    }
}
