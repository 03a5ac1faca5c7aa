/*
 * Turns a policy, its layers and its insured items into SQLite rows by building one literal insert
 * statement per row and handing it to the shared WriterSQLite. Every write method follows the same
 * sequence: replace the shared info and colu lists, call addInfoToList once per column so names
 * and quoted values stay at matching positions, join both lists into an insert for a fixed table,
 * and pass the text with the connection to WriteRow. ConfiguraDataBase only delegates database
 * creation to that same WriterSQLite. Only the members that take a DbConnection do any work; the
 * spreadsheet and connectionless members throw NotSupportedException.
 */
using NorroRo.Common;
using NorroRo.Core.CoreCommon;
using NorroRo.Database.Models.Entity;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using DocumentFormat.OpenXml.Packaging;
using System.Data.Common;
using Microsoft.Extensions.Logging;
using Microsoft.Data.Sqlite;
using DocumentFormat.OpenXml;

namespace NorroRo.Core.SQLite
{
    /// <summary>
    /// Keeps the column and value lists of the row being built in fields, so an instance builds one
    /// row at a time and each write method must start by replacing both lists.
    /// </summary>
    public class WriterRegulatoriaSismo : IWriterData
    {
        private readonly ILogger logger;
        /// <summary>
        /// Receives database creation and each finished statement together with the connection;
        /// this class only builds the SQL text.
        /// </summary>
        private readonly WriterSQLite writerSQLite;

        /// <summary>
        /// Quoted value literals of the row being built, index-aligned with colu and replaced at
        /// the start of every row.
        /// </summary>
        private List<string> info;
        /// <summary>
        /// Column names of the row being built, in the same order as info.
        /// </summary>
        private List<string> colu;

        /// <summary>
        /// Both dependencies are stored as given, with no null check here.
        /// </summary>
        public WriterRegulatoriaSismo(ILogger _logger, WriterSQLite writerSQLite)
        {
            logger = _logger;
            this.writerSQLite = writerSQLite;
        }

        /// <summary>
        /// Passes the colectiva flag straight to CreateDataBaseRegulator; no SQL is built in this
        /// class for it.
        /// </summary>
        public void ConfiguraDataBase(bool colectiva)
        {
            writerSQLite.CreateDataBaseRegulator(colectiva);
        }

        // Se escribe en las capas
        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, DbConnection dbConnection)
        {
            // Sorts ascending by LimiteMaximo into a new list assigned to the parameter, so the
            // caller's collection keeps its order while the indexes below follow the sorted one.
            // Example for AGRUPADA with limits 500, 100, 300: rows become Capa 0 with limit 100,
            // then Capa 1 with 300 and Capa 2 with 500, both carrying retention and coinsurance;
            // for SEMIAGRUPADA the same input gives Capa 1, Capa 2, Capa 3.
            capas = capas.OrderBy(i => i.LimiteMaximo).ToList();

            string table = "TB_Capas";

            // An empty collection writes no rows.
            for (int i = 0; i < capas.Count; i++)
            {
                // For AGRUPADA policies the first layer after sorting is written as
                // "Capa 0" with only its limit, without retention or coinsurance.
                if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0)
                {
                    // Both lists are replaced per layer so no column from the previous layer's row
                    // carries into this one.
                    info = new List<string>();
                    colu = new List<string>();

                    addInfoToList("NumeroPoliza", poliza.NumPoliza);

                    addInfoToList("NumeroCapa", $"Capa {i}");

                    // .Value throws InvalidOperationException when the limit is null, which ends
                    // the loop with the earlier layers already passed to WriteRow.
                    addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);

                    StringBuilder query = new();

                    query.AppendFormat(
                        "insert into {0} ({1}) values ({2});",
                        table,
                        string.Join(",", colu),
                        string.Join(",", info)
                    );

                    // The as cast yields null when the connection is not a SqliteConnection, and
                    // that null is passed on to WriteRow unchanged.
                    writerSQLite.WriteRow(query.ToString(), dbConnection as SqliteConnection);
                }
                else
                {
                    info = new List<string>();
                    colu = new List<string>();

                    addInfoToList("NumeroPoliza", poliza.NumPoliza);

                    // SEMIAGRUPADA policies number their layers from "Capa 1", and every other
                    // type numbers them from "Capa 0".
                    addInfoToList("NumeroCapa", $"Capa {((poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA) ? i + 1 : i)}");

                    // Retencion, LimiteMaximo and, for AGRUPADA, Coaseguro all go through .Value,
                    // so a layer with any of them null throws before its row is written.
                    addInfoToList("Retencion", capas.ElementAt(i).Retencion.Value);

                    addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);

                    // Only AGRUPADA layers carry a Coaseguro column.
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                        addInfoToList("Coaseguro", capas.ElementAt(i).Coaseguro.Value);

                    StringBuilder query = new();

                    query.AppendFormat(
                        "insert into {0} ({1}) values ({2});",
                        table,
                        string.Join(",", colu),
                        string.Join(",", info)
                    );

                    writerSQLite.WriteRow(query.ToString(), dbConnection as SqliteConnection);
                }
            }
        }

        /// <summary>
        /// Writes the single general-data row of a policy, taking Ramo from the policy itself
        /// rather than from an argument.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza, DbConnection dbConnection)
        {

            string table = "TB_DatosGenerales";

            info = new List<string>();
            colu = new List<string>();

            addInfoToList("NumeroPoliza", poliza.NumPoliza);
            // The cast to int makes the column hold the enum's number rather than its member name.
            addInfoToList("TipoPoliza", (int)poliza.TipoPoliza);
            // Dates use a fixed pattern with a T separator, whole seconds and no offset.
            addInfoToList("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("Ramo", poliza.Ramo);

            StringBuilder query = new();

            query.AppendFormat(
                    "insert into {0} ({1}) values ({2});",
                    table,
                    string.Join(",", colu),
                    string.Join(",", info)
                );

            writerSQLite.WriteRow(query.ToString(), dbConnection as SqliteConnection);
        }

        /// <summary>
        /// Same row as the other overload, except that Ramo comes from the ramo argument.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, DbConnection dbConnection)
        {

            string table = "TB_DatosGenerales";

            info = new List<string>();
            colu = new List<string>();

            addInfoToList("NumeroPoliza", poliza.NumPoliza);
            addInfoToList("TipoPoliza", (int)poliza.TipoPoliza);
            addInfoToList("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            // The enum is passed as object, so Convert.ToString writes its member name for defined
            // values, unlike TipoPoliza above, which is written as a number.
            addInfoToList("Ramo", ramo);

            StringBuilder query = new();

            query.AppendFormat(
                    "insert into {0} ({1}) values ({2});",
                    table,
                    string.Join(",", colu),
                    string.Join(",", info)
                );

            writerSQLite.WriteRow(query.ToString(), dbConnection as SqliteConnection);
        }

        /// <summary>
        /// Appends one column and its value literal at matching positions. The value goes through
        /// Convert.ToString, is wrapped in double quotes and has inner double quotes doubled, so
        /// 12"x becomes "12""x"; numbers are formatted with the current culture's rules.
        /// </summary>
        private void addInfoToList(string key, object value)
        {
            colu.Add(key);
            info.Add(string.Format("\"{0}\"", Convert.ToString(value)?.Replace("\"", "\"\"")));
        }

        /// <summary>
        /// Builds one TB_Incisos row for an insured item: NUM_POLIZA comes from the numPoliza
        /// argument, while the dates come from poliza. Columns the code leaves out of the insert
        /// get whatever the table supplies for omitted columns.
        /// </summary>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, DbConnection dbConnection)
        {

            string table = "TB_Incisos";

            info = new List<string>();
            colu = new List<string>();

            addInfoToList("IDENTIFICADOR", inciso.Id);
            // A stored NUM_REGISTRO of 0 counts as unset and is replaced by numReg: 0 with numReg
            // 7 writes 7, while 12 writes 12 whatever numReg is.
            addInfoToList("NUM_REGISTRO", inciso.NUM_REGISTRO == 0 ? numReg : inciso.NUM_REGISTRO);
            addInfoToList("NUM_POLIZA", numPoliza);
            addInfoToList("RAMO", inciso.RAMO);

            addInfoToList("FECHA_INICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("FECHA_FIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));

            addInfoToList("INM_VALOR_ASEGURABLE", inciso.INM_VALOR_ASEGURABLE);
            addInfoToList("CONT_VALOR_ASEGURABLE", inciso.CONT_VALOR_ASEGURABLE);
            addInfoToList("CONSEC_VALOR_ASEGURABLE", inciso.CONSEC_VALOR_ASEGURABLE);
            addInfoToList("CONVENIO_VALOR_ASEGURABLE", inciso.CONVENIO_VALOR_ASEGURABLE);

            if (inciso.PORCENTAJE_RETENCION.HasValue)
            {
                // Snaps values lying just above a whole number down to it: 25.0004 gives largeInt
                // 25 and res 0.0004, so 25 is written. 25.5 (res 0.5), an exact 25 (res 0), 0.0004
                // (largeInt 0) and 24.9999 (largeInt 24, res 0.9999) are written unchanged.
                var largeInt = Math.Floor(inciso.PORCENTAJE_RETENCION.Value);
                var res = Math.Abs(largeInt - inciso.PORCENTAJE_RETENCION.Value);

                if (res < 0.001 && res > 0 && largeInt > 0)
                {
                    addInfoToList("PORCENTAJE_RETENCION", largeInt);
                }
                else
                {
                    addInfoToList("PORCENTAJE_RETENCION", inciso.PORCENTAJE_RETENCION.GetValueOrDefault());
                }
            }

            // A null TIPO_PRIMER_RIESGO leaves this column out of the insert.
            if (inciso.TIPO_PRIMER_RIESGO != null)
                addInfoToList("TIPO_PRIMER_RIESGO", inciso.TIPO_PRIMER_RIESGO ?? "0000");

            // COMB_ columns have no zero fallback: they appear only when set.
            if (inciso.COMB_LIMITE_MAXIMO.HasValue)
                addInfoToList("COMB_LIMITE_MAXIMO", inciso.COMB_LIMITE_MAXIMO.GetValueOrDefault());

            // For this and the following limit, deductible and coinsurance columns, a missing
            // value becomes 0 unless TIPO_PRIMER_RIESGO is exactly "0000", in which case the
            // column is omitted. A null TIPO_PRIMER_RIESGO does not equal "0000", so it also gets
            // the 0.
            if (inciso.INM_LIMITE_MAXIMO.HasValue)
                addInfoToList("INM_LIMITE_MAXIMO", inciso.INM_LIMITE_MAXIMO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("INM_LIMITE_MAXIMO", 0);

            if (inciso.CONT_LIMITE_MAXIMO.HasValue)
                addInfoToList("CONT_LIMITE_MAXIMO", inciso.CONT_LIMITE_MAXIMO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONT_LIMITE_MAXIMO", 0);

            if (inciso.CONSEC_LIMITE_MAXIMO.HasValue)
                addInfoToList("CONSEC_LIMITE_MAXIMO", inciso.CONSEC_LIMITE_MAXIMO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONSEC_LIMITE_MAXIMO", 0);

            if (inciso.CONVENIO_LIMITE_MAXIMO.HasValue)
                addInfoToList("CONVENIO_LIMITE_MAXIMO", inciso.CONVENIO_LIMITE_MAXIMO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONVENIO_LIMITE_MAXIMO", 0);

            if (inciso.COMB_DEDUCIBLE.HasValue)
                addInfoToList("COMB_DEDUCIBLE", inciso.COMB_DEDUCIBLE.Value);

            if (inciso.INM_DEDUCIBLE.HasValue)
                addInfoToList("INM_DEDUCIBLE", inciso.INM_DEDUCIBLE.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("INM_DEDUCIBLE", 0);

            if (inciso.CONT_DEDUCIBLE.HasValue)
                addInfoToList("CONT_DEDUCIBLE", inciso.CONT_DEDUCIBLE.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONT_DEDUCIBLE", 0);

            if (inciso.CONSEC_DEDUCIBLE.HasValue)
                addInfoToList("CONSEC_DEDUCIBLE", inciso.CONSEC_DEDUCIBLE.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONSEC_DEDUCIBLE", 0);

            if (inciso.CONVENIO_DEDUCIBLE.HasValue)
                addInfoToList("CONVENIO_DEDUCIBLE", inciso.CONVENIO_DEDUCIBLE.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONVENIO_DEDUCIBLE", 0);


            if (inciso.COMB_COASEGURO.HasValue)
                addInfoToList("COMB_COASEGURO", inciso.COMB_COASEGURO.Value);

            if (inciso.INM_COASEGURO.HasValue)
                addInfoToList("INM_COASEGURO", inciso.INM_COASEGURO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("INM_COASEGURO", 0);
            
            if (inciso.CONT_COASEGURO.HasValue)
                addInfoToList("CONT_COASEGURO", inciso.CONT_COASEGURO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONT_COASEGURO", 0);
            
            if (inciso.CONSEC_COASEGURO.HasValue)
                addInfoToList("CONSEC_COASEGURO", inciso.CONSEC_COASEGURO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONSEC_COASEGURO", 0);
            
            if (inciso.CONVENIO_COASEGURO.HasValue)
                addInfoToList("CONVENIO_COASEGURO", inciso.CONVENIO_COASEGURO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONVENIO_COASEGURO", 0);

            // Written for every item, with no null check.
            addInfoToList("CLAVE_PAIS", inciso.CLAVE_PAIS);

            // The location and building columns from here on are mostly written only when their
            // value is present.
            if (inciso.CODIGO_LOCALIZACION.HasValue)
                addInfoToList("CODIGO_LOCALIZACION", inciso.CODIGO_LOCALIZACION.Value);

            if (inciso.LONGITUD.HasValue)
                addInfoToList("LONGITUD", inciso.LONGITUD.Value);

            if (inciso.LATITUD.HasValue)
                addInfoToList("LATITUD", inciso.LATITUD.Value);

            if (inciso.NUM_PISOS.HasValue)
                addInfoToList("NUM_PISOS", inciso.NUM_PISOS.Value);

            addInfoToList("CLASE_SISMO", inciso.TIPO_CONSTRUCCION);
            addInfoToList("TIPO_CONSTRUCCION", inciso.TIPO_CONSTRUCCION);
            
            if (inciso.USO_INMUEBLE.HasValue)
                addInfoToList("USO_INMUEBLE", inciso.USO_INMUEBLE.Value);

            // Names such as AÑO_CONSTRUCCION and DAÑOS_PREVIOS differ from the property names;
            // they go into the SQL verbatim and must match the table's column names exactly.
            if (inciso.ANIO_CONSTRUCCION.HasValue)
                addInfoToList("AÑO_CONSTRUCCION", inciso.ANIO_CONSTRUCCION.Value);

            // For these flags a value of 3 is handled like a missing value and the column is
            // omitted; GOLPETEO, IRRE_ELEVACION and IRRE_PLANTA have no such filter and are
            // written for any value.
            if (inciso.COLUMNAS_CORTAS.HasValue && inciso.COLUMNAS_CORTAS.Value != 3)
                addInfoToList("COLUMNAS_CORTAS", inciso.COLUMNAS_CORTAS.Value);
            
            if (inciso.SOBREPESO.HasValue && inciso.SOBREPESO.Value != 3)
                addInfoToList("SOBREPESO", inciso.SOBREPESO.Value);

            if (inciso.GOLPETEO.HasValue)
                addInfoToList("GOLPETEO", inciso.GOLPETEO.Value);

            if (inciso.ESQUINA.HasValue && inciso.ESQUINA.Value != 3)
                addInfoToList("ESQUINA", inciso.ESQUINA.Value);

            if (inciso.IRRE_ELEVACION.HasValue)
                addInfoToList("IRRE_ELEVACION", inciso.IRRE_ELEVACION.Value);

            if (inciso.IRRE_PLANTA.HasValue)
                addInfoToList("IRRE_PLANTA", inciso.IRRE_PLANTA.Value);

            if (inciso.HUNDIMIENTOS.HasValue && inciso.HUNDIMIENTOS.Value != 3)
                addInfoToList("HUNDIMIENTOS", inciso.HUNDIMIENTOS.Value);

            if (inciso.DANIOS_PREVIOS.HasValue && inciso.DANIOS_PREVIOS.Value != 3)
                addInfoToList("DAÑOS_PREVIOS", inciso.DANIOS_PREVIOS.Value);

            if (inciso.FUE_REPARADO.HasValue && inciso.FUE_REPARADO.Value != 3)
                addInfoToList("FUE_REPARADO", inciso.FUE_REPARADO.Value);

            if (inciso.FUE_REFORZADO.HasValue && inciso.FUE_REFORZADO.Value != 3)
                addInfoToList("FUE_REFORZADO", inciso.FUE_REFORZADO.Value);

            if (inciso.ANIO_REFUERZO.HasValue)
                addInfoToList("AÑO_REFUERZO", inciso.ANIO_REFUERZO.Value);

            // OCUPANTES is always written; a missing count becomes the text 0, which addInfoToList
            // quotes just like a number.
            if (inciso.OCUPANTES.HasValue)
                addInfoToList("OCUPANTES", inciso.OCUPANTES.Value);
            else
                addInfoToList("OCUPANTES", "0");
            
            // RESERVA is always written, and both a missing value and 3 become 0.
            if (inciso.RESERVA.HasValue && inciso.RESERVA.Value != 3)
                addInfoToList("RESERVA", inciso.RESERVA.Value);
            else
                addInfoToList("RESERVA", 0);

            StringBuilder query = new();

            query.AppendFormat(
                    "insert into {0} ({1}) values ({2});",
                    table,
                    string.Join(",", colu),
                    string.Join(",", info)
                );

            writerSQLite.WriteRow(query.ToString(), dbConnection as SqliteConnection);
        }

        #region NotSupported
        /// <summary>
        /// These interface members, which take no connection or take OpenXml objects, throw at
        /// once, so callers of this class must use the DbConnection overloads.
        /// </summary>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_DatosGenerales(TB_Poliza poliza)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, OpenXmlWriter writer)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, OpenXmlWriter writer)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_DatosGenerales(TB_Poliza poliza, OpenXmlWriter writer)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, OpenXmlWriter writer)
        {
            throw new NotSupportedException();
        }

        public void ConfiguraDataBase(bool colectiva, SpreadsheetDocument document)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Close throws as well, so a caller that closes writers generically gets
        /// NotSupportedException here.
        /// </summary>
        public void Close()
        {
            throw new NotSupportedException();
        }
        #endregion

        /// <summary>
        /// Does nothing, so calling it adds no columns and changes no state.
        /// </summary>
        public void ConfigureAdditionalFields(DbConnection dbConnection)
        {
            //Not implemented
        }
    }
}
