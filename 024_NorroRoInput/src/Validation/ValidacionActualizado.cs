/*
 * Validates imported records field by field, adding each problem as a FieldValidator to one shared
 * list instead of throwing or stopping. Valida is the per-record entry point. It runs the general,
 * financial, location and structure checks on the current row of a DbDataReader, adds the
 * special-column checks when the configuration turns them on, and returns the insured value that
 * ValidaFinanciero sums. ValidaCapas works separately on a DataTable of layer rows: it sorts them
 * by limit and compares their limits with an insured value passed in. The Ramo and Capas settings
 * of the import type given to the constructor decide which checks run, and callers read the
 * collected findings through GetFields.
 */
using NorroRo.Common;
using NorroRo.Config;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using NorroRo.Locale;
using Microsoft.Extensions.Logging;
using System.Globalization;

namespace NorroRo.Input.Validation
{
    public class ValidacionActualizado : IAccessValidador
    {
        /// <summary>
        /// Collects every finding from all validation methods across calls. Nothing in this class
        /// clears it, so findings from earlier records stay in the list.
        /// </summary>
        public List<FieldValidator> fields;
        private readonly ILogger _logger;
        private TypeImportDB _typeAccess;
        /// <summary>
        /// Holds the names of the optional columns found in the reader. The constructor leaves it
        /// null, the first ValidaEspeciales call fills it, and every later record reuses it. It
        /// therefore assumes each reader passed in has the same columns; setting it back to null
        /// forces a fresh scan.
        /// </summary>
        public List<string> CamposEspeciales;

        public ValidacionActualizado(ILogger _logger, TypeImportDB _typeAccess)
        {
            this._logger = _logger;
            // Ramo gates the SISMO-only and HIDRO-only checks, and the Capas flag skips the
            // per-record retention, first-risk and date checks.
            this._typeAccess = _typeAccess;
            fields = new List<FieldValidator>();
        }

        public List<FieldValidator> GetFields()
        {
            // Returns the same list instance, not a copy, so findings added by later validation
            // calls show up in it too.
            return fields;
        }

        public double Valida(DbDataReader data, int numReg)
        {
            // The checks run in a fixed order and each one only appends to fields. An early return
            // inside one method ends only that method, so a record with a bad date still gets its
            // financial, location and structure checks.
            ValidaGeneral(data, numReg);
            // Insured-value fields that were empty or could not be parsed add nothing to this sum.
            var ValorAsegurable = ValidaFinanciero(data, numReg);
            ValidaLocalizacion(data, numReg);
            ValidaEstructura(data, numReg);
            // The special-column checks run only when the configuration returned by ConfigManager
            // enables them.
            if (ConfigManager.GetConfig().ESPECIALES)
            {
                ValidaEspeciales(data, numReg);
            }
            return ValorAsegurable;
        }

        /// <summary>
        /// Checks the optional columns of the current record. Each check runs only when the column
        /// exists. Apart from the percentage checks, a check also runs only when its cell holds
        /// something other than DBNull or empty text.
        /// </summary>
        public void ValidaEspeciales(DbDataReader data, int numReg)
        {
            if (CamposEspeciales == null)
            {
                CamposEspeciales = new List<string>();
                for (int i = 0; i < data.FieldCount; i++)
                {
                    // Names are compared with exact, case-sensitive equality, so a column named
                    // "ocupantes" is not picked up.
                    if (data.GetName(i).Equals("OCUPANTES")) { CamposEspeciales.Add("OCUPANTES"); }
                    if (data.GetName(i).Equals("RESERVA")) { CamposEspeciales.Add("RESERVA"); }
                    if (data.GetName(i).Equals("CP")) { CamposEspeciales.Add("CP"); }
                    if (data.GetName(i).Equals("1X")) { CamposEspeciales.Add("1X"); }
                    if (data.GetName(i).Equals("2X")) { CamposEspeciales.Add("2X"); }
                    if (data.GetName(i).Equals("FAC")) { CamposEspeciales.Add("FAC"); }
                    if (data.GetName(i).Equals("DANO_CONSECUENCIAL")) { CamposEspeciales.Add("DANO_CONSECUENCIAL"); }
                    if (data.GetName(i).Equals("DISASTER_CASH")) { CamposEspeciales.Add("DISASTER_CASH"); }
                }
            }

            if (_typeAccess.Ramo == RAMO.SISMO || _typeAccess.Ramo == RAMO.AMBOS)
            {
                // The Contains test comes first so the reader is never indexed by a column it
                // lacks, which would throw. OCUPANTES must parse as a whole number, so "12" passes
                // and "12.5" is flagged. It is checked only when Ramo is SISMO or AMBOS.
                if (CamposEspeciales.Contains("OCUPANTES") && !data["OCUPANTES"].Equals(DBNull.Value) &&  !data["OCUPANTES"].Equals("") && !int.TryParse(data["OCUPANTES"].ToString(),out _))
                {
                    fields.Add(new FieldValidator("OCUPANTES", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }

            // RESERVA is checked for every Ramo. An integer outside 0..1, such as "2", gets the
            // range finding. Text that does not parse as an integer, such as "1.0" or "si", gets
            // the format finding instead.
            if (CamposEspeciales.Contains("RESERVA")&& !data["RESERVA"].Equals(DBNull.Value) &&   !data["RESERVA"].Equals(""))
            {
                if (int.TryParse(data["RESERVA"].ToString(), out int reserva))
                {
                    if (reserva < 0 || reserva > 1)
                    {
                        fields.Add(new FieldValidator("RESERVA", "El valor del campo es 0 o 1.", numReg, RVALIDACION.ERROR));
                    }
                }
                else
                {
                    fields.Add(new FieldValidator("RESERVA", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));

                }
            }

            // Each of the four percentage columns is checked only if it exists in the reader.
            // ValidaPorcentaje itself skips empty cells.
            if (CamposEspeciales.Contains("CP")) { ValidaPorcentaje("CP",data, numReg); }
            if (CamposEspeciales.Contains("1X")) { ValidaPorcentaje("1X", data, numReg); }
            if (CamposEspeciales.Contains("2X")) { ValidaPorcentaje("2X", data, numReg); }
            if (CamposEspeciales.Contains("FAC")) { ValidaPorcentaje("FAC", data, numReg); }

            if (CamposEspeciales.Contains("DANO_CONSECUENCIAL") && !data["DANO_CONSECUENCIAL"].Equals(DBNull.Value) &&   !data["DANO_CONSECUENCIAL"].Equals(""))
            {
                // Any integer passes here, because no range is enforced.
                if (!int.TryParse(data["DANO_CONSECUENCIAL"].ToString(), out _))
                {
                    fields.Add(new FieldValidator("DANO_CONSECUENCIAL", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }

            if (CamposEspeciales.Contains("DISASTER_CASH") &&!data["DISASTER_CASH"].Equals(DBNull.Value) &&   !data["DISASTER_CASH"].Equals(""))
            {
                // The value passes when its lowercase text contains any of the listed substrings
                // anywhere in it. For example, "Verdadero" matches "verdadero", "No" matches "no"
                // and "Yes" matches "es".
                var valor = data["DISASTER_CASH"].ToString();
                if (!valor.ToLower().Contains("verdadero") && !valor.ToLower().Contains("false") && !valor.ToLower().Contains("falso") && !valor.ToLower().Contains("no") && !valor.ToLower().Contains("es"))
                {
                    fields.Add(new FieldValidator("DISASTER_CASH", "El valor del campo debe ser Verdadero/Falso o Yes/No.", numReg, RVALIDACION.ERROR));
                }
            }
        }

        /// <summary>
        /// Holds one row of the layer table with its numeric cells parsed; null stands for a cell
        /// that was DBNull or empty text. X1 and X2 hold the columns named "1X" and "2X".
        /// </summary>
        private class Capa 
        {
            public string NumeroPoliza { get; set; }
            public string NumeroCapa { get; set; }
            public double? Retencion { get; set; }
            public double? Coaseguro { get; set; }
            public double? LimiteMaximo { get; set; }
            public double? CP { get; set; }
            public double? X1 { get; set; }
            public double? X2 { get; set; }
            public double? FAC { get; set; }
        }

        /// <summary>
        /// Checks one table of layer rows against the given insured value. Unlike the per-record
        /// methods, it adds its findings without a record number. The rows are parsed and sorted by
        /// limit, the lowest one may be set aside as the deductible, and the rest are checked one
        /// by one.
        /// </summary>
        public void ValidaCapas(DataTable data, double ValorAsegurable)
        {
            List<Capa> capas = new List<Capa>();
            List<string> capasespeciales = new List<string>();
            
            foreach (DataRow row in data.Rows)
            {
                // These column checks guard the optional cell reads below. Indexing a DataRow by a
                // column the table lacks throws, so each optional cell is read only after its name
                // is found in capasespeciales.
                if (data.Columns.IndexOf("CP")!=-1) { capasespeciales.Add("CP"); }
                if (data.Columns.IndexOf("1X") != -1) { capasespeciales.Add("1X"); }
                if (data.Columns.IndexOf("2X") != -1) { capasespeciales.Add("2X"); }
                if (data.Columns.IndexOf("FAC") != -1) { capasespeciales.Add("FAC"); }
                // NumeroPoliza, NumeroCapa, Retencion, Coaseguro and LimiteMaximo are read without
                // a column check, so a table missing any of them throws. A non-empty cell that
                // double.Parse cannot read under the current culture throws FormatException
                // instead of adding a finding.
                capas.Add(new Capa()
                {
                    NumeroPoliza = row["NumeroPoliza"]?.ToString(),
                    NumeroCapa = row["NumeroCapa"]?.ToString(),
                    Retencion = row["Retencion"] != null && !row["Retencion"].Equals(DBNull.Value) && !row["Retencion"].Equals("") ? double.Parse(row["Retencion"].ToString()) : null,
                    Coaseguro = row["Coaseguro"]!=null && !row["Coaseguro"].Equals(DBNull.Value) && !row["Coaseguro"].Equals("") ? double.Parse(row["Coaseguro"].ToString()) : null,
                    LimiteMaximo = row["LimiteMaximo"]!=null && !row["LimiteMaximo"].Equals(DBNull.Value) && !row["LimiteMaximo"].Equals("") ? double.Parse(row["LimiteMaximo"].ToString()) : null,
                    CP = capasespeciales.Contains("CP") && row["CP"]!=null && !row["CP"].Equals(DBNull.Value) && !row["CP"].Equals("") ? double.Parse(row["CP"].ToString()) : null,
                    X1 = capasespeciales.Contains("1X") && row["1X"] != null && !row["1X"].Equals(DBNull.Value) && !row["1X"].Equals("") ? double.Parse(row["1X"].ToString()) : null,
                    X2 = capasespeciales.Contains("2X") && row["2X"]!=null && !row["2X"].Equals(DBNull.Value) && !row["2X"].Equals("") ? double.Parse(row["2X"].ToString()) : null,
                    FAC = capasespeciales.Contains("FAC") && row["FAC"]!=null && !row["FAC"].Equals(DBNull.Value) && !row["FAC"].Equals("") ? double.Parse(row["FAC"].ToString()) : null,
                });
            }

            // This sorts the layers in ascending order of LimiteMaximo, and layers with a null
            // limit sort first. Everything below depends on this order: in an AGRUPADA policy the
            // layer with the lowest limit is taken as the deductible.
            capas = capas.OrderBy((i) => i.LimiteMaximo).ToList();

            // An empty table makes First throw InvalidOperationException, so this method needs at
            // least one row.
            var first = capas.First();

            // The policy type comes only from the first layer after sorting. If that layer has a
            // Retencion, the policy is treated as SEMIAGRUPADA and no layer is taken as a deductible.
            TIPO_POLIZA tipo = TIPO_POLIZA.AGRUPADA;
            if (first.Retencion != null)
            {
                tipo = TIPO_POLIZA.SEMIAGRUPADA;
            }

            // Stays 0 for SEMIAGRUPADA policies, where no deductible layer is removed.
            double limiteMaxDeducible = 0;

            if (tipo == TIPO_POLIZA.AGRUPADA)
            {
                // The deductible layer is still checked for its policy and layer numbers before it
                // is set aside.
                if (string.IsNullOrEmpty(first.NumeroPoliza))
                {
                    fields.Add(new FieldValidator("NumeroPoliza", "El campo se encuentra vacío.", RVALIDACION.ERROR));
                }
                if (string.IsNullOrEmpty(first.NumeroCapa))
                {
                    fields.Add(new FieldValidator("NumeroCapa", string.Format("El campo se encuentra vacío, Póliza {0}.", first.NumeroPoliza), RVALIDACION.ERROR));
                }
                // A comparison with a null limit is false. A deductible layer with no LimiteMaximo
                // therefore passes here, and the deductible becomes 0 through the ?? below.
                if (first.LimiteMaximo > ValorAsegurable)
                {
                    fields.Add(new FieldValidator("Capa0", "El deducible no puede ser mayor al Valor Asegurable de la Póliza.", RVALIDACION.ERROR));
                    // Returning here skips the checks of every remaining layer, so a deductible
                    // above the insured value is the last finding this call adds.
                    return;
                }
                else
                {
                    limiteMaxDeducible = first.LimiteMaximo ?? 0;
                }
                // After the removal, index 0 in the loop is the first layer above the deductible,
                // and the strictly-above check below relies on that.
                capas.Remove(first);
            }
            

            // For SEMIAGRUPADA policies every layer, including the lowest, goes through this loop.
            for (int i = 0; i < capas.Count; i++)
            {
                Capa capa = capas[i];

                if (string.IsNullOrEmpty(capa.NumeroPoliza))
                {
                    fields.Add(new FieldValidator("NumeroPoliza", "El campo se encuentra vacío.", RVALIDACION.ERROR));
                }

                if (string.IsNullOrEmpty(capa.NumeroCapa))
                {
                    fields.Add(new FieldValidator("NumeroCapa", string.Format("El campo se encuentra vacío, Póliza {0}.", capa.NumeroPoliza), RVALIDACION.ERROR));
                }
                // Coaseguro is required only for AGRUPADA policies, and it must lie in 0..100
                // inclusive.
                if (tipo == TIPO_POLIZA.AGRUPADA)
                {
                    if (capa.Coaseguro == null)
                    {
                        fields.Add(new FieldValidator("Coaseguro", string.Format("El campo Coaseguro se encuentra vacío, Póliza {0}.", capa.NumeroPoliza), RVALIDACION.ERROR));
                    }
                    else
                    {
                        if (capa.Coaseguro < 0 || capa.Coaseguro > 100)
                        {
                            fields.Add(new FieldValidator("Coaseguro", string.Format("El valor del campo Coaseguro no puede ser menor a 0 o mayor a 100, Póliza {0},Capa {1}.", capa.NumeroPoliza, capa.NumeroCapa), RVALIDACION.ERROR));
                        }
                    }
                }
                

                // Retencion is required for every remaining layer in both policy types and must
                // lie in 0..100 inclusive. For example, 100 passes and 100.5 is flagged.
                if (capa.Retencion == null)
                {
                    fields.Add(new FieldValidator("Retencion", string.Format("El campo se encuentra vacío, Póliza {0}.", capa.NumeroPoliza), RVALIDACION.ERROR));
                }
                else
                {
                    if (capa.Retencion < 0 || capa.Retencion > 100)
                    {
                        fields.Add(new FieldValidator("Retencion", string.Format("El valor del campo no puede ser menor a 0 o mayor a 100, Póliza {0},Capa {1}.", capa.NumeroPoliza, capa.NumeroCapa), RVALIDACION.ERROR));
                    }
                }

                // In an AGRUPADA policy the first layer's limit must be strictly above the
                // deductible. For example, with a deductible of 500, a first layer of 500 is
                // flagged and a first layer of 501 passes.
                if (i == 0 && tipo == TIPO_POLIZA.AGRUPADA)
                {
                    // A null limit compares as false, so it is not flagged here.
                    if (capa.LimiteMaximo <= limiteMaxDeducible)
                    {
                        fields.Add(new FieldValidator("LimiteMaximo", string.Format("El Límite Máximo de la capa no puede ser igual o menor al deducible, Póliza {0}, Capa {1}.", capa.NumeroPoliza, capa.NumeroCapa), RVALIDACION.ERROR));
                    }
                }

                if (i < capas.Count - 1)
                {
                    if (capa.LimiteMaximo > capas[i + 1].LimiteMaximo)
                    {
                        fields.Add(new FieldValidator("LimiteMaximo", string.Format("El Límite Máximo de la capa no puede ser igual o mayor Limite Máximo de la siguiente capa., Póliza Póliza {0}, Capa {1}.", capa.NumeroPoliza, capa.NumeroCapa), RVALIDACION.ERROR));
                    }
                }
                // Only a limit strictly above the insured value is flagged. With an insured value
                // of 1,000,000, a limit of 1,000,000 passes and 1,000,001 is flagged. A null limit
                // is never flagged.
                if (capa.LimiteMaximo > ValorAsegurable)
                {
                    fields.Add(new FieldValidator("LimiteMaximo", string.Format("El Límite Máximo de la capa no puede ser igual o menor al Valor Asegurable de la Póliza, Póliza Póliza {0}, Capa {1}.", capa.NumeroPoliza, capa.NumeroCapa), RVALIDACION.ERROR));
                }
            }
        }

        /// <summary>
        /// Sums the four insured-value columns and checks that each is present and parses with
        /// double.TryParse. For example, 1000, 500, an empty cell and 200 give 1700 and one
        /// "required" finding. When _typeAccess.Capas is false, it also checks retention and the
        /// first-risk limits.
        /// </summary>
        public double ValidaFinanciero(DbDataReader data, int numReg)
        {
            double valorasegurable = 0;
            // ToString on a DBNull cell gives empty text, so database nulls fall into this
            // required branch too.
            if (string.IsNullOrEmpty(data["INM_VALOR_ASEGURABLE"].ToString()))
            {
                fields.Add(new FieldValidator("INM_VALOR_ASEGURABLE", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
            }
            else
            {
                if (double.TryParse(data["INM_VALOR_ASEGURABLE"].ToString(), out double inmvalor))
                {
                    valorasegurable += inmvalor;
                }
                else
                {
                    fields.Add(new FieldValidator("INM_VALOR_ASEGURABLE", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }

            if (string.IsNullOrEmpty(data["CONT_VALOR_ASEGURABLE"].ToString()))
            {
                fields.Add(new FieldValidator("CONT_VALOR_ASEGURABLE", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
            }
            else
            {
                if (double.TryParse(data["CONT_VALOR_ASEGURABLE"].ToString(), out double contvalor))
                {
                    valorasegurable += contvalor;
                }
                else
                {
                    fields.Add(new FieldValidator("CONT_VALOR_ASEGURABLE", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }

            if (string.IsNullOrEmpty(data["CONVENIO_VALOR_ASEGURABLE"].ToString()))
            {
                fields.Add(new FieldValidator("CONVENIO_VALOR_ASEGURABLE", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
            }
            else
            {
                if (double.TryParse(data["CONVENIO_VALOR_ASEGURABLE"].ToString(), out double convvalor))
                {
                    valorasegurable += convvalor;
                }
                else
                {
                    fields.Add(new FieldValidator("CONVENIO_VALOR_ASEGURABLE", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }

            if (string.IsNullOrEmpty(data["CONSEC_VALOR_ASEGURABLE"].ToString()))
            {
                fields.Add(new FieldValidator("CONSEC_VALOR_ASEGURABLE", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
            }
            else
            {
                if (double.TryParse(data["CONSEC_VALOR_ASEGURABLE"].ToString(), out double consvalor))
                {
                    valorasegurable += consvalor;
                }
                else
                {
                    fields.Add(new FieldValidator("CONSEC_VALOR_ASEGURABLE", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }

            // For layered imports these per-record retention and first-risk checks are skipped.
            if (!_typeAccess.Capas)
            {
                // PORCENTAJE_RETENCION is only checked for presence here, not for format or range.
                if (string.IsNullOrEmpty(data["PORCENTAJE_RETENCION"].ToString()))
                {
                    fields.Add(new FieldValidator("PORCENTAJE_RETENCION", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
                }

                if (string.IsNullOrEmpty(data["TIPO_PRIMER_RIESGO"].ToString()))
                {
                    fields.Add(new FieldValidator("TIPO_PRIMER_RIESGO", "El campo de tipo primer riesgo se encuentra", numReg, RVALIDACION.ERROR));
                }
                else
                {
                    string tipoprimerriesgo = data["TIPO_PRIMER_RIESGO"].ToString();

                    // TIPO_PRIMER_RIESGO must be exactly four characters. Each position stands for
                    // one value, in this order: building, contents, consequential and agreement.
                    if (tipoprimerriesgo.Length != 4)
                    {
                        // For example, "A01" and "00000" both get this finding, and no limit is
                        // compared.
                        fields.Add(new FieldValidator("TIPO_PRIMER_RIESGO", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                    }
                    else
                    {
                        // A '0' in a position means that value's limit must not exceed its insured
                        // value. The check runs only if the insured value parsed. For example,
                        // "0100" checks building, consequential and agreement, but not contents.
                        if (tipoprimerriesgo.ElementAt(0) == '0' && double.TryParse(data["INM_VALOR_ASEGURABLE"].ToString(), out double inmvalor))
                        {
                            // The insured value is parsed again above rather than reused. If it
                            // failed to parse, this block is skipped and only the earlier format
                            // finding stands. When the position is '0', an empty or non-numeric
                            // limit gets the format finding.
                            if (double.TryParse(data["INM_LIMITE_MAXIMO"].ToString(), out double inmlimite))
                            {
                                // Equal values pass; only a limit above the insured value is
                                // flagged, for example a limit of 1200 against a value of 1000.
                                if (inmlimite > inmvalor)
                                {
                                    fields.Add(new FieldValidator("INM_LIMITE_MAXIMO", string.Format("El limite máximo ({0}) no pueder ser mayor al asegurable ({1}).", inmlimite, inmvalor), numReg, RVALIDACION.ERROR));
                                }
                            }
                            else
                            {
                                fields.Add(new FieldValidator("INM_LIMITE_MAXIMO", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                            }
                            
                        }

                        if (tipoprimerriesgo.ElementAt(1) == '0' && double.TryParse(data["CONT_VALOR_ASEGURABLE"].ToString(), out double contvalor))
                        {
                            if (double.TryParse(data["CONT_LIMITE_MAXIMO"].ToString(), out double contlimite))
                            {
                                if (contlimite> contvalor)
                                {
                                    fields.Add(new FieldValidator("CONT_LIMITE_MAXIMO", string.Format("El limite máximo ({0}) no pueder ser mayor al asegurable ({1}).", contlimite, contvalor), numReg, RVALIDACION.ERROR));
                                }
                            }
                            else
                            {
                                fields.Add(new FieldValidator("CONT_LIMITE_MAXIMO", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                            }
                        }

                        // The positions are read out of index order: index 3 drives CONVENIO here,
                        // and index 2 drives CONSEC below.
                        if (tipoprimerriesgo.ElementAt(3) == '0' && double.TryParse(data["CONVENIO_VALOR_ASEGURABLE"].ToString(), out double convvalor))
                        {
                            if (double.TryParse(data["CONVENIO_LIMITE_MAXIMO"].ToString(), out double convlimite))
                            {
                                if (convlimite> convvalor)
                                {
                                    fields.Add(new FieldValidator("CONVENIO_LIMITE_MAXIMO", string.Format("El limite máximo ({0}) no pueder ser mayor al asegurable ({1}).", convlimite, convvalor), numReg, RVALIDACION.ERROR));
                                }
                            }
                            else
                            {
                                fields.Add(new FieldValidator("CONVENIO_LIMITE_MAXIMO", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                            }
                        }

                        if (tipoprimerriesgo.ElementAt(2) == '0' && double.TryParse(data["CONSEC_VALOR_ASEGURABLE"].ToString(), out double consvalor))
                        {
                            if (double.TryParse(data["CONSEC_LIMITE_MAXIMO"].ToString(), out double conslimite))
                            {
                                if (conslimite> consvalor)
                                {
                                    fields.Add(new FieldValidator("CONSEC_LIMITE_MAXIMO", string.Format("El limite máximo ({0}) no pueder ser mayor al asegurable ({1}).", conslimite, consvalor), numReg, RVALIDACION.ERROR));
                                }
                            }
                            else
                            {
                                fields.Add(new FieldValidator("CONSEC_LIMITE_MAXIMO", "El formato del campo es incorrecto.", numReg, RVALIDACION.ERROR));
                            }
                        }
                    }
                }
            }
            return valorasegurable;
        }

        /// <summary>
        /// Checks the country, elevation and coordinates of one record. REGION in the configuration
        /// is the list of allowed integer country codes.
        /// </summary>
        public void ValidaLocalizacion(DbDataReader data, int numReg)
        {
            //Validaciones de region
            if (ConfigManager.GetConfig().REGION.Length != 1)
            {
                if (string.IsNullOrEmpty(data["CLAVE_PAIS"].ToString()))
                {
                    fields.Add(new FieldValidator("CLAVE_PAIS", "El campo es obligatorio", numReg, RVALIDACION.ERROR));
                }
            }
            else
            {
                if (string.IsNullOrEmpty(data["CLAVE_PAIS"].ToString()))
                {
                    fields.Add(new FieldValidator("CLAVE_PAIS", "El campo es obligatorio", numReg, RVALIDACION.ERROR));
                }
            }

            // SOBREELEVACION_DESPLANTE is optional and is checked only for HIDRO or AMBOS. When
            // present it must be a number in -10..10 inclusive, so -10 and 10 pass and 10.5 is
            // flagged.
            if (_typeAccess.Ramo == RAMO.HIDRO || _typeAccess.Ramo == RAMO.AMBOS)
            {
                if (!string.IsNullOrEmpty(data["SOBREELEVACION_DESPLANTE"].ToString()))
                {
                    if (double.TryParse(data["SOBREELEVACION_DESPLANTE"].ToString(), out double sobre))
                    {
                        if (sobre < -10 || sobre > 10)
                        {
                            fields.Add(new FieldValidator("SOBREELEVACION_DESPLANTE", "El campo no puede ser menor a -10 o mayor a 10.", numReg, RVALIDACION.ERROR));
                        }
                    }
                    else
                    {
                        fields.Add(new FieldValidator("SOBREELEVACION_DESPLANTE", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
                    }
                }
            }

            // The country code must parse as an integer and be in the configured REGION list, and
            // the finding lists the allowed codes joined with commas. For example, with REGION
            // holding 1 and 2, "3" is flagged with the text "1,2".
            if (!string.IsNullOrEmpty(data["CLAVE_PAIS"].ToString()))
            {
                if (int.TryParse(data["CLAVE_PAIS"].ToString(), out int pais))
                {
                    if (!ConfigManager.GetConfig().REGION.Contains(pais))
                    {
                        fields.Add(new FieldValidator("CLAVE_PAIS", string.Format("El valor es incorrecto. Valores correctos: {0}.", string.Join(",", ConfigManager.GetConfig().REGION)), numReg, RVALIDACION.ERROR));
                    }
                }
                else
                {
                    fields.Add(new FieldValidator("CLAVE_PAIS", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }
            
            // The coordinates are treated as a pair. If either LONGITUD or LATITUD is empty,
            // CODIGO_LOCALIZACION must be present instead; when both coordinates are present, that
            // code is not checked.
            if (string.IsNullOrEmpty(data["LONGITUD"].ToString()) || string.IsNullOrEmpty(data["LATITUD"].ToString()))
            {
                if (string.IsNullOrEmpty(data["CODIGO_LOCALIZACION"].ToString()))
                {
                    fields.Add(new FieldValidator("CODIGO_LOCALIZACION", "El campo se encuentra vacío. Imposible de asignar coordendas.", numReg, RVALIDACION.ERROR));
                }
            }
        }

        /// <summary>
        /// Checks only that the three structural fields are present; their values are not parsed
        /// here.
        /// </summary>
        public void ValidaEstructura(DbDataReader data,int numReg)
        {
            if (string.IsNullOrEmpty(data["USO_INMUEBLE"].ToString()))
            {
                fields.Add(new FieldValidator("USO_INMUEBLE", "El campo es obligatorio", numReg, RVALIDACION.ERROR));
            }
            if (string.IsNullOrEmpty(data["TIPO_CONSTRUCCION"].ToString()))
            {
                fields.Add(new FieldValidator("TIPO_CONSTRUCCION", "El campo es obligatorio", numReg, RVALIDACION.ERROR));
            }
            if (string.IsNullOrEmpty(data["NUM_PISOS"].ToString()))
            {
                fields.Add(new FieldValidator("NUM_PISOS", "El campo es obligatorio", numReg, RVALIDACION.ERROR));
            }
        }

        public void ValidaGeneral(DbDataReader data, int numReg)
        {
            //Validaciones Generales

            if (string.IsNullOrEmpty(data["NUM_POLIZA"].ToString()))
            {
                fields.Add(new FieldValidator("NUM_POLIZA", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
            }
            else if (data["NUM_POLIZA"].ToString().Length > 250)
            {
                // A policy number of 250 characters passes, and one of 251 characters is flagged.
                fields.Add(new FieldValidator("NUM_POLIZA", string.Format("La longitud máxima válida de caracteres es de {0}.", 250), numReg, RVALIDACION.ERROR));
            }

            if (string.IsNullOrEmpty(data["RAMO"].ToString()))
            {
                // RAMO must match SISMO, HIDRO or AMBOS exactly, so case matters and "sismo" is
                // flagged. This is the record's own value, separate from the _typeAccess.Ramo that
                // gates other checks.
                fields.Add(new FieldValidator("RAMO", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
            }
            else if(data["RAMO"].ToString() != "SISMO" && data["RAMO"].ToString() != "HIDRO" && data["RAMO"].ToString() != "AMBOS")
            {
                fields.Add(new FieldValidator("RAMO", string.Format("El valor ingresado en el campo RAMO es inválido.", 250), numReg, RVALIDACION.ERROR));
            }

            if (!_typeAccess.Capas)
            {
                // Dates are checked only for non-layered imports. Each failure returns at once, so
                // at most one date finding is added per record.
                if (string.IsNullOrEmpty(data["FECHA_INICIO"].ToString()))
                {
                    fields.Add(new FieldValidator("FECHA_INICIO", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
                    return;
                }
                else if (string.IsNullOrEmpty(data["FECHA_FIN"].ToString()))
                {
                    fields.Add(new FieldValidator("FECHA_FIN", "El campo es obligatorio.", numReg, RVALIDACION.ERROR));
                    return;
                }
                // Both dates are parsed with the default UI culture for new threads and adjusted
                // to UTC before they are compared. If no such default has been set, that provider
                // is null and parsing uses the current culture.
                if (DateTime.TryParse(data["FECHA_INICIO"].ToString(), System.Globalization.CultureInfo.DefaultThreadCurrentUICulture, DateTimeStyles.AdjustToUniversal, out var fechainicio))
                {
                    if (DateTime.TryParse(data["FECHA_FIN"].ToString(), System.Globalization.CultureInfo.DefaultThreadCurrentUICulture, DateTimeStyles.AdjustToUniversal, out var fechafin))
                    {
                        if (fechafin < fechainicio)
                        {
                            fields.Add(new FieldValidator("FECHA_FIN", "El campo FECHA_FIN no puede ser menor al campo FECHA_INICIO.", numReg, RVALIDACION.ERROR));
                            return;
                        }
                        else if (fechainicio >= fechafin)
                        {
                            // This branch is reached only when the two dates are equal, because an
                            // earlier end was caught above. Identical start and end values land
                            // here.
                            fields.Add(new FieldValidator("FECHA_INICIO", "El campo FECHA_INICIO no puede ser mayor o igual al campo FECHA_FIN.", numReg, RVALIDACION.ERROR));
                            return;
                        }
                    }
                    else
                    {
                        fields.Add(new FieldValidator("FECHA_FIN", "El campo no tiene un formato correcto.", numReg, RVALIDACION.ERROR));
                        return;
                    }
                }
                else
                {
                    fields.Add(new FieldValidator("FECHA_INICIO", "El campo no tiene un formato correcto.", numReg, RVALIDACION.ERROR));
                }
            }
        }

        public void OpcionalesSismo(DbDataReader data, int numReg)
        {
        }

        /// <summary>
        /// Checks the optional HIDRO building attributes of one record. Each attribute is optional
        /// unless stated, and DBNull or empty text counts as absent.
        /// </summary>
        public void OpcionalesHidro(DbDataReader data, int numReg)
        {
            // pisos stays 0 when NUM_PISOS is empty or not an integer, so any valid PISO then also
            // fails the floor-exists check. For example, NUM_PISOS "abc" with PISO 3 gives
            // findings for both fields.
            int pisos = 0;

            if (string.IsNullOrEmpty(data["NUM_PISOS"].ToString()))
            {
                fields.Add(new FieldValidator("NUM_PISOS", "El campo es obligatorio", numReg, RVALIDACION.ERROR));
            }
            else if (int.TryParse(data["NUM_PISOS"].ToString(), out pisos))
            {
                // The range is 1..57 inclusive, so 57 passes and 58 is flagged.
                if (pisos < 1 || pisos > 57)
                {
                    fields.Add(new FieldValidator("NUM_PISOS", "El campo no puede ser menor a 1 o mayor a 57.", numReg, RVALIDACION.ERROR));
                }
            }
            else
            {
                fields.Add(new FieldValidator("NUM_PISOS", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
            }

            if (!string.IsNullOrEmpty(data["PISO"].ToString()))
            {
                // PISO parses as a double, so a fractional value is accepted within range. A floor
                // above NUM_PISOS is flagged even when it lies within 1..57, for example PISO 10
                // with NUM_PISOS 8.
                if (double.TryParse(data["PISO"].ToString(), out double pisodouble))
                {
                    if (pisodouble < 1 || pisodouble > 57)
                    {
                        fields.Add(new FieldValidator("PISO", "El campo no puede ser menor a 1 o mayor a 57.", numReg, RVALIDACION.ERROR));
                    }

                    if (pisodouble > pisos)
                    {
                        fields.Add(new FieldValidator("PISO", "El piso no existe, revise que este sea menor o igual al campo NUM_PISOS.", numReg, RVALIDACION.ERROR));
                    }
                }
                else
                {
                    fields.Add(new FieldValidator("PISO", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }

            // TIPO_CUBIERTA is required and must be an integer from 1 to 4. FORMA_CUBIERTA below
            // is optional, with a range of 1 to 5.
            if (string.IsNullOrEmpty(data["TIPO_CUBIERTA"].ToString()))
            {
                fields.Add(new FieldValidator("TIPO_CUBIERTA", "El campo es obligatorio", numReg, RVALIDACION.ERROR));
            }
            else
            {
                if (int.TryParse(data["TIPO_CUBIERTA"].ToString(), out int tipocubierta))
                {
                    if (tipocubierta < 1 || tipocubierta > 4)
                    {
                        fields.Add(new FieldValidator("TIPO_CUBIERTA", "El campo no puede ser menor a 1 o mayor a 4.", numReg, RVALIDACION.ERROR));
                    }
                }
                else
                {
                    fields.Add(new FieldValidator("TIPO_CUBIERTA", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }

            if (!string.IsNullOrEmpty(data["FORMA_CUBIERTA"].ToString()))
            {
                if (int.TryParse(data["FORMA_CUBIERTA"].ToString(), out int formacubierta))
                {
                    if (formacubierta < 1 || formacubierta > 5)
                    {
                        fields.Add(new FieldValidator("FORMA_CUBIERTA", "El campo no puede ser menor a 1 o mayor a 5.", numReg, RVALIDACION.ERROR));
                    }
                }
                else
                {
                    fields.Add(new FieldValidator("FORMA_CUBIERTA", "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }

            // Each helper skips empty cells and flags values that are not integers. HIDRO1 accepts
            // 1 or 2, while HIDRO2 and HIDRO3 accept 1 to 4.
            ValidaOpcionalTipoHIDRO3("IRRE_PLANTA", data, numReg);
            ValidaOpcionalTipoHIDRO1("OBJETOS_CERCA", data, numReg);
            ValidaOpcionalTipoHIDRO1("AZOTEA", data, numReg);
            ValidaOpcionalTipoHIDRO3("TAMAÑO_CRISTAL", data, numReg);
            ValidaOpcionalTipoHIDRO3("TIPO_VENTANAS", data, numReg);
            ValidaOpcionalTipoHIDRO2("TIPO_DOMOS", data, numReg);
            ValidaOpcionalTipoHIDRO3("SOPORTE_VENTANA", data, numReg);
            ValidaOpcionalTipoHIDRO3("PORCENTAJE_CRISTAL_FACHADAS", data, numReg);
            ValidaOpcionalTipoHIDRO2("PORCENTAJE_DOMOS", data, numReg);
            ValidaOpcionalTipoHIDRO2("OTROS_FACHADA", data, numReg);
            ValidaOpcionalTipoHIDRO2("MUROS_CONTENCION", data, numReg);

        }

        private void ValidaOpcionalTipoHIDRO1(string Nombrecampo, DbDataReader data, int numReg)
        {
            if (!string.IsNullOrEmpty(data[Nombrecampo].ToString()))
            {
                if (int.TryParse(data[Nombrecampo].ToString(), out int campo))
                {
                    if (campo < 1 || campo > 2)
                    {
                        fields.Add(new FieldValidator(Nombrecampo, "El valor del campo debe ser 0 ó 1.", numReg, RVALIDACION.ERROR));
                        return;
                    }
                }
                else
                {
                    fields.Add(new FieldValidator(Nombrecampo, "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }
        }

        private void ValidaOpcionalTipoHIDRO2(string Nombrecampo, DbDataReader data, int numReg)
        {
            if (!string.IsNullOrEmpty(data[Nombrecampo].ToString()))
            {
                if (int.TryParse(data[Nombrecampo].ToString(), out int campo))
                {
                    if (campo < 1 || campo > 4)
                    {
                        fields.Add(new FieldValidator(Nombrecampo, "El valor del campo debe ser 0 ó 1.", numReg, RVALIDACION.ERROR));
                        return;
                    }
                }
                else
                {
                    fields.Add(new FieldValidator(Nombrecampo, "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }
        }

        private void ValidaOpcionalTipoHIDRO3(string Nombrecampo, DbDataReader data, int numReg)
        {
            if (!string.IsNullOrEmpty(data[Nombrecampo].ToString()))
            {
                if (int.TryParse(data[Nombrecampo].ToString(), out int campo))
                {
                    if (campo < 1 || campo > 4)
                    {
                        fields.Add(new FieldValidator(Nombrecampo, "El valor del campo debe ser 0 ó 1.", numReg, RVALIDACION.ERROR));
                        return;
                    }
                }
                else
                {
                    fields.Add(new FieldValidator(Nombrecampo, "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }
        }

        /// <summary>
        /// An empty cell passes. Otherwise the value must parse as a double in 0..100 inclusive, so
        /// 0 and 100 pass and 100.5 or -1 is flagged. ValidaEspeciales uses this for CP, 1X, 2X and
        /// FAC.
        /// </summary>
        private void ValidaPorcentaje(string Nombrecampo, DbDataReader data, int numReg)
        {
            if (!string.IsNullOrEmpty(data[Nombrecampo].ToString()))
            {
                if (double.TryParse(data[Nombrecampo].ToString(), out double campo))
                {
                    if (campo < 0 || campo > 100)
                    {
                        fields.Add(new FieldValidator(Nombrecampo, "El valor del campo debe ser 0 ó 100.", numReg, RVALIDACION.ERROR));
                        return;
                    }
                }
                else
                {
                    fields.Add(new FieldValidator(Nombrecampo, "El valor es incorrecto.", numReg, RVALIDACION.ERROR));
                }
            }
        }
    }
}
