/*
 * Validates one record at a time from a DbDataReader and appends a FieldValidator for each failed
 * rule to the shared fields list, instead of throwing, so one call can report several problems.
 * Valida runs the general, financial and location checks in that order and returns the sum of the
 * insurable values that parsed. ValidaCapas is a separate pass over a DataTable of layer rows, and
 * it compares their limits against an insurable value passed in by the caller. GetFields returns
 * the same list the checks append to, so callers read it after validating; this class only adds to
 * it.
 */
using NorroRo.Common;
using DocumentFormat.OpenXml.Bibliography;
using DocumentFormat.OpenXml.Wordprocessing;
using Microsoft.Extensions.Logging;
using NorroRo.Config;
using NorroRo.Locale;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;

namespace NorroRo.Input.Validation
{
    public class ValidacionCumulo : IAccessValidador
    {
        /// <summary>
        /// Collects the errors from every validation call on this instance, so entries from earlier
        /// records stay in it; entries from Valida carry numReg, and those from ValidaCapas do not.
        /// </summary>
        public List<FieldValidator> fields;
        private readonly ILogger _logger;
        private readonly TypeImportDB _typeAccess;
        /// <summary>
        /// Country keys accepted for this record type; ValidaLocalizacion requires CLAVE_PAIS to be
        /// in both the configured REGION list and this array.
        /// </summary>
        private int[] REGION_CUMULOS = { 52, 51, 57 };

        #region Constructores

        /// <summary>
        /// Starts with an empty error list; the logger and the import type are only stored.
        /// </summary>
        public ValidacionCumulo(ILogger _logger, TypeImportDB _typeAccess)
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
        /// <summary>
        /// Example: insurable values 100, 200, empty and 50 return 350, with one required-field
        /// entry for the empty one.
        /// </summary>
        public double Valida(DbDataReader data, int numReg)
        {
            ValidaGeneral(data, numReg);
            double VA = (double)ValidaFinanciero(data, numReg);
            ValidaLocalizacion(data, numReg);
            return VA;
        }
        /// <summary>
        /// A DBNull value turns into an empty string through ToString and counts as missing; a key
        /// longer than 50 characters gets the length entry instead, never both.
        /// </summary>
        public void ValidaGeneral(DbDataReader data, int numReg)
        {
            if (String.IsNullOrEmpty(data["ID_Contrato"].ToString()))
            {
                this.fields.Add(new FieldValidator("ID_Contrato", $"El campo es obligatorio.", numReg
        , RVALIDACION.ERROR));
            }
            else if (data["ID_Contrato"].ToString().Length > 50)
            {
                this.fields.Add(new FieldValidator("ID_Contrato", $"La longitud máxima válida de caracteres es de {50}.", numReg
        , RVALIDACION.ERROR));
            }
        }
        /// <summary>
        /// Regla 49 – Prioridad de Cálculo de Capas de Retención en Póliza
        /// </summary>
        public void ValidaCapas(DataTable data, double ValorAsegurable)
        {
            // Builds one Capa per row; an empty string or DBNull in a numeric column becomes null,
            // while text that is not a number makes double.Parse throw.
            List<Capa> Capas = new List<Capa>();
            foreach (DataRow row in data.Rows)
            {
                Capas.Add(new Capa()
                {
                    NumeroPoliza = row["ID_Contrato"]?.ToString(),
                    NumeroCapa = row["NumeroCapa"]?.ToString(),
                    Retencion = row["Retencion"] != null && !row["Retencion"].Equals(DBNull.Value) && !row["Retencion"].Equals("") ? double.Parse(row["Retencion"].ToString()) : null,
                    Coaseguro = row["Coaseguro"] != null && !row["Coaseguro"].Equals(DBNull.Value) && !row["Coaseguro"].Equals("") ? double.Parse(row["Coaseguro"].ToString()) : null,
                    LimiteMaximo = row["LimiteMaximo"] != null && !row["LimiteMaximo"].Equals(DBNull.Value) && !row["LimiteMaximo"].Equals("") ? double.Parse(row["LimiteMaximo"].ToString()) : null
                });
            }

            // Nulls sort first under OrderBy on double?, so a layer without LimiteMaximo becomes
            // capaInicial.
            Capas = Capas.OrderBy(i => i.LimiteMaximo).ToList();
            // First throws when the table has no rows, so at least one layer must be passed in.
            Capa capaInicial = Capas.First();
            TIPO_POLIZA tipoPoliza = TIPO_POLIZA.AGRUPADA;
            // The lowest layer decides the policy type: a retention on it means SEMIAGRUPADA,
            // otherwise it is the deductible layer (AGRUPADA).
            if (capaInicial.Retencion != null)
                tipoPoliza = TIPO_POLIZA.SEMIAGRUPADA;
            // Stays 0 for SEMIAGRUPADA, so the deductible comparison in the loop applies only to
            // AGRUPADA.
            double deducible = 0;
            if (tipoPoliza == TIPO_POLIZA.AGRUPADA)
            {
                // These entries carry no record number, unlike those added by Valida.
                if (String.IsNullOrEmpty(capaInicial.NumeroPoliza))
                    this.fields.Add(new FieldValidator("ID_Contrato", $"El campo se encuentra vacío.", RVALIDACION.ERROR));
                if (String.IsNullOrEmpty(capaInicial.NumeroCapa))
                    this.fields.Add(new FieldValidator("NumeroCapa", $"El campo se encuentra vacío, Póliza {capaInicial.NumeroCapa}.", RVALIDACION.ERROR));

                // A null LimiteMaximo compares false here and is taken below as a deductible of 0.
                if (capaInicial.LimiteMaximo > ValorAsegurable)
                {
                    this.fields.Add(new FieldValidator("Capa0", $"El deducible no puede ser mayor al Valor Asegurable de la Póliza."
                        , RVALIDACION.ERROR));
                    // Returning here skips every check on the remaining layers.
                    return;
                }

                // The deductible layer is kept as deducible and removed, so the loop below sees only
                // the layers above it; for example limits 1000, 5000, 9000 give deducible 1000 and a
                // loop over 5000 and 9000.
                deducible = capaInicial.LimiteMaximo ?? 0;
                Capas.Remove(capaInicial);
            }

            // For SEMIAGRUPADA nothing was removed, so the loop also covers the lowest layer.
            for (int i = 0; i < Capas.Count; i++)
            {
                Capa capa = Capas[i];
                if (String.IsNullOrEmpty(capa.NumeroPoliza))
                    this.fields.Add(new FieldValidator("ID_Contrato", $"El campo se encuentra vacío.", RVALIDACION.ERROR));
                if (String.IsNullOrEmpty(capa.NumeroCapa))
                    this.fields.Add(new FieldValidator("NumeroCapa", $"El campo se encuentra vacío, Póliza {capa.NumeroPoliza}.", RVALIDACION.ERROR));

                if (tipoPoliza == TIPO_POLIZA.AGRUPADA)
                {

                    // Coinsurance is checked only for AGRUPADA, on each layer above the
                    // deductible.
                    if (!capa.Coaseguro.HasValue)
                        this.fields.Add(new FieldValidator("Coaseguro", $"El campo se encuentra vacío, Póliza {capa.NumeroPoliza}.", RVALIDACION.ERROR));
                    else if (capa.Coaseguro < 0 || capa.Coaseguro > 100)
                        this.fields.Add(new FieldValidator("Coaseguro", $"El valor del campo no puede ser menor a 0 o mayor a 100, Póliza {capa.NumeroPoliza},Capa {capa.NumeroCapa}."
                            , RVALIDACION.ERROR));
                }
                // Every layer reached here needs a retention between 0 and 100 inclusive, whatever
                // the policy type, so 100 passes and 100.5 fails.
                if (!capa.Retencion.HasValue)
                    this.fields.Add(new FieldValidator("Retencion", $"El campo se encuentra vacío, Póliza {capa.NumeroCapa}."
                        , RVALIDACION.ERROR));
                else if (capa.Retencion < 0 || capa.Retencion > 100)
                    this.fields.Add(new FieldValidator("Retencion", $"El valor del campo no puede ser menor a 0 o mayor a 100, Póliza {capa.NumeroPoliza},Capa {capa.NumeroCapa}."
                        , RVALIDACION.ERROR));

                // Only the first layer after the deductible is compared with it: with deducible
                // 1000, a limit of 1000 fails and 1001 passes; a null limit compares false and
                // passes.
                if (i == 0 && tipoPoliza == TIPO_POLIZA.AGRUPADA && capa.LimiteMaximo <= deducible)
                    this.fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser igual o menor al deducible, Póliza {capa.NumeroPoliza}, Capa {capa.NumeroCapa}."
                        , RVALIDACION.ERROR));
                if (i < Capas.Count - 1 && capa.LimiteMaximo > Capas[i + 1].LimiteMaximo)
                    this.fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser igual o mayor Limite Máximo de la siguiente capa., Póliza Póliza {capa.NumeroPoliza}, Capa {capa.NumeroCapa}."
                          , RVALIDACION.ERROR));

                // Equality passes, so a limit of 5000 against an insurable value of 5000 adds
                // nothing; a null limit is skipped.
                if (capa.LimiteMaximo > ValorAsegurable)
                    this.fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser igual o menor al Valor Asegurable de la Póliza, Póliza Póliza {capa.NumeroPoliza}, Capa {capa.NumeroCapa}."
                        , RVALIDACION.ERROR));
            }
        }
        /// <summary>
        /// The four insurable values are each required and numeric, and only the parsed ones add to
        /// VA; DEDUCIBLE and COASEGURO are percentage checks whose results are not part of the
        /// return.
        /// </summary>
        public double ValidaFinanciero(DbDataReader data, int numReg)
        {

            double VA = 0;
            double? CONVENIO_VALOR_ASEGURABLE = null,
                   INM_VALOR_ASEGURABLE = null,
                   CONSEC_VALOR_ASEGURABLE = null,
                   CONT_VALOR_ASEGURABLE = null;

            INM_VALOR_ASEGURABLE = ValidaValorAsegurable(data, "INM_VALOR_ASEGURABLE", numReg, ref VA);
            CONT_VALOR_ASEGURABLE = ValidaValorAsegurable(data, "CONT_VALOR_ASEGURABLE", numReg, ref VA);
            CONVENIO_VALOR_ASEGURABLE = ValidaValorAsegurable(data, "CONVENIO_VALOR_ASEGURABLE", numReg, ref VA);
            CONSEC_VALOR_ASEGURABLE = ValidaValorAsegurable(data, "CONSEC_VALOR_ASEGURABLE", numReg, ref VA);

            ValidaPorcentaje(data, "DEDUCIBLE", numReg);
            ValidaPorcentaje(data, "COASEGURO", numReg);

            return VA;
        }
        /// <summary>
        /// Returns the value when it parses and lies between 0 and 100 inclusive; every failure
        /// records one entry and returns 0, so the result alone cannot tell a valid 0 from a
        /// rejected value.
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
        /// Adds each parsed value to VA through the ref parameter, so the caller's total grows
        /// across calls; a negative number is added as is, e.g. 500 then -200 leaves 300.
        /// </summary>
        private double? ValidaValorAsegurable(DbDataReader data, string NombreCampo, int numReg, ref double VA)
        {
            if (String.IsNullOrEmpty(data[NombreCampo].ToString()))
            {
                this.fields.Add(new FieldValidator(NombreCampo, $"El campo es obligatorio.", numReg, RVALIDACION.ERROR));
            }
            else
            {
                if (double.TryParse(data[NombreCampo].ToString(), out double VALOR_ASEG))
                {
                    VA += VALOR_ASEG;
                    return VALOR_ASEG;
                }
                else
                {
                    this.fields.Add(new FieldValidator(NombreCampo, $"El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }
            return 0;
        }
        /// <summary>
        /// An empty CLAVE_PAIS gets the required entry whatever the REGION length. A non-empty key
        /// must parse as an integer and appear in both REGION and REGION_CUMULOS; e.g. with REGION
        /// holding 52 and 60, key 60 passes the first test and fails the second.
        /// </summary>
        public void ValidaLocalizacion(DbDataReader data, int numReg)
        {
            if (ConfigManager.GetConfig().REGION.Length != 1)
            {
                if (String.IsNullOrEmpty(data["CLAVE_PAIS"].ToString()))
                {
                    this.fields.Add(new FieldValidator("CLAVE_PAIS", $"El campo es obligatorio", numReg, RVALIDACION.ERROR));
                }
            }
            else
            {
                if (String.IsNullOrEmpty(data["CLAVE_PAIS"].ToString()))
                    this.fields.Add(new FieldValidator("CLAVE_PAIS", $"El campo es obligatorio", numReg, RVALIDACION.ERROR));
            }
            if (!String.IsNullOrEmpty(data["CLAVE_PAIS"].ToString()))
            {
                if (int.TryParse(data["CLAVE_PAIS"].ToString(), out int CLAVE_PAIS))
                {
                    if (!ConfigManager.GetConfig().REGION.Contains(CLAVE_PAIS))
                    {
                        this.fields.Add(new FieldValidator("CLAVE_PAIS", $"El valor es incorrecto." +
                            $" Valores correctos: {string.Join(",", ConfigManager.GetConfig().REGION)}.", numReg, RVALIDACION.ERROR));
                        return;
                    }
                    else if (!REGION_CUMULOS.Contains(CLAVE_PAIS))
                    {
                        this.fields.Add(new FieldValidator("CLAVE_PAIS", $"El valor es incorrecto." +
                            $" Valores correctos: {string.Join(",", ConfigManager.GetConfig().REGION)}.", numReg, RVALIDACION.ERROR));
                        return;
                    }
                }
                else
                {
                    this.fields.Add(new FieldValidator("CLAVE_PAIS", $"El valor es incorrecto."
                    , numReg, RVALIDACION.ERROR));
                }
            }
        }
        /// <summary>
        /// Adds nothing to fields for this record type.
        /// </summary>
        public void ValidaEstructura(DbDataReader data, int numReg)
        {
        }
        /// <summary>
        /// One row of the layer table; the numeric columns are nullable so that a missing value can
        /// be told apart from zero.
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
