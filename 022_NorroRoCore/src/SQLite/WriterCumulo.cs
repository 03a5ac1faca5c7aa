/*
 * Turns policy, layer and item entities into one-row SQL insert statements for the accumulation
 * database and hands each one to WriterSQLite.WriteRow over the caller's connection. Every write
 * method follows the same pattern: it replaces the shared info and colu lists, pushes column/value
 * pairs through addInfoToList, joins both lists into an insert statement and sends it. Because
 * info and colu are instance fields, each row is built and written before the next method replaces
 * them. Only the overloads that take a DbConnection write rows. The other overloads, Close and the
 * spreadsheet ConfiguraDataBase throw NotImplementedException.
 */
using DocumentFormat.OpenXml.Packaging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data.Common;
using NorroRo.Database.Models.Entity;
using Microsoft.Extensions.Logging;
using Microsoft.Data.Sqlite;
using NorroRo.Common;
using NorroRo.Core.CoreCommon;

namespace NorroRo.Core.SQLite {
    /// <summary>
    /// Writes accumulation data to SQLite. A policy whose Ramo is AMBOS becomes two contracts,
    /// NumPoliza + "_S" and NumPoliza + "_H", and each is written with the same layers, dates and
    /// type.
    /// </summary>
    public class WriterCumulo : IWriterData {
        readonly ILogger logger;
        readonly WriterSQLite writerSQLite;
        /// <summary>
        /// These hold the one row being built. info keeps the quoted values and stays index-aligned
        /// with the column names in colu through addInfoToList. Every write method replaces both
        /// lists before it adds its first pair.
        /// </summary>
        List<string> info;
        List<string> colu;
        public WriterCumulo(ILogger _logger, WriterSQLite writerSQLite) {
            logger = _logger;
            this.writerSQLite = writerSQLite;
        }

        /// <summary>
        /// Hands schema setup to WriterSQLite.CreateDataBaseCumulo.
        /// </summary>
        public void ConfiguraDataBase(bool colectiva) { writerSQLite.CreateDataBaseCumulo(); }

        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, DbConnection dbConnection) {

            // Sorting by LimiteMaximo in ascending order makes index 0 the lowest layer, and both
            // the AGRUPADA Capa 0 row and the layer numbering depend on that. ToList returns a new
            // list, so the caller's collection keeps its own order.
            capas = capas.OrderBy(i => i.LimiteMaximo).ToList();
            var tableName = "TB_Capas";
            // An AMBOS policy gets each layer twice, once for "_S" and once for "_H", with
            // matching numbers and values.
            if (poliza.Ramo == RAMO.AMBOS) {
                for (int i = 0; i < capas.Count; i++) {
                    // On an AGRUPADA policy the lowest layer is written as "Capa 0" with only
                    // its limit. Retencion and Coaseguro are left out of that row.
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0) {
                        info = new List<string>();
                        colu = new List<string>();
                        addInfoToList("ID_CONTRATO", poliza.NumPoliza + "_S");
                        addInfoToList("NumeroCapa", "Capa " + i.ToString());
                        // LimiteMaximo.Value throws if the limit is null. The sort above puts null
                        // limits first, so an AGRUPADA layer without a limit fails on this first
                        // row.
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);

                        StringBuilder sql = new StringBuilder();
                        // Column names go in bare and values go in as addInfoToList formatted
                        // them, for example insert into TB_Capas
                        // (ID_CONTRATO,NumeroCapa,LimiteMaximo) values ("P1_S","Capa 0","500");
                        sql.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                        // The as cast gives null when the connection is not a SqliteConnection,
                        // and WriteRow then receives that null.
                        writerSQLite.WriteRow(sql.ToString(), dbConnection as SqliteConnection);

                        // The lists are replaced, not cleared, before the "_H" row, so none of the
                        // "_S" pairs carry over into it.
                        info = new List<string>();
                        colu = new List<string>();
                        addInfoToList("ID_CONTRATO", poliza.NumPoliza + "_H");
                        addInfoToList("NumeroCapa", "Capa " + i.ToString());
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        sql = new StringBuilder();
                        sql.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                        writerSQLite.WriteRow(sql.ToString(), dbConnection as SqliteConnection);
                    }
                    else {
                        info = new List<string>();
                        colu = new List<string>();
                        addInfoToList("ID_CONTRATO", poliza.NumPoliza + "_S");
                        // SEMIAGRUPADA numbering starts at "Capa 1" because it has no layer 0.
                        // AGRUPADA keeps the index, so its second-lowest layer is "Capa 1".
                        // Example: three SEMIAGRUPADA layers become Capa 1, 2 and 3.
                        addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i).ToString());
                        // Retencion.Value throws on a null retention for every layer that reaches
                        // this branch. On AGRUPADA that is every layer after the lowest.
                        addInfoToList("Retencion", capas.ElementAt(i).Retencion.Value);
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        // Coaseguro is read only for AGRUPADA, so other types may leave it
                        // null.
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA) addInfoToList("Coaseguro", capas.ElementAt(i).Coaseguro.Value);

                        StringBuilder sql = new StringBuilder();
                        sql.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                        writerSQLite.WriteRow(sql.ToString(), dbConnection as SqliteConnection);

                        info = new List<string>();
                        colu = new List<string>();
                        addInfoToList("ID_CONTRATO", poliza.NumPoliza + "_H");
                        addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i).ToString());
                        addInfoToList("Retencion", capas.ElementAt(i).Retencion.Value);
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA) addInfoToList("Coaseguro", capas.ElementAt(i).Coaseguro.Value);
                        sql = new StringBuilder();
                        sql.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                        writerSQLite.WriteRow(sql.ToString(), dbConnection as SqliteConnection);
                    }
                }
            }
            else {
                // Policies that are not AMBOS use the same layer rules, but write one row under
                // the plain NumPoliza.
                for (int i = 0; i < capas.Count; i++) {
                    // This is the same lowest-layer case for AGRUPADA, written once under the
                    // unsuffixed NumPoliza.
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0) {
                        info = new List<string>();
                        colu = new List<string>();
                        addInfoToList("ID_CONTRATO", poliza.NumPoliza);
                        addInfoToList("NumeroCapa", "Capa " + i.ToString());
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        var sql = new StringBuilder();
                        sql.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                        writerSQLite.WriteRow(sql.ToString(), dbConnection as SqliteConnection);
                    }
                    else {
                        info = new List<string>();
                        colu = new List<string>();
                        addInfoToList("ID_CONTRATO", poliza.NumPoliza);
                        // For three AGRUPADA layers this gives Capa 0 (limit only), Capa 1 and
                        // Capa 2. A type that is neither AGRUPADA nor SEMIAGRUPADA also keeps
                        // zero-based numbers and gets no Coaseguro column.
                        addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i).ToString());
                        addInfoToList("Retencion", capas.ElementAt(i).Retencion.Value);
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA) addInfoToList("Coaseguro", capas.ElementAt(i).Coaseguro.Value);
                        var sql = new StringBuilder();
                        sql.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                        writerSQLite.WriteRow(sql.ToString(), dbConnection as SqliteConnection);
                    }
                }
            }
        }

        /// <summary>
        /// Escribe los datos generales de la poliza en la tabla TB_DatosGenerales
        /// </summary>
        /// <param name="poliza">Poliza a escribir</param>
        /// <param name="dbConnection">Conexion a la base de datos</param>
        public void WriteTB_DatosGenerales(TB_Poliza poliza, DbConnection dbConnection) {
            var tableName = "TB_DatosGenerales";
            info = new List<string>();
            colu = new List<string>();

            // AMBOS splits into a SISMO row under "_S" and a HIDRO row under "_H". The Ramo column
            // stores the enum name that ToString produces.
            if (poliza.Ramo == RAMO.AMBOS) {
                addInfoToList("ID_CONTRATO", poliza.NumPoliza + "_S");
                addInfoToList("Tipo", poliza.TipoPoliza.ToString());
                // The custom format writes the time as text with a literal T between date and time
                // and no time-zone offset.
                addInfoToList("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("Ramo", RAMO.SISMO);
                var sql = new StringBuilder();
                sql.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                writerSQLite.WriteRow(sql.ToString(), dbConnection as SqliteConnection);
                info = new List<string>();
                colu = new List<string>();
                addInfoToList("ID_CONTRATO", poliza.NumPoliza + "_H");
                addInfoToList("Tipo", poliza.TipoPoliza.ToString());
                addInfoToList("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("Ramo", RAMO.HIDRO);
                sql = new StringBuilder();
                sql.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                writerSQLite.WriteRow(sql.ToString(), dbConnection as SqliteConnection);
            }
            else {
                addInfoToList("ID_CONTRATO", poliza.NumPoliza);
                addInfoToList("Tipo", poliza.TipoPoliza.ToString());
                addInfoToList("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                // A policy that is not AMBOS keeps its own Ramo value.
                addInfoToList("Ramo", poliza.Ramo);
                var sql = new StringBuilder();
                sql.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                writerSQLite.WriteRow(sql.ToString(), dbConnection as SqliteConnection);
            }
        }

        /// <summary>
        /// Escribe en la tabla TB_Incisos
        /// </summary>
        /// <param name="poliza">Poliza a la que pertenece el inciso</param>
        /// <param name="inciso">Inciso a escribir</param>
        /// <param name="numReg">Numero corrspondiente en el num registro</param>
        /// <param name="numPoliza">Numero de poliza a escribir</param>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, DbConnection dbConnection) {
            // Items are written to TB_Cumulos, not to a TB_Incisos table. The caller supplies
            // numPoliza, so it decides whether an AMBOS item goes to the "_S" or the "_H"
            // contract.
            var tableName = "TB_Cumulos";
            info = new List<string>();
            colu = new List<string>();

            addInfoToList("IDENTIFICADOR", inciso.Id);
            addInfoToList("NUM_REGISTRO", numReg);
            addInfoToList("ID_CONTRATO", numPoliza);
            addInfoToList("RAMO", inciso.RAMO);

            addInfoToList("INM_VALOR_ASEGURABLE", inciso.INM_VALOR_ASEGURABLE);
            addInfoToList("CONT_VALOR_ASEGURABLE", inciso.CONT_VALOR_ASEGURABLE);
            addInfoToList("CONSEC_VALOR_ASEGURABLE", inciso.CONSEC_VALOR_ASEGURABLE);
            addInfoToList("CONVENIO_VALOR_ASEGURABLE", inciso.CONVENIO_VALOR_ASEGURABLE);

            if (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA) {
                // COMB_DEDUCIBLE and COMB_COASEGURO are written only for SEMIAGRUPADA, and .Value
                // throws if either is null there.
                addInfoToList("DEDUCIBLE", inciso.COMB_DEDUCIBLE.Value);
                addInfoToList("COASEGURO", inciso.COMB_COASEGURO.Value);
            }
            addInfoToList("CLAVE_PAIS", inciso.CLAVE_PAIS);
            // A null TIPO_INMUEBLE_AMIS or TIPO_CONSTRUCCION drops that column from the statement,
            // so the table supplies its value. Other null fields are written as an empty quoted
            // value.
            if (inciso.TIPO_INMUEBLE_AMIS != null) addInfoToList("NUM_CUMULO", inciso.TIPO_INMUEBLE_AMIS);
            if (inciso.TIPO_CONSTRUCCION != null) addInfoToList("GIRO", inciso.TIPO_CONSTRUCCION);

            var sql = new StringBuilder();
            sql.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
            writerSQLite.WriteRow(sql.ToString(), dbConnection as SqliteConnection);
        }

        /// <summary>
        /// Writes one general-data row under the unsuffixed NumPoliza with a branch chosen by the
        /// caller. Unlike the overload above, it never splits AMBOS into two contracts.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, DbConnection dbConnection) {
            var tableName = "TB_DatosGenerales";
            info = new List<string>();
            colu = new List<string>();
            addInfoToList("ID_CONTRATO", poliza.NumPoliza);
            addInfoToList("Tipo", poliza.TipoPoliza.ToString());
            addInfoToList("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("Ramo", ramo);
            var sql = new StringBuilder();
            sql.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
            writerSQLite.WriteRow(sql.ToString(), dbConnection as SqliteConnection);
        }

        /// <summary>
        /// Only the overloads that take a DbConnection write rows. This overload and the three
        /// below throw, so every caller must pass a connection.
        /// </summary>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza) {
            throw new NotImplementedException();
        }

        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas) {
            throw new NotImplementedException();
        }

        public void WriteTB_DatosGenerales(TB_Poliza poliza) {
            throw new NotImplementedException();
        }

        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo) {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Adds the column name and the value's text wrapped in double quotes, with any inner
        /// quotes doubled, so ab"c becomes "ab""c". A null value becomes "" and numbers are written
        /// through ToString, so every value in the insert is quoted text.
        /// </summary>
        void addInfoToList(string key, object value) {
            colu.Add(key);
            info.Add(string.Format("\"{0}\"", value?.ToString().Replace("\"", "\"\"")));
        }

        /// <summary>
        /// Throws. Schema setup goes through the ConfiguraDataBase overload that takes only the
        /// bool.
        /// </summary>
        public void ConfiguraDataBase(bool colectiva, SpreadsheetDocument document) {
            throw new NotImplementedException();
        }

        public void Close() {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Adds no columns and returns at once.
        /// </summary>
        public void ConfigureAdditionalFields(DbConnection dbConnection) { }
    }
}
