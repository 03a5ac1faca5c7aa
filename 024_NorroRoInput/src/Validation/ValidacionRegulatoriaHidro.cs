/*
 * Validates one hydro insurance record read from a DbDataReader and collects every rule violation
 * as a FieldValidator entry in the shared public list `fields`. Valida is the per-record entry
 * point: it runs the general, financial, location and structure checks in that order and returns
 * the summed insurable value computed by the financial step. The TypeImportDB flag Capas switches
 * off the date checks and the first-risk block, and ValidaCapas checks a separate DataTable of
 * layers against an insurable value. Because DBNull.ToString() yields an empty string, a database
 * null counts as an empty field everywhere.
 */
using NorroRo.Common;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;

namespace NorroRo.Input.Validation
{
    /// <summary>
    /// Validator for one import layout; one instance can be fed many records, each tagged by its
    /// record number numReg.
    /// </summary>
    public class ValidacionRegulatoriaHidro: IAccessValidador
    {

        /// <summary>
        /// Shared sink for every check in this class; nothing here clears it, so entries from all
        /// records validated by one instance accumulate together.
        /// </summary>
        public List<FieldValidator> fields;
        private readonly ILogger _logger;
        /// <summary>
        /// Only its Capas flag is read: when true, the date checks and the PORCENTAJE_RETENCION and
        /// first-risk checks are skipped.
        /// </summary>
        private TypeImportDB _typeAccess;
        public ValidacionRegulatoriaHidro(ILogger _logger,TypeImportDB _typeAccess)
        {
            this._logger = _logger;
            this._typeAccess = _typeAccess;
            fields = new List<FieldValidator>();
        }

        /// <summary>
        /// Hands back the same list instance, not a copy, so later validations keep adding to what
        /// the caller holds.
        /// </summary>
        public List<FieldValidator> GetFields()
        {
            return fields;
        }

        /// <summary>
        /// Runs every record-level check in a fixed order and reports all failures through `fields`
        /// rather than stopping at the first one. The result is ValidaFinanciero's sum of the four
        /// insurable values that parsed.
        /// </summary>
        public double Valida(DbDataReader data, int numReg)
        {
            this.ValidaGeneral(data, numReg);
            // Only the financial step yields a value; it is kept so it can be returned after the
            // remaining checks run.
            double res_VA= this.ValidaFinanciero(data, numReg);
            this.ValidaLocalizacion(data, numReg);
            this.ValidaEstructura(data, numReg);
            return res_VA;
        }

        /// <summary>
        /// NUM_POLIZA is required and limited to 50 characters; the date pair is checked only when
        /// the layout has no layers.
        /// </summary>
        public void ValidaGeneral(DbDataReader data, int numReg)
        {
            //NUM_POLIZA
            if (string.IsNullOrEmpty(data["NUM_POLIZA"].ToString()))
                fields.Add(new FieldValidator("NUM_POLIZA", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
            else if (data["NUM_POLIZA"].ToString().Length > 50)
                fields.Add(new FieldValidator("NUM_POLIZA", string.Format("La longitud máxima válida de caracteres es de {0}.", 50), numReg, RVALIDACION.ERROR));
            // The early returns below end only the date checks, because the policy number has
            // already been checked by this point.
            if (!_typeAccess.Capas)
            {
                //FECHA_INICIO
                if (string.IsNullOrEmpty(data["FECHA_INICIO"].ToString()))
                {
                    fields.Add(new FieldValidator("FECHA_INICIO", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
                    // Without a start date no comparison is possible, so the end date is not
                    // looked at and at most one date entry is added.
                    return;
                }
                //FECHA_FIN
                if (string.IsNullOrEmpty(data["FECHA_FIN"].ToString()))
                {
                    fields.Add(new FieldValidator("FECHA_FIN", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
                    return;
                }
                //Verifica que se pueda convertir el valor a DateTime
                if (DateTime.TryParse(data["FECHA_INICIO"].ToString(), out var FechaInicioValor))
                {
                    //Verifica que se pueda convertir el valor a DateTime
                    if (DateTime.TryParse(data["FECHA_FIN"].ToString(), out var FechaFinValor))
                    {
                        //Verifica que el campo fecha fin sea mayor a la fecha inicio
                        if (FechaFinValor < FechaInicioValor)
                        {
                            fields.Add(new FieldValidator("FECHA_FIN", $"El campo FECHA_FIN no puede ser menor al campo FECHA_INICIO.", numReg, RVALIDACION.ERROR));
                            return;
                        }
                        //Verifica el rango
                        if (FechaInicioValor >= FechaFinValor)
                        {
                            fields.Add(new FieldValidator("FECHA_INICIO", $"El campo FECHA_INICIO no puede ser mayor o igual al campo FECHA_FIN.", numReg, RVALIDACION.ERROR));
                            return;
                        }
                    }
                    else
                        fields.Add(new FieldValidator("FECHA_FIN", "El campo no tiene un formato correcto.", numReg, RVALIDACION.ERROR));
                }
                else
                {
                    fields.Add(new FieldValidator("FECHA_INICIO", "El campo no tiene un formato correcto.", numReg, RVALIDACION.ERROR));
                }
            }
        }

        /// <summary>
        /// One row of the layer table, with each numeric column converted to null when it is DBNull
        /// or an empty string.
        /// </summary>
        class Capa
        {
            public string NumeroPoliza { get; set; }
            public string NumeroCapa { get; set; }
            public double? Retencion { get; set; }
            public double? Coaseguro { get; set; }
            public double? LimiteMaximo { get; set; }
        }
        /// <summary>
        /// Checks a policy's layers against its insurable value. Layers are sorted by LimiteMaximo;
        /// the lowest one decides the policy type. If that layer has no Retencion, the policy is
        /// AGRUPADA: the lowest layer is taken as the deductible and removed, and the remaining
        /// layers must each have a Coaseguro. Entries added here use the constructor without a
        /// record number.
        /// </summary>
        public void ValidaCapas(DataTable data, double ValorAsegurable)
        {
            var Lista_Capa = new List<Capa>();
            // Each numeric cell goes through double.Parse, so a non-empty, non-numeric cell throws
            // FormatException instead of adding an entry.
            foreach (DataRow row in data.Rows)
            {
                Lista_Capa.Add(new Capa
                {
                    NumeroPoliza = row["NumeroPoliza"]?.ToString(),
                    NumeroCapa = row["NumeroCapa"]?.ToString(),
                    Retencion = (row["Retencion"] != null && !row["Retencion"].Equals(DBNull.Value) && !row["Retencion"].Equals("")) ? double.Parse(row["Retencion"].ToString()) : null,
                    Coaseguro = (row["Coaseguro"] != null && !row["Coaseguro"].Equals(DBNull.Value) && !row["Coaseguro"].Equals("")) ? double.Parse(row["Coaseguro"].ToString()) : null,
                    LimiteMaximo = (row["LimiteMaximo"] != null && !row["LimiteMaximo"].Equals(DBNull.Value) && !row["LimiteMaximo"].Equals("")) ? double.Parse(row["LimiteMaximo"].ToString()) : null
                });
            }
            // Comparer<double?>.Default orders null before any number, so layers without
            // LimiteMaximo come first and are the ones inspected as FirstCapa.
            Lista_Capa = Lista_Capa.OrderBy(i => i.LimiteMaximo).ToList();
            // First() throws InvalidOperationException when the table has no rows.
            var FirstCapa = Lista_Capa.First();
            var tipoPoliza = TIPO_POLIZA.AGRUPADA;
            // A Retencion on the lowest layer makes it an ordinary layer (SEMIAGRUPADA); without
            // one it is read as the deductible layer.
            if (FirstCapa.Retencion != null)
            {
                tipoPoliza = TIPO_POLIZA.SEMIAGRUPADA;
            }
            // Stays 0 for SEMIAGRUPADA, so the deductible comparison in the loop never runs for
            // that type.
            double DeducibleTemp = 0;
            if (tipoPoliza == TIPO_POLIZA.AGRUPADA)
            {
                if (string.IsNullOrEmpty(FirstCapa.NumeroPoliza))
                    fields.Add(new FieldValidator("NumeroPoliza", $"El campo se encuentra vacío.", RVALIDACION.ERROR));
                if (string.IsNullOrEmpty(FirstCapa.NumeroCapa))
                    fields.Add(new FieldValidator("NumeroCapa", $"El campo se encuentra vacío, Póliza {FirstCapa.NumeroPoliza}.", RVALIDACION.ERROR));
                // A null LimiteMaximo compares false here and is taken below as a deductible of 0.
                if (FirstCapa.LimiteMaximo > ValorAsegurable)
                {
                    // Returning here skips the whole per-layer loop, so a deductible above the
                    // insurable value is the only entry for this policy.
                    fields.Add(new FieldValidator("Capa0", $"El deducible no puede ser mayor al Valor Asegurable de la Póliza.", RVALIDACION.ERROR));
                    return;
                }
                DeducibleTemp = FirstCapa.LimiteMaximo ?? 0;
                // The deductible layer is removed so the loop sees only real layers and the first
                // of them is compared against DeducibleTemp.
                Lista_Capa.Remove(FirstCapa);
            }
            // Counts layers from 1 in sorted order; only the first one after the deductible is
            // compared with it.
            var numCapa = 1;
            for (int i = 0; i < Lista_Capa.Count; i++)
            {
                var capa = Lista_Capa[i];
                if (string.IsNullOrEmpty(capa.NumeroPoliza))
                    fields.Add(new FieldValidator("NumeroPoliza", $"El campo se encuentra vacío.", RVALIDACION.ERROR));
                if (string.IsNullOrEmpty(capa.NumeroCapa))
                    fields.Add(new FieldValidator("NumeroCapa", $"El campo se encuentra vacío, Póliza {capa.NumeroPoliza}.", RVALIDACION.ERROR));
                // Coaseguro is required and must lie in 0..100 only for AGRUPADA policies; in
                // SEMIAGRUPADA it is not read.
                if (tipoPoliza == TIPO_POLIZA.AGRUPADA)
                {
                    if (capa.Coaseguro == null)
                        fields.Add(new FieldValidator("Coaseguro", $"El campo se encuentra vacío, Póliza {capa.NumeroPoliza}.", RVALIDACION.ERROR));
                    else
                    if (capa.Coaseguro < 0 || capa.Coaseguro > 100)
                        fields.Add(new FieldValidator("Coaseguro", $"El valor del campo no puede ser menor a 0 o mayor a 100, Póliza {capa.NumeroPoliza},Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                }
                //Validar Retencion
                if (capa.Retencion == null)
                    fields.Add(new FieldValidator("Retencion", $"El campo se encuentra vacío, Póliza {capa.NumeroCapa}.", RVALIDACION.ERROR));
                else
                if (capa.Retencion < 0 || capa.Retencion > 100)
                    fields.Add(new FieldValidator("Retencion", $"El valor del campo no puede ser menor a 0 o mayor a 100, Póliza {capa.NumeroPoliza},Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                //Validar limite Maximo
                if (numCapa == 1 && tipoPoliza == TIPO_POLIZA.AGRUPADA)
                {
                    // Example: deductible layer with LimiteMaximo 5000, next layer 5000 adds an
                    // entry, 6000 passes. A null limit compares false and adds nothing.
                    if (capa.LimiteMaximo <= DeducibleTemp)
                        fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser igual o menor al deducible, Póliza {capa.NumeroPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                }
                // Compares each layer with the next in sorted order; the last layer has no
                // neighbour and is skipped, and a null on either side compares false.
                if (i < Lista_Capa.Count - 1)
                    if (capa.LimiteMaximo > Lista_Capa[i + 1].LimiteMaximo)
                        fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser igual o mayor Limite Máximo de la siguiente capa., Póliza Póliza {capa.NumeroPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                // Every remaining layer is compared with the policy's insurable value; a null
                // limit compares false and adds nothing.
                if (capa.LimiteMaximo > ValorAsegurable)
                    fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser igual o menor al Valor Asegurable de la Póliza, Póliza Póliza {capa.NumeroPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                numCapa++;
            }

        }

        #region VALIDACIONES_FINANCIERAS

        /// <summary>
        /// Valida los campos que corresponden al valor asegurable
        /// </summary>
        double? ValidaValorAsegurable(DbDataReader data, string NombreCampo, int numReg, ref double VA)
        {
            // Missing or unparseable values add an entry and leave VA unchanged, so the returned
            // total covers only the fields that parsed.
            if (string.IsNullOrEmpty(data[NombreCampo].ToString()))
                fields.Add(new FieldValidator(NombreCampo, "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
            else
            if (double.TryParse(data[NombreCampo].ToString(), out var valor_))
            {
                // Accumulates through the ref parameter; for example INM 1000, CONT 500 and CONSEC
                // 200 with CONVENIO empty give VA 1700.
                VA += valor_;
                return valor_;
            }
            else
                fields.Add(new FieldValidator(NombreCampo, "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
            // The failure result is 0, not null, so the caller's `is double` pattern always
            // matches and stores 0 for a bad field.
            return 0;
        }

        /// <summary>
        /// Valida los campos que corresponden a los deducibles y coaseguros
        /// </summary>
        double? ValidaPorcentaje(DbDataReader data, string NombreCampo, int numReg)
        {
            // Shared rule for deductible, coinsurance and retention percentages: required,
            // numeric, and within 0..100 inclusive.
            if (string.IsNullOrEmpty(data[NombreCampo].ToString()))
                fields.Add(new FieldValidator(NombreCampo, "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
            else
            {
                if (double.TryParse(data[NombreCampo].ToString(), out var porcentaje_))
                {
                    // Both bounds are inclusive, so 0 and 100 pass; 100.5 or -1 add a range entry.
                    if (porcentaje_ >= 0 && porcentaje_ <= 100)
                        return porcentaje_;
                    fields.Add(new FieldValidator(NombreCampo, "El campo se encuentra fuera del rango válido (0 - 100).", numReg, RVALIDACION.ERROR));
                }
                else
                    fields.Add(new FieldValidator(NombreCampo, "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
            }
            // Any failure returns 0, so a bad percentage takes part in later comparisons as 0%.
            return 0;
        }

        /// <summary>
        /// Valida los campos que corresponden a los valores asegurables
        /// </summary>
        public double ValidaFinanciero(DbDataReader data, int numReg)
        {
            // Running total of the four insurable values, filled by ValidaValorAsegurable and
            // returned to Valida.
            double VA = 0;

            // Stands for MONTO_PRIMER_RIESGO; an empty field or a failed parse leaves it at 0.
            double LimiteMinimo = 0;
            // Stands for CONSEC_LIMITE_MAXIMO; 0 means no limit was given and selects the
            // coverage-period rule for the consequential amount.
            double LimiteMaximo = 0;
            // CONSEC_PERIODO_COBERTURA in days, divided by 365 further down.
            var PeriodoCobertura = 0;

            // Values kept from the checks below feed the cross-field rules; CONT_DEDUCIBLE and the
            // four coaseguros are only range-checked and their values are not used again.
            double valorAsegura_temp = 0, valorAsegura_cont = 0, valorAsegura_convenio = 0,
                   valorAsegura_consec = 0, deducible_inm = 0,
                   deducible_consec = 0, deducible_convenio = 0, limiteMaximo_convenio = 0;

            //INM_VALOR_ASEGURABLE
            if (ValidaValorAsegurable(data, "INM_VALOR_ASEGURABLE", numReg, ref VA) is double valAgu0)
                valorAsegura_temp = valAgu0;
            //CONT_VALOR_ASEGURABLE
            if (ValidaValorAsegurable(data, "CONT_VALOR_ASEGURABLE", numReg, ref VA) is double valAgu1)
                valorAsegura_cont = valAgu1;
            //CONVENIO_VALOR_ASEGURABLE
            if (ValidaValorAsegurable(data, "CONVENIO_VALOR_ASEGURABLE", numReg, ref VA) is double valAgu2)
                valorAsegura_convenio = valAgu2;
            //CONSEC_VALOR_ASEGURABLE
            if (ValidaValorAsegurable(data, "CONSEC_VALOR_ASEGURABLE", numReg, ref VA) is double valAgu3)
                valorAsegura_consec = valAgu3;

            //INM_DEDUCIBLE
            if (ValidaPorcentaje(data, "INM_DEDUCIBLE", numReg) is double valDed0)
                deducible_inm = valDed0;
            //CONT_DEDUCIBLE
            ValidaPorcentaje(data, "CONT_DEDUCIBLE", numReg);
            //CONSEC_DEDUCIBLE
            if (ValidaPorcentaje(data, "CONSEC_DEDUCIBLE", numReg) is double valDed2)
                deducible_consec = valDed2;
            //CONVENIO_DEDUCIBLE
            if (ValidaPorcentaje(data, "CONVENIO_DEDUCIBLE", numReg) is double valDed3)
                deducible_convenio = valDed3;

            //INM_COASEGURO
            ValidaPorcentaje(data, "INM_COASEGURO", numReg);
            //CONT_COASEGURO
            ValidaPorcentaje(data, "CONT_COASEGURO", numReg);
            //CONSEC_COASEGURO
            ValidaPorcentaje(data, "CONSEC_COASEGURO", numReg);
            //CONVENIO_COASEGURO
            ValidaPorcentaje(data, "CONVENIO_COASEGURO", numReg);
            // Layered imports skip retention and the whole first-risk block; only the value and
            // percentage checks above apply to them.
            if (!_typeAccess.Capas)
            {
                //PORCENTAJE_RETENCION
                ValidaPorcentaje(data, "PORCENTAJE_RETENCION", numReg);
                //TIPO_PRIMER_RIESGO
                if (string.IsNullOrEmpty(data["TIPO_PRIMER_RIESGO"].ToString()))
                    fields.Add(new FieldValidator("TIPO_PRIMER_RIESGO", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
                else
                {
                    // TIPO_PRIMER_RIESGO must be 0, 1 or 2. Type 0 still has its related fields
                    // format-checked, but it has no cross-field rules.
                    if (int.TryParse(data["TIPO_PRIMER_RIESGO"].ToString(), out var TipoPrimerRiesgo) && TipoPrimerRiesgo >= 0 && TipoPrimerRiesgo <= 2)
                    {
                        //MONTO_PRIMER_RIESGO
                        if (string.IsNullOrEmpty(data["MONTO_PRIMER_RIESGO"].ToString()))
                            LimiteMinimo = 0;
                        else if (!double.TryParse(data["MONTO_PRIMER_RIESGO"].ToString(), out LimiteMinimo))
                        {
                            // A failed TryParse sets LimiteMinimo to 0, and the comparisons below
                            // then use that 0.
                            fields.Add(new FieldValidator("MONTO_PRIMER_RIESGO", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR)); ;
                        }

                        // The three following fields are optional; an empty value counts as 0.
                        if (string.IsNullOrEmpty(data["CONSEC_LIMITE_MAXIMO"].ToString()))
                            LimiteMaximo = 0;
                        else if (!double.TryParse(data["CONSEC_LIMITE_MAXIMO"].ToString(), out LimiteMaximo))
                            fields.Add(new FieldValidator("CONSEC_LIMITE_MAXIMO", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));

                        // Parsed as an integer, so a value such as 30.5 is reported as badly
                        // formatted.
                        if (string.IsNullOrEmpty(data["CONSEC_PERIODO_COBERTURA"].ToString()))
                            PeriodoCobertura = 0;
                        else if (!int.TryParse(data["CONSEC_PERIODO_COBERTURA"].ToString(), out PeriodoCobertura))
                            fields.Add(new FieldValidator("CONSEC_PERIODO_COBERTURA", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));

                        //CONVENIO_LIMITE_MAXIMO
                        if (string.IsNullOrEmpty(data["CONVENIO_LIMITE_MAXIMO"].ToString()))
                            limiteMaximo_convenio = 0;
                        else if (!double.TryParse(data["CONVENIO_LIMITE_MAXIMO"].ToString(), out limiteMaximo_convenio))
                            fields.Add(new FieldValidator("CONVENIO_LIMITE_MAXIMO", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));

                        // Type 1: the first-risk amount covers building plus contents, and the
                        // consequential and agreement amounts are checked on their own.
                        if (TipoPrimerRiesgo == 1)
                        {
                            // Example: INM 1000 and CONT 500 give 1500, so a MONTO_PRIMER_RIESGO
                            // of 1600 adds an entry.
                            var valor_INM_CONT = valorAsegura_temp + valorAsegura_cont;
                            if (LimiteMinimo > valor_INM_CONT)
                                fields.Add(new FieldValidator("MONTO_PRIMER_RIESGO", $"El campo MONTO_PRIMER_RIESGO no puede ser mayor a la Valor del Limite Combinado(INM_VALOR_ASEGURABLE + CONT_VALOR_ASEGURABLE).", numReg, RVALIDACION.ERROR));
                            // The INM deductible percentage is applied to the combined building
                            // and contents value. With 1500 and 10%, the deductible is 150, so
                            // MONTO_PRIMER_RIESGO must be at least 150.
                            if ((valorAsegura_temp + valorAsegura_cont) * deducible_inm / 100 > LimiteMinimo)
                                fields.Add(new FieldValidator("MONTO_PRIMER_RIESGO", $"El Deducible Total para INM_VALOR_ASEGURABLE y CONT_VALOR_ASEGURABLE  es mayor al valor del campo MONTO_PRIMER_RIESGO.", numReg, RVALIDACION.ERROR));
                            // Without a consequential limit, the coverage period prorates the
                            // consequential value. When both are 0, the else branch compares
                            // against a limit of 0.
                            if (LimiteMaximo == 0 && PeriodoCobertura != 0)
                            {
                                // Example: 180 days on a consequential value of 3650 gives
                                // 180*3650/365 = 1800. It exceeds the value only when more than
                                // 365 days are given.
                                var valorProporcionado = PeriodoCobertura * valorAsegura_consec / 365;
                                if (valorProporcionado > valorAsegura_consec)
                                    fields.Add(new FieldValidator("CONSEC_PERIODO_COBERTURA", $"El valor proporcional de CONSEC_PERIODO_COBERTURA es mayor al valor del campo CONSEC_VALOR_ASEGURABLE.", numReg, RVALIDACION.ERROR));
                                if ((valorAsegura_consec * deducible_consec / 100) > valorProporcionado)
                                    fields.Add(new FieldValidator("CONSEC_DEDUCIBLE", $"El Deducible Total para CONSEC_VALOR_ASEGURABLE es mayor al proporcional de CONSEC_PERIODO_COBERTURA.", numReg, RVALIDACION.ERROR));
                            }
                            else
                            {
                                // With a limit given, it replaces the prorated amount in both
                                // checks.
                                var valorProporcionado = LimiteMaximo;
                                if (valorProporcionado > valorAsegura_consec)
                                    fields.Add(new FieldValidator("CONSEC_LIMITE_MAXIMO", $"El campo CONSEC_LIMITE_MAXIMO es mayor al valor del campo CONSEC_VALOR_ASEGURABLE.", numReg, RVALIDACION.ERROR));
                                if ((valorAsegura_consec * deducible_consec / 100) > valorProporcionado)
                                    fields.Add(new FieldValidator("CONSEC_DEDUCIBLE", $"El Deducible Total para CONSEC_VALOR_ASEGURABLE  es mayor a CONSEC_LIMITE_MAXIMO.", numReg, RVALIDACION.ERROR));
                            }
                            //Valida de Campos Convenio
                            if (limiteMaximo_convenio > valorAsegura_convenio)
                                fields.Add(new FieldValidator("CONVENIO_LIMITE_MAXIMO", $"El campo CONVENIO_LIMITE_MAXIMO no puede ser mayor a la Valor del campo CONVENIO_VALOR_ASEGURABLE.", numReg, RVALIDACION.ERROR));
                            // Example: agreement value 2000 at 10% gives a deductible of 200, so
                            // CONVENIO_LIMITE_MAXIMO must be at least 200; an empty limit, read as
                            // 0, fails whenever the deductible is positive.
                            if ((valorAsegura_convenio * deducible_convenio / 100) > limiteMaximo_convenio)
                                fields.Add(new FieldValidator("CONVENIO_DEDUCIBLE", $"El Deducible Total para CONVENIO_VALOR_ASEGURABLE  es mayor a CONVENIO_LIMITE_MAXIMO.", numReg, RVALIDACION.ERROR));
                        }
                        // Type 2: the first-risk amount covers building, contents and
                        // consequential together, so the prorating rules do not apply.
                        if (TipoPrimerRiesgo == 2)
                        {
                            var valor_INMCONTCONSEC = valorAsegura_temp + valorAsegura_cont + valorAsegura_consec;
                            if (LimiteMinimo > valor_INMCONTCONSEC)
                                fields.Add(new FieldValidator("MONTO_PRIMER_RIESGO", $"El campo MONTO_PRIMER_RIESGO no puede ser mayor a la Valor del Limite Combinado(INM_VALOR_ASEGURABLE + CONT_VALOR_ASEGURABLE + CONSEC_VALOR_ASEGURABLE).", numReg, RVALIDACION.ERROR));
                            // The INM deductible percentage applies to the three-way sum; for
                            // example (1000+500+200) at 10% is 170.
                            if ((valorAsegura_temp + valorAsegura_cont + valorAsegura_consec) * deducible_inm / 100 > LimiteMinimo)
                                fields.Add(new FieldValidator("MONTO_PRIMER_RIESGO", $"El Deducible Total para INM_VALOR_ASEGURABLE, CONT_VALOR_ASEGURABLE y CONSEC_VALOR_ASEGURABLE es mayor al valor del campo MONTO_PRIMER_RIESGO.", numReg, RVALIDACION.ERROR));

                            //Valida de Campos Convenio
                            if (limiteMaximo_convenio > valorAsegura_convenio)
                                fields.Add(new FieldValidator("CONVENIO_LIMITE_MAXIMO", $"El campo CONVENIO_LIMITE_MAXIMO no puede ser mayor a la Valor del campo CONVENIO_VALOR_ASEGURABLE.", numReg, RVALIDACION.ERROR));
                            // Same agreement rule as in type 1, repeated because the types are
                            // tested in separate branches.
                            if ((valorAsegura_convenio * deducible_convenio / 100) > limiteMaximo_convenio)
                                fields.Add(new FieldValidator("CONVENIO_DEDUCIBLE", $"El Deducible Total para CONVENIO_VALOR_ASEGURABLE  es mayor a CONVENIO_LIMITE_MAXIMO.", numReg, RVALIDACION.ERROR));
                        }
                    }
                    else
                        fields.Add(new FieldValidator("TIPO_PRIMER_RIESGO", "El campo de TIPO_PRIMER_RIESGO no tiene un formato correcto.", numReg, RVALIDACION.ERROR));
                }
            }
            // Returned whatever entries were added; fields that failed to parse contribute nothing
            // to it.
            return VA;
        }
        #endregion
        #region VALIDACIONES_LOCALIZACION

        /// <summary>
        /// Location checks: optional state key 1..32, mandatory sea-front flag 1 or 2, and either
        /// coordinates or, when one of them is missing, a postal code to derive them from.
        /// </summary>
        public void ValidaLocalizacion(DbDataReader data, int numReg)
        {
            //CLAVE_ESTADO
            if (!string.IsNullOrEmpty(data["CLAVE_ESTADO"].ToString()))
            {
                // A non-integer such as "9.0" is reported as an incorrect value, not as out of
                // range.
                if (int.TryParse(data["CLAVE_ESTADO"].ToString(), out var clave_Estado))
                {
                    if (clave_Estado <= 0 || clave_Estado > 32)
                        fields.Add(new FieldValidator("CLAVE_ESTADO", "El campo no puede ser mayor a 32 ó menor o igual a 0", numReg, RVALIDACION.ERROR));
                }
                else
                    fields.Add(new FieldValidator("CLAVE_ESTADO", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
            }
            //PRIMERA_LINEA_MAR
            if (string.IsNullOrEmpty(data["PRIMERA_LINEA_MAR"].ToString()))
                fields.Add(new FieldValidator("PRIMERA_LINEA_MAR", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
            else
            {
                if (int.TryParse(data["PRIMERA_LINEA_MAR"].ToString(), out var PrimeraLineaMar))
                {
                    if (PrimeraLineaMar < 1 || PrimeraLineaMar > 2)
                        fields.Add(new FieldValidator("PRIMERA_LINEA_MAR", "El valor del campo debe ser 1 ó 2.", numReg, RVALIDACION.ERROR));
                }
                else
                    fields.Add(new FieldValidator("PRIMERA_LINEA_MAR", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
            }
            //LONGITUD Y LATITUD
            if (string.IsNullOrEmpty(data["LONGITUD"].ToString()) || string.IsNullOrEmpty(data["LATITUD"].ToString()))
            {
                // If either coordinate is empty, both are ignored and the postal code becomes
                // mandatory.
                if (string.IsNullOrEmpty(data["CODIGO_POSTAL"].ToString()))
                {
                    fields.Add(new FieldValidator("CODIGO_POSTAL", "El campo se encuentra vacío. Imposible de asingar coordendas.", numReg, RVALIDACION.ERROR));
                }
                else
                {
                    if (int.TryParse(data["CODIGO_POSTAL"].ToString(), out var valor))
                    {
                        // Accepted ranges are 1000..16910 and 20000..99999 inclusive; for example
                        // 16910 passes, 18000 and 999 add an entry.
                        if (valor < 1000 || (valor > 16910 && valor < 20000) || valor > 99999)
                            fields.Add(new FieldValidator("CODIGO_POSTAL", $"El campo de {"CODIGO_POSTAL"} se encuentra fuera del rango válido (1000-16910 o 20000-99999).", numReg, RVALIDACION.ERROR));
                    }
                    else
                        fields.Add(new FieldValidator("CODIGO_POSTAL", $"El campo de {"CODIGO_POSTAL"} no tiene un formato correcto.", numReg, RVALIDACION.ERROR));
                }
            }
            else
            {
                // A coordinate that does not parse adds no entry; only parsed values are
                // range-checked.
                if (double.TryParse(data["LONGITUD"].ToString(), out var longitud))
                {
                    if (longitud < -118.5 || longitud > -86.5)
                        fields.Add(new FieldValidator("LONGITUD", $"El campo de {"LONGITUD"} se encuentra fuera del rango (-86.5,-118.5).", numReg, RVALIDACION.ERROR));
                }

                // Latitude must lie in 13.5..35 inclusive; for example 19.4 passes and 12 adds an
                // entry.
                if (double.TryParse(data["LATITUD"].ToString(), out var latitud))
                {
                    if (latitud < 13.5 || latitud > 35)
                        fields.Add(new FieldValidator("LATITUD", $"El campo de {"LATITUD"} se encuentra fuera del rango (13.5,35).", numReg, RVALIDACION.ERROR));
                }
            }
            // Optional flag limited to 1 or 2, same rule as PRIMERA_LINEA_MAR but allowed to be
            // empty.
            ValidaOpcionalTipo1("PRIMERA_LINEA_LAGO", data, numReg);

            if (!string.IsNullOrEmpty(data["CLAVE_ESTADO"].ToString()))
            {
                if (int.TryParse(data["CLAVE_ESTADO"].ToString(), out var clave_Estado))
                {
                    if (clave_Estado <= 0 || clave_Estado > 32)
                        fields.Add(new FieldValidator("CLAVE_ESTADO", "El campo no puede ser mayor a 32 ó menor o igual a 0", numReg, RVALIDACION.ERROR));
                }
                else
                    fields.Add(new FieldValidator("CLAVE_ESTADO", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
            }
            // Optional decimal elevation limited to -10..10 inclusive.
            if (!string.IsNullOrEmpty(data["SOBREELEVACION_DESPLANTE"].ToString()))
            {
                if (double.TryParse(data["SOBREELEVACION_DESPLANTE"].ToString(), out var sobreElevacionDesplante))
                {
                    if (sobreElevacionDesplante < -10 || sobreElevacionDesplante > 10)
                        fields.Add(new FieldValidator("SOBREELEVACION_DESPLANTE", "El campo no puede ser menor a -10 o mayor a 10.", numReg, RVALIDACION.ERROR));
                }
                else
                    fields.Add(new FieldValidator("SOBREELEVACION_DESPLANTE", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
            }
            // Optional value from 1 to 4.
            ValidaOpcionalTipo2("RUGOSIDAD", data, numReg);
        }
        #endregion
        #region VALIDACIONES_ESTRUCTURA

        /// <summary>
        /// Structure checks: floor count, building use and roof type are mandatory; the floor
        /// number and roof shape are optional; the remaining fields are optional small enumerations
        /// checked by the ValidaOpcional helpers.
        /// </summary>
        public void ValidaEstructura(DbDataReader data, int numReg)
        {
            //NUM_PISOS
            var NumPisos = 0;
            // NumPisos stays 0 when this field is missing, and a failed TryParse also sets it to
            // 0. Any PISO of 1 or more then gets the "piso no existe" entry.
            if (string.IsNullOrEmpty(data["NUM_PISOS"].ToString()))
                fields.Add(new FieldValidator("NUM_PISOS", "El campo es obligatorio", numReg, RVALIDACION.ERROR));
            else
            {
                // Valid floor counts are 1..57 inclusive.
                if (int.TryParse(data["NUM_PISOS"].ToString(), out NumPisos))
                {
                    if (NumPisos < 1 || NumPisos > 57)
                        fields.Add(new FieldValidator("NUM_PISOS", "El campo no puede ser menor a 1 o mayor a 57.", numReg, RVALIDACION.ERROR));
                }
                else
                    fields.Add(new FieldValidator("NUM_PISOS", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
            }

            if (string.IsNullOrEmpty(data["USO_INMUEBLE"].ToString()))
                fields.Add(new FieldValidator("USO_INMUEBLE", "El campo es obligatorio", numReg, RVALIDACION.ERROR));
            else
            {
                if (int.TryParse(data["USO_INMUEBLE"].ToString(), out var UsoInmueble))
                {
                    if (UsoInmueble < 1 || UsoInmueble > 33)
                        fields.Add(new FieldValidator("USO_INMUEBLE", "El campo no puede ser menor a 1 o mayor a 33.", numReg, RVALIDACION.ERROR));
                }
                else
                    fields.Add(new FieldValidator("USO_INMUEBLE", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
            }

            //PISO
            if (!string.IsNullOrEmpty(data["PISO"].ToString()))
            {
                // PISO is parsed as a double, so "3.5" is accepted and range-checked, unlike the
                // integer fields around it.
                if (double.TryParse(data["PISO"].ToString(), out var numeroPiso))
                {
                    if (numeroPiso < 1 || numeroPiso > 57)
                        fields.Add(new FieldValidator("PISO", "El campo no puede ser menor a 1 o mayor a 57.", numReg, RVALIDACION.ERROR));
                    // Runs even if the range check above failed; for example PISO 60 with
                    // NUM_PISOS 57 adds two entries.
                    if (numeroPiso > NumPisos)
                        fields.Add(new FieldValidator("PISO", $"El piso no existe, revise que este sea menor o igual al campo {"NUM_PISOS"}.", numReg, RVALIDACION.ERROR));
                }
                else
                    fields.Add(new FieldValidator("PISO", $"El valor es incorrecto.", numReg, RVALIDACION.ERROR));
            }

            //TIPO_CUBIERTA
            if (string.IsNullOrEmpty(data["TIPO_CUBIERTA"].ToString()))
                fields.Add(new FieldValidator("TIPO_CUBIERTA", "El campo es obligatorio", numReg, RVALIDACION.ERROR));
            else
            {
                // Roof type must be 1..4 inclusive.
                if (int.TryParse(data["TIPO_CUBIERTA"].ToString(), out var tipoCubierta))
                {
                    if (tipoCubierta < 1 || tipoCubierta > 4)
                        fields.Add(new FieldValidator("TIPO_CUBIERTA", "El campo no puede ser menor a 1 o mayor a 4.", numReg, RVALIDACION.ERROR));
                }
                else
                    fields.Add(new FieldValidator("TIPO_CUBIERTA", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
            }

            // Optional roof shape limited to 1..5 inclusive.
            if (!string.IsNullOrEmpty(data["FORMA_CUBIERTA"].ToString()))
            {
                if (int.TryParse(data["FORMA_CUBIERTA"].ToString(), out var FormCubie))
                {
                    if (FormCubie < 1 || FormCubie > 5)
                        fields.Add(new FieldValidator("FORMA_CUBIERTA", "El campo no puede ser menor a 1 o mayor a 5.", numReg, RVALIDACION.ERROR));
                }
                else
                    fields.Add(new FieldValidator("FORMA_CUBIERTA", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
            }

            // Each helper skips an empty field and otherwise requires an integer in its range:
            // Tipo1 allows 1..2, Tipo2 and Tipo3 allow 1..4.
            ValidaOpcionalTipo3("IRRE_PLANTA", data, numReg);
            ValidaOpcionalTipo1("OBJETOS_CERCA", data, numReg);
            ValidaOpcionalTipo1("AZOTEA", data, numReg);
            ValidaOpcionalTipo3("TAMAÑO_CRISTAL", data, numReg);
            ValidaOpcionalTipo3("TIPO_VENTANAS", data, numReg);
            ValidaOpcionalTipo2("TIPO_DOMOS", data, numReg);
            ValidaOpcionalTipo3("SOPORTE_VENTANA", data, numReg);
            ValidaOpcionalTipo3("PORCENTAJE_CRISTAL_FACHADAS", data, numReg);
            ValidaOpcionalTipo2("PORCENTAJE_DOMOS", data, numReg);
            ValidaOpcionalTipo2("OTROS_FACHADA", data, numReg);
            ValidaOpcionalTipo2("MUROS_CONTENCION", data, numReg);
        }

        /// <summary>
        /// Optional yes/no style field: empty is accepted, otherwise only the integers 1 and 2
        /// pass.
        /// </summary>
        void ValidaOpcionalTipo1(string Nombrecampo, DbDataReader data, int numReg)
        {
            if (!string.IsNullOrEmpty(data[Nombrecampo].ToString()))
            {
                if (int.TryParse(data[Nombrecampo].ToString(), out var elevador))
                {                 
                    if (elevador < 1 || elevador > 2)
                        fields.Add(new FieldValidator(Nombrecampo, "El valor del campo debe ser 1 ó 2.", numReg, RVALIDACION.ERROR));
                }
                else
                    fields.Add(new FieldValidator(Nombrecampo, "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
            }

        }
        /// <summary>
        /// Optional field: empty is accepted, otherwise only integers 1..4 pass; a decimal such as
        /// "2.0" is reported as incorrect.
        /// </summary>
        void ValidaOpcionalTipo2(string Nombrecampo, DbDataReader data, int numReg)
        {
            if (!string.IsNullOrEmpty(data[Nombrecampo].ToString()))
            {
                //validacion de valores entre 1 y 4
                if (int.TryParse(data[Nombrecampo].ToString(), out var elevador))
                {
                    if (elevador < 1 || elevador > 4)
                        fields.Add(new FieldValidator(Nombrecampo, "El valor del campo debe ser entre 1 y 4.", numReg, RVALIDACION.ERROR));
                }
                else
                    fields.Add(new FieldValidator(Nombrecampo, "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
            }
        }

        /// <summary>
        /// Applies the same rule and messages as ValidaOpcionalTipo2.
        /// </summary>
        void ValidaOpcionalTipo3(string Nombrecampo, DbDataReader data, int numReg)
        {
            if (!string.IsNullOrEmpty(data[Nombrecampo].ToString()))
            {
                //validacion de valores entre 1 y 4
                if (int.TryParse(data[Nombrecampo].ToString(), out var elevador))
                {                  
                    if (elevador < 1 || elevador > 4)
                        fields.Add(new FieldValidator(Nombrecampo, "El valor del campo debe ser entre 1 y 4.", numReg, RVALIDACION.ERROR));
                }
                else
                    fields.Add(new FieldValidator(Nombrecampo, "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
            }
        }

        #endregion



    }
}
