/*
 * Turns policy records into rows of an SQLite database: one general-data row per policy, one row
 * per coverage layer and one row per insured item. Every write method clears the shared column and
 * value lists and fills them pair by pair through addInfoToList. It then joins them into a single
 * literal insert statement and passes that to WriterSQLite.WriteRow, with the caller's connection
 * cast to SqliteConnection. Table creation is handed to WriterSQLite through ConfiguraDataBase.
 * The interface overloads that take no connection, and Close, throw NotSupportedException.
 */
namespace NorroRo.Core.SQLite
{
    using DocumentFormat.OpenXml.Packaging;
    using Microsoft.Data.Sqlite;
    using Microsoft.Extensions.Logging;
    using Microsoft.VisualBasic;
    using NorroRo.Database.Models.Entity;
    using Microsoft.SqlServer.Server;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.Common;
    using System.Globalization;
    using System.Linq;
    using System.Text;
    using NorroRo.Core.CoreCommon;
    using NorroRo.Common;
    using NorroRo.Database;
    using timestamp = System.Int64;
    using NorroRo.Config;

    public class WriterRegulatoriaHidro : IWriterData
    {
        private readonly ILogger logger;
        private readonly WriterSQLite writerSQLite;

        /// <summary>
        /// These are parallel lists for the row being built: the value at each index of info
        /// belongs to the column at the same index of colu. Each write method replaces both before
        /// adding, so one instance must not build two rows at the same time.
        /// </summary>
        private List<string> info;
        private List<string> colu;
        public WriterRegulatoriaHidro(ILogger _logger, WriterSQLite writerSQLite)
        {
            this.logger = _logger;
            this.writerSQLite = writerSQLite;
        }

        public void ConfiguraDataBase(bool colectiva)
        {
            // Schema creation is left entirely to WriterSQLite, and colectiva is passed through
            // unchanged.
            writerSQLite.CreateDataBaseRHMex(colectiva);
        }

        /// <summary>
        /// Appends a column name and its SQL literal together so the two lists stay aligned. With
        /// isdouble the value is written bare in invariant culture, so 1234.5 stays 1234.5 whatever
        /// the current culture. Otherwise it is converted with the current culture and wrapped in
        /// double quotes, with any inner double quote doubled, so ab"c becomes "ab""c". A null
        /// value becomes an empty quoted text, since Convert.ToString of a null object returns an
        /// empty string.
        /// </summary>
        private void addInfoToList(string key, object value, bool isdouble = false)
        {
            colu.Add(key);
            if (isdouble)
                info.Add(string.Format(CultureInfo.InvariantCulture, "{0}", value));
            else
                info.Add(string.Format("\"{0}\"", Convert.ToString(value)?.Replace("\"", "\"\"")));
        }

        /// <summary>
        /// Writes one TB_Capas row per layer. The collection must hold at least one layer, and
        /// every layer needs a LimiteMaximo, because the first element's limit and each limit's
        /// Value are read without checks. Retencion must also be set on every row that writes it,
        /// and Coaseguro must be set for grouped policies.
        /// </summary>
        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, DbConnection dbConnection)
        {
            var first_value = capas.FirstOrDefault().LimiteMaximo;
            bool all_equals = capas.All(i => i.LimiteMaximo == first_value.Value);

            // If every layer has the same limit, the stable OrderBy keeps the input order and
            // Reverse flips it, so layers A, B and C all at 100 are written C, B, A. Otherwise
            // they go out by ascending limit, so 300, 100, 200 becomes 100, 200, 300.
            if (all_equals)
                capas = capas.OrderBy(i => i.LimiteMaximo).Reverse().ToList();
            else
                capas = capas.OrderBy(i => i.LimiteMaximo).ToList();

            string tableName = "TB_Capas";

            for (int i = 0; i < capas.Count; i++)
            {
                // For a grouped policy the first sorted layer is written with only the policy
                // number, the name "Capa 0" and its limit, with no retention or coinsurance.
                if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0)
                {
                    info = new List<string>();
                    colu = new List<string>();

                    addInfoToList("NumeroPoliza", poliza.NumPoliza);
                    addInfoToList("NumeroCapa", "Capa " + i.ToString());
                    addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value, true);
                    StringBuilder sb = new StringBuilder();
                    sb.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                    writerSQLite.WriteRow(sb.ToString(), dbConnection as SqliteConnection);
                }
                else
                {
                    info = new List<string>();
                    colu = new List<string>();

                    addInfoToList("NumeroPoliza", poliza.NumPoliza);
                    // Layer names start at "Capa 1" for semi-grouped policies and at "Capa 0" for
                    // every other type, so for a grouped policy the rows after the special first
                    // one are "Capa 1", "Capa 2" and so on.
                    addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? (i + 1).ToString() : i.ToString()));
                    addInfoToList("Retencion", capas.ElementAt(i).Retencion.Value, true);
                    addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value, true);
                    // Coinsurance goes only into grouped-policy rows; for other types the column
                    // is left out of the insert entirely.
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                        addInfoToList("Coaseguro", capas.ElementAt(i).Coaseguro.Value, true);

                    StringBuilder sb = new StringBuilder();
                    sb.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
                    writerSQLite.WriteRow(sb.ToString(), dbConnection as SqliteConnection);
                }
            }
        }

        public void WriteTB_DatosGenerales(TB_Poliza poliza, DbConnection dbConnection)
        {
            string tableName = "TB_DatosGeneralesCartera";

            info = new List<string>();
            colu = new List<string>();

            addInfoToList("NumeroPoliza", poliza.NumPoliza);
            // The policy type is stored as the enum's integer, but as quoted text because isdouble
            // is not set.
            addInfoToList("TipoPoliza", (int)poliza.TipoPoliza);
            // Dates go in as quoted text with a T between date and time and no zone or fraction of
            // a second.
            addInfoToList("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));

            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
            writerSQLite.WriteRow(sb.ToString(), dbConnection as SqliteConnection);
        }

        /// <summary>
        /// Writes one insured item into table rrc1. The column list is not fixed: the dates and the
        /// four insurable values are always written, while each optional field is added only when
        /// it holds a value, so columns left out get whatever the table defines for them. numPoliza
        /// is written as given, independent of poliza.NumPoliza.
        /// </summary>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, DbConnection dbConnection)
        {
            string tableName = "rrc1";

            info = new List<string>();
            colu = new List<string>();

            // A stored register number of 0 counts as unset and is replaced by numReg, so
            // NUM_REGISTRO 0 with numReg 15 writes 15, while 7 stays 7.
            addInfoToList("NUM_REGISTRO", inciso.NUM_REGISTRO == 0 ? numReg : inciso.NUM_REGISTRO);
            addInfoToList("IDENTIFICADOR", inciso.IDENTIFICADOR);
            addInfoToList("NUM_POLIZA", numPoliza);
            addInfoToList("FECHA_INICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("FECHA_FIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("INM_VALOR_ASEGURABLE", inciso.INM_VALOR_ASEGURABLE, true);
            addInfoToList("CONT_VALOR_ASEGURABLE", inciso.CONT_VALOR_ASEGURABLE, true);
            addInfoToList("CONSEC_VALOR_ASEGURABLE", inciso.CONSEC_VALOR_ASEGURABLE, true);
            addInfoToList("CONVENIO_VALOR_ASEGURABLE", inciso.CONVENIO_VALOR_ASEGURABLE, true);
            // From here the nullable amounts and percentages take the numeric path. Some
            // properties feed columns with other names, such as COMB_LIMITE_MAXIMO into
            // MONTO_PRIMER_RIESGO.
            if (inciso.PORCENTAJE_RETENCION.HasValue)
                addInfoToList("PORCENTAJE_RETENCION", inciso.PORCENTAJE_RETENCION.GetValueOrDefault(), true);
            if (inciso.TIPO_PRIMER_RIESGO != null)
                addInfoToList("TIPO_PRIMER_RIESGO", inciso.TIPO_PRIMER_RIESGO ?? "0");
            if (inciso.COMB_LIMITE_MAXIMO.HasValue)
                addInfoToList("MONTO_PRIMER_RIESGO", inciso.COMB_LIMITE_MAXIMO.GetValueOrDefault(), true);
            if (inciso.CONSEC_LIMITE_MAXIMO.HasValue)
                addInfoToList("CONSEC_LIMITE_MAXIMO", inciso.CONSEC_LIMITE_MAXIMO.GetValueOrDefault(), true);
            if (inciso.INM_LIMITE_MAXIMO.HasValue)
                addInfoToList("CONSEC_PERIODO_COBERTURA", inciso.INM_LIMITE_MAXIMO.GetValueOrDefault(), true);
            if (inciso.CONVENIO_LIMITE_MAXIMO.HasValue)
                addInfoToList("CONVENIO_LIMITE_MAXIMO", inciso.CONVENIO_LIMITE_MAXIMO.GetValueOrDefault(), true);
            if (inciso.INM_DEDUCIBLE.HasValue)
                addInfoToList("INM_DEDUCIBLE", inciso.INM_DEDUCIBLE.GetValueOrDefault(), true);
            if (inciso.CONT_DEDUCIBLE.HasValue)
                addInfoToList("CONT_DEDUCIBLE", inciso.CONT_DEDUCIBLE.GetValueOrDefault(), true);
            if (inciso.CONSEC_DEDUCIBLE.HasValue)
                addInfoToList("CONSEC_DEDUCIBLE", inciso.CONSEC_DEDUCIBLE.GetValueOrDefault(), true);
            if (inciso.CONVENIO_DEDUCIBLE.HasValue)
                addInfoToList("CONVENIO_DEDUCIBLE", inciso.CONVENIO_DEDUCIBLE.GetValueOrDefault(), true);
            // COMB_COASEGURO and the location and building attributes below go through the text
            // path, so they are stored quoted and converted with the current culture rather than
            // as bare numbers.
            if (inciso.COMB_COASEGURO.HasValue)
                addInfoToList("COMB_COASEGURO", inciso.COMB_COASEGURO!.Value, false);
            if (inciso.INM_COASEGURO.HasValue)
                addInfoToList("INM_COASEGURO", inciso.INM_COASEGURO.GetValueOrDefault(), true);
            if (inciso.CONT_COASEGURO.HasValue)
                addInfoToList("CONT_COASEGURO", inciso.CONT_COASEGURO.GetValueOrDefault(), true);
            if (inciso.CONSEC_COASEGURO.HasValue)
                addInfoToList("CONSEC_COASEGURO", inciso.CONSEC_COASEGURO.GetValueOrDefault(), true);
            if (inciso.CONVENIO_COASEGURO.HasValue)
                addInfoToList("CONVENIO_COASEGURO", inciso.CONVENIO_COASEGURO.GetValueOrDefault(), true);
            // A country key of 0 counts as absent, and any other value is written to CLAVE_ESTADO.
            // Likewise CODIGO_LOCALIZACION feeds CODIGO_POSTAL, and FACHADA feeds OTROS_FACHADA.
            if (inciso.CLAVE_PAIS != 0)
                addInfoToList("CLAVE_ESTADO", inciso.CLAVE_PAIS, false);
            if (inciso.CODIGO_LOCALIZACION.HasValue)
                addInfoToList("CODIGO_POSTAL", inciso.CODIGO_LOCALIZACION!.Value, false);
            if (inciso.LONGITUD.HasValue)
                addInfoToList("LONGITUD", inciso.LONGITUD!.Value, false);
            if (inciso.LATITUD.HasValue)
                addInfoToList("LATITUD", inciso.LATITUD!.Value, false);
            if (inciso.PRIMERA_LINEA_MAR.HasValue)
                addInfoToList("PRIMERA_LINEA_MAR", inciso.PRIMERA_LINEA_MAR!.Value, false);
            if (inciso.PRIMERA_LINEA_LAGO.HasValue)
                addInfoToList("PRIMERA_LINEA_LAGO", inciso.PRIMERA_LINEA_LAGO!.Value, false);
            if (inciso.SOBREELEVACION_DESPLANTE.HasValue)
                addInfoToList("SOBREELEVACION_DESPLANTE", inciso.SOBREELEVACION_DESPLANTE!.Value, false);
            if (inciso.RUGOSIDAD.HasValue)
                addInfoToList("RUGOSIDAD", inciso.RUGOSIDAD!.Value, false);
            if (inciso.NUM_PISOS.HasValue)
                addInfoToList("NUM_PISOS", inciso.NUM_PISOS!.Value, false);
            if (inciso.USO_INMUEBLE.HasValue)
                addInfoToList("USO_INMUEBLE", inciso.USO_INMUEBLE!.Value, false);
            if (inciso.IRRE_PLANTA.HasValue)
                addInfoToList("IRRE_PLANTA", inciso.IRRE_PLANTA!.Value, false);
            if (inciso.PISO.HasValue)
                addInfoToList("PISO", inciso.PISO!.Value, false);
            if (inciso.TIPO_CUBIERTA.HasValue)
                addInfoToList("TIPO_CUBIERTA", inciso.TIPO_CUBIERTA!.Value, false);
            if (inciso.FORMA_CUBIERTA.HasValue)
                addInfoToList("FORMA_CUBIERTA", inciso.FORMA_CUBIERTA!.Value, false);
            // For OBJETOS_CERCA and AZOTEA the value 3 is treated like a missing value, and the
            // column is left out.
            if (inciso.OBJETOS_CERCA.HasValue && inciso.OBJETOS_CERCA.Value != 3)
                addInfoToList("OBJETOS_CERCA", inciso.OBJETOS_CERCA.Value, false);
            if (inciso.AZOTEA.HasValue && inciso.AZOTEA.Value != 3)
                addInfoToList("AZOTEA", inciso.AZOTEA.Value, false);
            if (inciso.TAMANIO_CRISTAL.HasValue)
                addInfoToList("TAMAÑO_CRISTAL", inciso.TAMANIO_CRISTAL!.Value, false);
            if (inciso.TIPO_VENTANAS.HasValue)
                addInfoToList("TIPO_VENTANAS", inciso.TIPO_VENTANAS!.Value, false);
            if (inciso.TIPO_DOMOS.HasValue)
                addInfoToList("TIPO_DOMOS", inciso.TIPO_DOMOS!.Value, false);
            if (inciso.SOPORTE_VENTANA.HasValue)
                addInfoToList("SOPORTE_VENTANA", inciso.SOPORTE_VENTANA!.Value, false);
            if (inciso.PORCENTAJE_CRISTAL_FACHADAS.HasValue)
                addInfoToList("PORCENTAJE_CRISTAL_FACHADAS", inciso.PORCENTAJE_CRISTAL_FACHADAS!.Value, false);
            if (inciso.PORCENTAJE_DOMOS.HasValue)
                addInfoToList("PORCENTAJE_DOMOS", inciso.PORCENTAJE_DOMOS!.Value, false);
            if (inciso.FACHADA.HasValue)
                addInfoToList("OTROS_FACHADA", inciso.FACHADA!.Value, false);
            if (inciso.MUROS_CONTENCION.HasValue)
                addInfoToList("MUROS_CONTENCION", inciso.MUROS_CONTENCION!.Value, false);

            // The whole insert is one string with the values embedded as literals rather than
            // parameters. WriteRow receives null if dbConnection is not a SqliteConnection,
            // because of the as cast.
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("insert into {0} ({1}) values ({2});", tableName, string.Join(",", colu), string.Join(",", info));
            writerSQLite.WriteRow(sb.ToString(), dbConnection as SqliteConnection);
        }

        public void ConfigureAdditionalFields(DbConnection dbConnection)
        {
            
        }
    
        // The overloads this format does not write.
        void IWriterData.WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// These explicit implementations are reachable only through an IWriterData reference, so
        /// callers must use the public overloads that take a DbConnection.
        /// </summary>
        void IWriterData.WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza)
        {
            throw new NotSupportedException();
        }

        void IWriterData.WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas)
        {
            throw new NotSupportedException();
        }

        void IWriterData.WriteTB_DatosGenerales(TB_Poliza poliza)
        {
            throw new NotSupportedException();
        }

        void IWriterData.WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo)
        {
            throw new NotSupportedException();
        }

        void IWriterData.ConfiguraDataBase(bool colectiva, SpreadsheetDocument document)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Close throws as well, so code holding this writer as IWriterData must not call it.
        /// Nothing in this class closes the connection it is given.
        /// </summary>
        void IWriterData.Close()
        {
            throw new NotSupportedException();
        }
    }
}
