/*
 * Creates the SQLite files that hold portfolio data and writes into them over a connection the
 * caller passes in. Each public CreateDataBase method opens the file at pathFile and runs a fixed
 * set of CREATE TABLE statements, chosen by portfolio kind and the colectiva flag. Each reports
 * failure as false instead of throwing. The remaining methods work on a caller-owned connection:
 * BeginTransaction stores a transaction, AddField and WriteRow attach their commands to it, and
 * CommitTransaction commits it. CloseWriter releases the file, and for RHMex files
 * CloseWriterRHMex first rebuilds rrc1 in identifier order.
 */
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using System.Collections.Generic;

namespace NorroRo.Core.SQLite
{
    /// <summary>
    /// One instance is tied to one file path; the schemas below are fixed strings, and each
    /// CreateDataBase call runs its set against a fresh connection.
    /// </summary>
    public class WriterSQLite
    {
        private readonly TIPO_CARTERA tipo;
        /// <summary>
        /// Path of the database file; opening it creates the file when missing, and if it already
        /// holds one of these tables the CREATE statements fail.
        /// </summary>
        private readonly string pathFile;

        private readonly ILogger _logger;
        /// <summary>
        /// Connection string built from pathFile by every WriteFileSQLITE method; it stays null
        /// until one of the CreateDataBase methods has run.
        /// </summary>
        public string Connection;

        /// <summary>
        /// Set by BeginTransaction and used by AddField, WriteRow and CommitTransaction; while it
        /// is null those commands run without a transaction, each committed on its own.
        /// </summary>
        private SqliteTransaction transaction;
        /// <summary>
        /// Standard item table: NUM_REGISTRO is AUTOINCREMENT, so inserts can omit it and SQLite
        /// assigns increasing numbers starting at 1; limits, deductibles and coinsurance are text,
        /// while insured values are DOUBLE.
        /// </summary>
        private string TB_Incisos = "CREATE TABLE TB_Incisos (" +
            "NUM_REGISTRO INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE NOT NULL," +
            "IDENTIFICADOR INTEGER," +
            "NUM_POLIZA VARCHAR (255) NOT NULL," +
            "RAMO VARCHAR (255)," +
            "FECHA_INICIO VARCHAR (255)," +
            "FECHA_FIN VARCHAR (255)," +
            "INM_VALOR_ASEGURABLE DOUBLE," +
            "CONT_VALOR_ASEGURABLE DOUBLE," +
            "CONSEC_VALOR_ASEGURABLE DOUBLE," +
            "CONVENIO_VALOR_ASEGURABLE DOUBLE," +
            "PORCENTAJE_RETENCION VARCHAR (10)," +
            "TIPO_PRIMER_RIESGO VARCHAR (10)," +
            "COMB_LIMITE_MAXIMO VARCHAR (255)," +
            "INM_LIMITE_MAXIMO VARCHAR (255)," +
            "CONT_LIMITE_MAXIMO VARCHAR (255)," +
            "CONSEC_LIMITE_MAXIMO VARCHAR (255)," +
            "CONVENIO_LIMITE_MAXIMO VARCHAR (255)," +
            "COMB_DEDUCIBLE VARCHAR (255)," +
            "INM_DEDUCIBLE VARCHAR (255)," +
            "CONT_DEDUCIBLE VARCHAR (255)," +
            "CONSEC_DEDUCIBLE VARCHAR (255)," +
            "CONVENIO_DEDUCIBLE VARCHAR (255)," +
            "COMB_COASEGURO VARCHAR (255)," +
            "INM_COASEGURO VARCHAR (255)," +
            "CONT_COASEGURO VARCHAR (255)," +
            "CONSEC_COASEGURO VARCHAR (255)," +
            "CONVENIO_COASEGURO VARCHAR (255)," +
            "CLAVE_PAIS INTEGER NOT NULL," +
            "CODIGO_LOCALIZACION INTEGER," +
            "LONGITUD DOUBLE NULL," +
            "LATITUD DOUBLE NULL," +
            "PRIMERA_LINEA_MAR INTEGER," +
            "PRIMERA_LINEA_LAGO INTEGER," +
            "NUM_PISOS INTEGER," +
            "USO_INMUEBLE VARCHAR (255)," +
            "TIPO_CONSTRUCCION VARCHAR (255) NOT NULL," +
            "IRRE_PLANTA VARCHAR (255)," +
            "AÑO_CONSTRUCCION INTEGER," +
            "COLUMNAS_CORTAS INTEGER," +
            "SOBREPESO INTEGER," +
            "GOLPETEO INTEGER," +
            "ESQUINA INTEGER," +
            "IRRE_ELEVACION INTEGER," +
            "HUNDIMIENTOS INTEGER," +
            "DAÑOS_PREVIOS INTEGER," +
            "FUE_REPARADO INTEGER," +
            "FUE_REFORZADO INTEGER," +
            "AÑO_REFUERZO INTEGER," +
            "SOBREELEVACION_DESPLANTE DOUBLE," +
            "PISO INTEGER," +
            "TIPO_CUBIERTA INTEGER," +
            "FORMA_CUBIERTA INTEGER," +
            "OBJETOS_CERCA INTEGER," +
            "AZOTEA INTEGER," +
            "TAMAÑO_CRISTAL INTEGER," +
            "TIPO_VENTANAS INTEGER," +
            "TIPO_DOMOS INTEGER," +
            "SOPORTE_VENTANA INTEGER," +
            "PORCENTAJE_CRISTAL_FACHADAS INTEGER," +
            "PORCENTAJE_DOMOS INTEGER," +
            "FACHADA INTEGER," +
            "MUROS_CONTENCION INTEGER," +
            "OCUPANTES INTEGER," +
            "RESERVA INTEGER," +
            "CP DOUBLE," +
            "X1 DOUBLE," +
            "X2 DOUBLE," +
            "FAC DOUBLE," +
            "DANO_CONSECUENCIAL INTEGER," +
            "DISASTER_CASH VARCHAR (50)" +
            ");";
        /// <summary>
        /// Regulator variant under the same table name: NUM_REGISTRO has no key and no default, so
        /// every insert must supply it, and CLASE_SISMO is an extra NOT NULL column; the sea, lake,
        /// roof, window and CP/X1/X2/FAC columns are absent, so inserts naming them fail here.
        /// </summary>
        private string TB_Incisos_Regulator = "CREATE TABLE TB_Incisos (" +
            "NUM_REGISTRO INTEGER NOT NULL," +
            "IDENTIFICADOR INTEGER," +
            "NUM_POLIZA VARCHAR (255) NOT NULL," +
            "RAMO VARCHAR (255)," +
            "FECHA_INICIO VARCHAR (255)," +
            "FECHA_FIN VARCHAR (255)," +
            "INM_VALOR_ASEGURABLE REAL," +
            "CONT_VALOR_ASEGURABLE REAL," +
            "CONSEC_VALOR_ASEGURABLE REAL," +
            "CONVENIO_VALOR_ASEGURABLE REAL," +
            "PORCENTAJE_RETENCION  REAL," +
            "TIPO_PRIMER_RIESGO VARCHAR (10)," +
            "COMB_LIMITE_MAXIMO REAL (255)," +
            "INM_LIMITE_MAXIMO  REAL," +
            "CONT_LIMITE_MAXIMO  REAL," +
            "CONSEC_LIMITE_MAXIMO  REAL," +
            "CONVENIO_LIMITE_MAXIMO  REAL," +
            "COMB_DEDUCIBLE  REAL," +
            "INM_DEDUCIBLE  REAL," +
            "CONT_DEDUCIBLE  REAL," +
            "CONSEC_DEDUCIBLE  REAL," +
            "CONVENIO_DEDUCIBLE  REAL," +
            "COMB_COASEGURO REAL (255)," +
            "INM_COASEGURO REAL (255)," +
            "CONT_COASEGURO REAL (255)," +
            "CONSEC_COASEGURO REAL (255)," +
            "CONVENIO_COASEGURO REAL (255)," +
            "CLAVE_PAIS INTEGER NOT NULL," +
            "CODIGO_LOCALIZACION INTEGER," +
            "LONGITUD REAL NULL," +
            "LATITUD REAL NULL," +
            "NUM_PISOS INTEGER," +
            "USO_INMUEBLE INTEGER," +
            "CLASE_SISMO VARCHAR (255) NOT NULL," +
            "TIPO_CONSTRUCCION VARCHAR (255) NOT NULL," +
            "IRRE_PLANTA INTEGER," +
            "AÑO_CONSTRUCCION INTEGER," +
            "COLUMNAS_CORTAS INTEGER," +
            "SOBREPESO INTEGER," +
            "GOLPETEO INTEGER," +
            "ESQUINA INTEGER," +
            "IRRE_ELEVACION INTEGER," +
            "HUNDIMIENTOS INTEGER," +
            "DAÑOS_PREVIOS INTEGER," +
            "FUE_REPARADO INTEGER," +
            "FUE_REFORZADO INTEGER," +
            "AÑO_REFUERZO INTEGER," +
            "OCUPANTES INTEGER," +
            "RESERVA INTEGER" +
            ");";
        /// <summary>
        /// Layer table paired with the regulator items; NumeroCapa is REAL here but text in the
        /// other layer schemas, and Capa_Id is assigned by SQLite when omitted.
        /// </summary>
        private readonly string TB_Capas_Regulator = "CREATE TABLE TB_Capas ("
           + "NumeroPoliza VARCHAR (255) NOT NULL,"
           + "NumeroCapa REAL NOT NULL,"
           + "Retencion REAL,"
           + "LimiteMaximo REAL,"
           + "Coaseguro VARCHAR (255),"
           + "Capa_Id  INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE NOT NULL"
           + ");";
        /// <summary>
        /// Layer table for standard colectiva files; it carries the same CP, X1, X2 and FAC columns
        /// as TB_Incisos.
        /// </summary>
        private readonly string TB_Capas = "CREATE TABLE TB_Capas ("
            + "NumeroPoliza VARCHAR (255) NOT NULL,"
            + "NumeroCapa VARCHAR (255) NOT NULL,"
            + "Retencion REAL,"
            + "LimiteMaximo REAL,"
            + "Coaseguro REAL,"
            + "CP DOUBLE,"
            + "X1 DOUBLE,"
            + "X2 DOUBLE,"
            + "FAC DOUBLE,"
            + "Capa_Id  INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE NOT NULL"
            + ");";

        /// <summary>
        /// DatosGenerales_Id is an INTEGER PRIMARY KEY, which SQLite uses as the rowid: an insert
        /// without it gets the next free number, and a duplicate value is rejected.
        /// </summary>
        private readonly string TB_DatosGenerales = "CREATE TABLE TB_DatosGenerales ("
           + "NumeroPoliza VARCHAR (255) NOT NULL,"
           + "TipoPoliza VARCHAR (255) NOT NULL,"
           + "FechaInicio VARCHAR (255) NOT NULL,"
           + "FechaFin VARCHAR (255) NOT NULL,"
           + "Ramo VARCHAR (255) NOT NULL,"
           + "DatosGenerales_Id  INTEGER PRIMARY KEY UNIQUE NOT NULL"
           + ");";

        /// <summary>
        /// Accumulation rows are keyed by contract (ID_CONTRATO) and GIRO instead of policy number,
        /// with a single deductible and coinsurance per row.
        /// </summary>
        private string TB_Cumulos = "CREATE TABLE TB_Cumulos ("
            + "NUM_REGISTRO INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE NOT NULL,"
            + "IDENTIFICADOR INTEGER," +
            "ID_CONTRATO VARCHAR (255) NOT NULL," +
            "RAMO VARCHAR (255)," +
            "GIRO VARCHAR (255) NOT NULL," +
            "INM_VALOR_ASEGURABLE DOUBLE," +
            "CONT_VALOR_ASEGURABLE DOUBLE," +
            "CONSEC_VALOR_ASEGURABLE DOUBLE," +
            "CONVENIO_VALOR_ASEGURABLE DOUBLE," +
            "NUM_CUMULO VARCHAR (255)," +
            "DEDUCIBLE DOUBLE," +
            "COASEGURO DOUBLE," +
            "CLAVE_PAIS INTEGER NOT NULL" +
            ");";

        /// <summary>
        /// Contract layer table, used only by WriteFileSQLITECumulo; retention and limit are text
        /// here, unlike the REAL columns of the policy layer tables.
        /// </summary>
        private readonly string TB_Capas_C = "CREATE TABLE TB_Capas ("
          + "ID_Contrato VARCHAR (255) NOT NULL,"
          + "NumeroCapa VARCHAR (255) NOT NULL,"
          + "Retencion VARCHAR (255),"
          + "LimiteMaximo VARCHAR (255),"
          + "Coaseguro VARCHAR (255),"
          + "Capa_Id  INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE NOT NULL"
          + ");";
        /// <summary>
        /// Contract version of the general data table, keyed by ID_Contrato and Tipo instead of
        /// NumeroPoliza and TipoPoliza.
        /// </summary>
        private readonly string TB_DatosGenerales_C = "CREATE TABLE TB_DatosGenerales ("
           + " ID_Contrato VARCHAR (255) NOT NULL,"
           + "Tipo VARCHAR (255) NOT NULL,"
           + "FechaInicio VARCHAR (255) NOT NULL,"
           + "FechaFin VARCHAR (255) NOT NULL,"
           + "Ramo VARCHAR (255) NOT NULL,"
           + "DatosGenerales_Id  INTEGER PRIMARY KEY UNIQUE NOT NULL"
           + ");";

        /// <summary>
        /// No primary key, so NUM_REGISTRO must be supplied and duplicates are accepted; the
        /// DATETIME columns get numeric affinity in SQLite, so dates that do not look like numbers
        /// are kept as text.
        /// </summary>
        private readonly string TB_RiesgosNoValuables = "CREATE TABLE TB_RiesgosNoValuables("
            + "NUM_REGISTRO INTEGER NOT NULL,"
            + "IDENTIFICADOR INTEGER,"
            + "NUM_POLIZA VARCHAR (255) NOT NULL,"
            + "TIPO_RIESGO INTEGER,"
            + "DESCRIPCION INTEGER,"
            + "FECHA_INICIO DATETIME,"
            + "FECHA_FIN DATETIME,"
            + "SUMA_ASEGURADA REAL,"
            + "PRIMA_EMITIDA REAL,"
            + "FACTOR_RETENCION REAL"
            + ");";

        /// <summary>
        /// The RHMex item table is named rrc1, not TB_Incisos, with NUM_POLIZA first and
        /// IDENTIFICADOR last; CloseWriterRHMex rebuilds this table by name, so both must change
        /// together.
        /// </summary>
        private string TB_Incisos_RHMEX = "CREATE TABLE rrc1 (" +
            "NUM_POLIZA TEXT NOT NULL," +
            "NUM_REGISTRO INTEGER NOT NULL," +
            "FECHA_INICIO TEXT," +
            "FECHA_FIN TEXT," +
            "INM_VALOR_ASEGURABLE REAL," +
            "CONT_VALOR_ASEGURABLE REAL," +
            "CONSEC_VALOR_ASEGURABLE REAL," +
            "CONVENIO_VALOR_ASEGURABLE REAL," +
            "PORCENTAJE_RETENCION REAL," +
            "TIPO_PRIMER_RIESGO INTEGER," +
            "MONTO_PRIMER_RIESGO REAL," +
            "CONSEC_LIMITE_MAXIMO REAL," +
            "CONSEC_PERIODO_COBERTURA REAL," +
            "CONVENIO_LIMITE_MAXIMO REAL," +
            "INM_DEDUCIBLE REAL," +
            "CONT_DEDUCIBLE REAL," +
            "CONSEC_DEDUCIBLE REAL," +
            "CONVENIO_DEDUCIBLE REAL," +
            "INM_COASEGURO REAL," +
            "CONT_COASEGURO REAL," +
            "CONSEC_COASEGURO REAL," +
            "CONVENIO_COASEGURO REAL," +
            "CLAVE_ESTADO INTEGER," +
            "CODIGO_POSTAL INTEGER," +
            "LONGITUD REAL NULL," +
            "LATITUD REAL NULL," +
            "PRIMERA_LINEA_MAR INTEGER," +
            "PRIMERA_LINEA_LAGO INTEGER," +
            "SOBREELEVACION_DESPLANTE DOUBLE," +
            "RUGOSIDAD INTEGER," +
            "USO_INMUEBLE INTEGER," +
            "NUM_PISOS INTEGER," +
            "PISO INTEGER," +
            "TIPO_CUBIERTA INTEGER," +
            "FORMA_CUBIERTA INTEGER," +
            "IRRE_PLANTA INTEGER," +
            "OBJETOS_CERCA INTEGER," +
            "AZOTEA INTEGER," +
            "TAMAÑO_CRISTAL INTEGER," +
            "TIPO_VENTANAS INTEGER," +
            "TIPO_DOMOS INTEGER," +
            "SOPORTE_VENTANA INTEGER," +
            "PORCENTAJE_CRISTAL_FACHADAS INTEGER," +
            "PORCENTAJE_DOMOS INTEGER," +
            "OTROS_FACHADA INTEGER," +
            "MUROS_CONTENCION INTEGER," +
            "IDENTIFICADOR INTEGER" +
            ");";

        /// <summary>
        /// RHMex layer table: the standard TB_Capas without the CP, X1, X2 and FAC columns.
        /// </summary>
        private readonly string TB_Capas_RHMEX = "CREATE TABLE TB_Capas ("
            + "NumeroPoliza VARCHAR (255) NOT NULL,"
            + "NumeroCapa VARCHAR (255) NOT NULL,"
            + "Retencion REAL,"
            + "LimiteMaximo REAL,"
            + "Coaseguro REAL,"
            + "Capa_Id  INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE NOT NULL"
            + ");";

        /// <summary>
        /// RHMex general data goes to TB_DatosGeneralesCartera instead of TB_DatosGenerales and has
        /// no Ramo column.
        /// </summary>
        private readonly string TB_DatosGenerales_RHMEX = "CREATE TABLE TB_DatosGeneralesCartera ("
            + " NumeroPoliza VARCHAR (255) NOT NULL,"
            + "TipoPoliza VARCHAR (255) NOT NULL,"
            + "FechaInicio VARCHAR (255) NOT NULL,"
            + "FechaFin VARCHAR (255) NOT NULL,"
            + "DatosGenerales_Id  INTEGER PRIMARY KEY UNIQUE NOT NULL"
            + ");";

        /// <summary>
        /// Only stores its arguments; no file is touched until a CreateDataBase method runs.
        /// </summary>
        public WriterSQLite(TIPO_CARTERA tipo, string pathFile, ILogger logger)
        {
            this.tipo = tipo;
            this.pathFile = pathFile;
            this._logger = logger;
        }

        /// <summary>
        /// With colectiva true it writes general data, layers and items; otherwise only TB_Incisos.
        /// It returns false if any statement fails, for example when the file already contains one
        /// of these tables.
        /// </summary>
        public bool CreateDataBase(bool colectiva)
        {
            return WriteFileSQLITE(colectiva);
        }

        /// <summary>
        /// Same flow as CreateDataBase with the regulator item and layer schemas; the general data
        /// table is the shared TB_DatosGenerales.
        /// </summary>
        public bool CreateDataBaseRegulator(bool colectiva)
        {
            return WriteFileSQLITERegulator(colectiva);
        }

        /// <summary>
        /// Creates the three contract tables every time; there is no colectiva choice.
        /// </summary>
        public bool CreateDataBaseCumulo()
        {
            return WriteFileSQLITECumulo();
        }
        public bool CreateDataBaseRNV()
        {
            return WriteFileSQLITERNV();
        }

        /// <summary>
        /// Always creates rrc1; with colectiva true it also creates TB_DatosGeneralesCartera and
        /// TB_Capas.
        /// </summary>
        public bool CreateDataBaseRHMex(bool colectiva)
        {
            return WriteFileSQLITERHMex(colectiva);
        }

        /// <summary>
        /// While this transaction is pending, Microsoft.Data.Sqlite rejects commands created
        /// without it, which includes WriteTable, GetColumnsTable and CloseWriterRHMex, so those
        /// must run before this call or after the commit.
        /// </summary>
        public void BeginTransaction(SqliteConnection sqliteConnection)
        {
            transaction = sqliteConnection.BeginTransaction();
        }
        public void CommitTransaction()
        {
            // Throws NullReferenceException if BeginTransaction was never called; after the commit
            // the field still holds the finished transaction, so later AddField or WriteRow calls
            // need a new BeginTransaction.
            transaction.Commit();
        }

        /// <summary>
        /// Escribe el query para crear la tabla. Si se ha modificado algún tipo de datos en tabla y columnas,
        /// no olvidar actualizar CATALAGO DE VALORES, checar y actualizar la cadena de INICIO
        /// </summary>
        public void WriteTable(string queryTable, SqliteConnection sqliteConnection)
        {
            // The command is created without the stored transaction, so on a caller's connection
            // this must run before BeginTransaction or after the commit.
            SqliteCommand cmd = new(queryTable, sqliteConnection);
            cmd.ExecuteNonQuery();
            cmd.Dispose();
        }

        private bool WriteFileSQLITERegulator(bool colectiva)
        {
            try
            {
                // The same string is also kept in the public Connection field after the method
                // returns.
                Connection = string.Format("Data Source={0}", pathFile);

                using SqliteConnection sqliteConnection = new(Connection);
                // Tables are created one by one without a transaction, so a failure on the second
                // or third table leaves the earlier ones in the file.
                sqliteConnection.Open();
                // Order is general data, then layers, then items; with colectiva false only the
                // items table is created.
                if (colectiva)
                {
                    WriteTable(TB_DatosGenerales, sqliteConnection);
                    WriteTable(TB_Capas_Regulator, sqliteConnection);
                    WriteTable(TB_Incisos_Regulator, sqliteConnection);
                }
                else
                {
                    WriteTable(TB_Incisos_Regulator, sqliteConnection);
                }

                // Reached only after every statement succeeded; the using declaration disposes the
                // connection on both the success and the failure path.
                return true;
            }
            catch (System.Exception ex)
            {
                _logger.LogError("WriteFileSQLITE", ex);
                // Any failure, such as an existing table or a path that cannot be written, ends
                // here as false.
                return false;
            }
        }

        /// <summary>
        /// Same flow as the regulator writer, differing only in the layer and item schemas.
        /// </summary>
        private bool WriteFileSQLITE(bool colectiva)
        {
            try
            {
                Connection = string.Format("Data Source={0}", pathFile);

                using SqliteConnection sqliteConnection = new(Connection);
                sqliteConnection.Open();
                if (colectiva)
                {
                    WriteTable(TB_DatosGenerales, sqliteConnection);
                    WriteTable(TB_Capas, sqliteConnection);
                    WriteTable(TB_Incisos, sqliteConnection);
                }
                else
                {
                    WriteTable(TB_Incisos, sqliteConnection);
                }
                return true;
            }
            catch (System.Exception ex)
            {
                _logger.LogError("WriteFileSQLITE", ex);
                return false;
            }
        }

        /// <summary>
        /// RHMex writer: items go to rrc1, and any error is logged with its exception and returned
        /// as false.
        /// </summary>
        private bool WriteFileSQLITERHMex(bool colectiva)
        {
            try
            {
                Connection = string.Format("Data Source={0}", pathFile);

                using SqliteConnection sqliteConnection = new(Connection);
                sqliteConnection.Open();
                if (colectiva)
                {
                    WriteTable(TB_DatosGenerales_RHMEX, sqliteConnection);
                    WriteTable(TB_Capas_RHMEX, sqliteConnection);
                    WriteTable(TB_Incisos_RHMEX, sqliteConnection);
                }
                else
                {
                    WriteTable(TB_Incisos_RHMEX, sqliteConnection);
                }

                return true;
            }
            catch (System.Exception ex)
            {
                _logger.LogError(ex, "WriteFileSQLITERHMex");
                return false;
            }
        }

        /// <summary>
        /// Creates contract general data, contract layers and TB_Cumulos in that order.
        /// </summary>
        private bool WriteFileSQLITECumulo()
        {
            try
            {
                Connection = string.Format("Data Source={0}", pathFile);

                using SqliteConnection sqliteConnection = new(Connection);
                sqliteConnection.Open();
                WriteTable(TB_DatosGenerales_C, sqliteConnection);
                WriteTable(TB_Capas_C, sqliteConnection);
                WriteTable(TB_Cumulos, sqliteConnection);

                return true;
            }
            catch (System.Exception ex)
            {
                _logger.LogError(ex, "WriteFileSQLITECumulo");
                return false;
            }
        }

        /// <summary>
        /// Writes only the TB_RiesgosNoValuables table.
        /// </summary>
        private bool WriteFileSQLITERNV()
        {
            try
            {
                Connection = string.Format("Data Source={0}", pathFile);

                using SqliteConnection sqliteConnection = new(Connection);
                sqliteConnection.Open();
                WriteTable(TB_RiesgosNoValuables, sqliteConnection);

                return true;
            }
            catch (System.Exception ex)
            {
                _logger.LogError(ex, "WriteFileSQLITERNV");
                return false;
            }
        }

        public List<string> GetColumnsTable(string tableName, SqliteConnection sqliteConnection)
        {
            SqliteCommand cmd = new("SELECT * FROM pragma_table_info(@tableName)", sqliteConnection);
            cmd.Parameters.AddWithValue("@tableName", tableName ?? string.Empty);
            SqliteDataReader rdr = cmd.ExecuteReader();
            List<string> listCols = new();
            while (rdr.Read())
            {
                var myval = rdr.GetValue(1);
                listCols.Add(myval.ToString());
            }

            rdr.Close();
            cmd.Dispose();
            return listCols;
        }

        public bool AddField(SqliteConnection sqliteConnection, string tableName, string name_field, string type)
        {
            // SQLite takes no parameters for identifiers, so the parts go into the text as given:
            // ("rrc1", "X", "REAL") gives "ALTER TABLE rrc1 ADD COLUMN X REAL;". An existing
            // column name makes ExecuteNonQuery throw, so the method returns true or throws, never
            // false.
            var try_add = string.Format("ALTER TABLE {0} ADD COLUMN {1} {2};", tableName, name_field, type);
            // Joined to the stored transaction, so the new column is kept only when
            // CommitTransaction runs.
            SqliteCommand cmd = new(try_add, sqliteConnection, transaction);
            cmd.ExecuteNonQuery();
            cmd.Dispose();
            return true;
        }


        public void WriteRow(string query, SqliteConnection sqliteConnection)
        {
            // query is run as complete SQL text; with a pending transaction its rows are written
            // only when CommitTransaction runs.
            SqliteCommand cmd = new(query, sqliteConnection, transaction);
            cmd.ExecuteNonQuery();
            cmd.Dispose();
        }

        /// <summary>
        /// Rebuilds rrc1 by copying it sorted into tmp_weltezo, dropping the original and renaming
        /// the copy, so rowids follow IDENTIFICADOR order. CREATE TABLE AS keeps column names and
        /// declared affinities but not the NOT NULL constraints. These commands carry no
        /// transaction, so this must run after CommitTransaction.
        /// </summary>
        public void CloseWriterRHMex(SqliteConnection sqliteConnection)
        {
            // Throws if tmp_weltezo already exists, for example after an earlier run stopped
            // before the rename.
            var sql_create = "CREATE TABLE tmp_weltezo AS SELECT * FROM rrc1 ORDER BY IDENTIFICADOR;";
            SqliteCommand cmds = new(sql_create, sqliteConnection);
            cmds.ExecuteNonQuery();
            cmds.Dispose();

            // The original is dropped only after the sorted copy exists, so the rows always live
            // in some table.
            var q1 = "DROP TABLE IF EXISTS rrc1;";
            var cmd0 = new SqliteCommand(q1, sqliteConnection);
            cmd0.ExecuteNonQuery();
            cmd0.Dispose();

            // Gives the sorted copy the original name so later readers of rrc1 get it.
            var q2 = "ALTER TABLE tmp_weltezo RENAME TO rrc1;";
            var cmd1 = new SqliteCommand(q2, sqliteConnection);
            cmd1.ExecuteNonQuery();
            cmd1.Dispose();
        }

        /// <summary>
        /// Disposes the given connection, then clears every connection pool so pooled handles close
        /// and the file is released on disk; any exception is logged and not rethrown.
        /// </summary>
        public void CloseWriter(SqliteConnection sqliteConnection)
        {
            try
            {
                sqliteConnection.Dispose();
                sqliteConnection = null;
                SqliteConnection.ClearAllPools();
            }
            catch (System.Exception e)
            {
                _logger.LogError(e, "CloseWriter");
                sqliteConnection = null;
            }
        }
    }
}
