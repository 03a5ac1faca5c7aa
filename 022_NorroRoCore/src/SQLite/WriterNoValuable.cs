/*
 * Writes RNV item rows into TB_RiesgosNoValuables through WriterSQLite. It builds each insert the
 * same way as the accumulation writer: it replaces the info and colu lists, adds quoted
 * column/value pairs, then joins them into a statement and sends it. ConfiguraDataBase sets up the
 * RNV schema. WriteTB_Incisos with a connection is the only member that writes rows, while the
 * layer, general-data, spreadsheet and Close members throw NotImplementedException.
 */
using DocumentFormat.OpenXml.Packaging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using NorroRo.Common;
using NorroRo.Database.Models.Entity;
using Microsoft.Extensions.Logging;
using Microsoft.Data.Sqlite;
using System.Data.Common;
using NorroRo.Core.CoreCommon;

namespace NorroRo.Core.SQLite {
    public class WriterNoValuable : IWriterData {
        readonly ILogger logger;
        readonly WriterSQLite writerSQLite;
        /// <summary>
        /// These hold the column names and quoted values of the one row being built.
        /// WriteTB_Incisos replaces both lists before it uses them.
        /// </summary>
        List<string> info;
        List<string> colu;

        public WriterNoValuable(ILogger _logger, WriterSQLite writerSQLite) {
            logger = _logger;
            this.writerSQLite = writerSQLite;
        }

        public void ConfiguraDataBase(bool colectiva) { writerSQLite.CreateDataBaseRNV(); }

        /// <summary>
        /// Escribe un inciso para la tabla en RNV
        /// </summary>
        /// <param name="poliza">Poliza a la que pertenece el inciso</param>
        /// <param name="inciso">Inciso de donde se escriben los datos</param>
        /// <param name="numReg">Registro que se escrbira</param>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, DbConnection dbConnection) {
            var tableName = "TB_RiesgosNoValuables";
            info = new List<string>();
            colu = new List<string>();
            addInfoToList("IDENTIFICADOR", inciso.Id);
            // A nonzero NUM_REGISTRO on the item takes precedence, and numReg is used only when it
            // is zero. For example, an item with 0 and numReg 7 writes 7, while an item with 12
            // writes 12.
            addInfoToList("NUM_REGISTRO", inciso.NUM_REGISTRO == 0 ? numReg : inciso.NUM_REGISTRO);
            addInfoToList("NUM_POLIZA", numPoliza);
            // Item fields go into columns with other names: NUM_PISOS into TIPO_RIESGO,
            // USO_INMUEBLE into DESCRIPCION, INM_VALOR_ASEGURABLE into SUMA_ASEGURADA and
            // CONT_VALOR_ASEGURABLE into PRIMA_EMITIDA.
            addInfoToList("TIPO_RIESGO", inciso.NUM_PISOS);
            addInfoToList("DESCRIPCION", inciso.USO_INMUEBLE);
            // Both dates are taken from the policy, so every item of one policy carries the same
            // period.
            addInfoToList("FECHA_INICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("FECHA_FIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("SUMA_ASEGURADA", inciso.INM_VALOR_ASEGURABLE);
            addInfoToList("PRIMA_EMITIDA", inciso.CONT_VALOR_ASEGURABLE);
            addInfoToList("FACTOR_RETENCION", inciso.PORCENTAJE_RETENCION);
            var sql = new StringBuilder();
            sql.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
            // A connection that is not a SqliteConnection reaches WriteRow as null.
            writerSQLite.WriteRow(sql.ToString(), dbConnection as SqliteConnection);
        }

        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza) {
            throw new NotImplementedException();
        }

        #region NA

        /// <summary>
        /// No funciona en RNV
        /// </summary>
        /// <param name="poliza">N/A</param>
        /// <param name="capas">N/A</param>
        /// <exception cref="NotImplementedException"></exception>
        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, DbConnection dbConnection) {
            // Every layer and general-data overload in this writer throws, whether or not it is
            // given a connection.
            throw new NotImplementedException("Función no valida para RNV");
        }

        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas) {
            throw new NotImplementedException();
        }

        /// <summary>
        /// No funciona en RNV
        /// </summary>
        /// <param name="poliza">N/A</param>
        /// <exception cref="NotImplementedException"></exception>
        public void WriteTB_DatosGenerales(TB_Poliza poliza, DbConnection dbConnection) { throw new NotImplementedException("Función no valida para RNV"); }

        public void WriteTB_DatosGenerales(TB_Poliza poliza) {
            throw new NotImplementedException();
        }

        /// <summary>
        /// No funciona en RNV
        /// </summary>
        /// <exception cref="NotImplementedException"></exception>
        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, DbConnection dbConnection) { throw new NotImplementedException("Función no valida para RNV"); }

        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo) {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Uses the same quoting as the accumulation writer: inner quotes are doubled and a null
        /// value becomes an empty quoted value.
        /// </summary>
        void addInfoToList(string key, object value) {
            colu.Add(key);
            info.Add(string.Format("\"{0}\"", value?.ToString().Replace("\"", "\"\"")));
        }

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
        #endregion
    }
}
