/*
 * Converts an Access portfolio file into a new SQLite database. ImportaAccessSqlite deletes any
 * earlier output, reads the Access table list through OLE DB, and treats one table (TB_Incisos) as
 * portfolio type 1 and three tables as the mixed type 2. Campos_Filtro runs before CreaCarteraDB
 * because it completes the TB_Incisos CREATE text with any extra F_ columns. The column list then
 * read back with ColumnasSqlite decides which Access columns FillTable and FillTableIncisos copy.
 * TB_Incisos rows without coordinates get them from TB_CodigoPostal in the shared Monitoreo.db
 * under Root_Path.
 */
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Text;

namespace NorroRo.Core.SQLite
{
    public class SQLiteGenerator
    {
        /// <summary>
        /// Path without extension, already joined with the folder by the constructor; Identificador
        /// adds ".sqlite" to it.
        /// </summary>
        private string _Identificador;
        /// <summary>
        /// Set to 2 only by the mixed branch of ImportaAccessSqlite and read by CreaCarteraDB to
        /// decide whether TB_Capas and TB_DatosGenerales are created; nothing resets it, so it
        /// stays 2 for later calls on the same instance.
        /// </summary>
        private int Tipo_Cartera;
        /// <summary>
        /// Replaced with a new object at the start of every ImportaAccessSqlite call and filled in
        /// as the import goes; Ruta_Cartera_Sqlite is set only when the import succeeds.
        /// </summary>
        public InfoCartera info;
        private readonly ILogger _logger;

        /// <summary>
        /// Builds a new list on every read, naming the three Access tables an import can contain.
        /// </summary>
        List<string> tablas_access
        {
            get
            {
                return new List<string>() { "TB_Incisos", "TB_Capas", "TB_DatosGenerales" };
            }
        }

        /// <summary>
        /// Full output path used by every file and connection operation here; for example,
        /// identifier abc with a null folder gives abc.sqlite in the current directory.
        /// </summary>
        public string Identificador
        {
            get
            {
                return _Identificador + ".sqlite";
            }
        }
        #region Campos BD
        /// <summary>
        /// Not readonly because Campos_Filtro rewrites it: the "%" before ");" is a placeholder
        /// replaced either by extra quoted VARCHAR(250) columns or by nothing. After the first
        /// replacement no "%" remains, so later imports on the same instance keep the columns
        /// chosen the first time.
        /// </summary>
        string TB_Incisos = "CREATE TABLE TB_Incisos (" +
            "NUM_REGISTRO INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE NOT NULL,"+
            "NUM_POLIZA VARCHAR (255) NOT NULL,"+
            "RAMO VARCHAR (255),"+
            "FECHA_INICIO VARCHAR (255),"+
            "FECHA_FIN VARCHAR (255),"+
            /*Valor asegurable*/
            "INM_VALOR_ASEGURABLE DOUBLE DEFAULT (0),"+
            "CONT_VALOR_ASEGURABLE DOUBLE DEFAULT (0),"+
            "CONSEC_VALOR_ASEGURABLE DOUBLE DEFAULT (0),"+
            "CONVENIO_VALOR_ASEGURABLE DOUBLE DEFAULT (0),"+
            "PORCENTAJE_RETENCION VARCHAR (10),"+
            "TIPO_PRIMER_RIESGO VARCHAR (10),"+
            /*Limite maximo*/
            "COMB_LIMITE_MAXIMO VARCHAR (255),"+
            "INM_LIMITE_MAXIMO VARCHAR (255)  DEFAULT (0),"+
            "CONT_LIMITE_MAXIMO VARCHAR (255)  DEFAULT (0),"+
            "CONSEC_LIMITE_MAXIMO VARCHAR (255)  DEFAULT (0),"+
            "CONVENIO_LIMITE_MAXIMO VARCHAR (255)  DEFAULT (0),"+
            /*Deducible*/
            "COMB_DEDUCIBLE VARCHAR (255),"+
            "INM_DEDUCIBLE VARCHAR (255)  DEFAULT (0),"+
            "CONT_DEDUCIBLE VARCHAR (255)  DEFAULT (0),"+
            "CONSEC_DEDUCIBLE VARCHAR (255)  DEFAULT (0),"+
            "CONVENIO_DEDUCIBLE VARCHAR (255)  DEFAULT (0),"+
            /*Coaseguro*/
            "COMB_COASEGURO VARCHAR (255),"+
            "INM_COASEGURO VARCHAR (255)  DEFAULT (0),"+
            "CONT_COASEGURO VARCHAR (255)  DEFAULT (0),"+
            "CONSEC_COASEGURO VARCHAR (255)  DEFAULT (0),"+
            "CONVENIO_COASEGURO VARCHAR (255)  DEFAULT (0),"+
            "CLAVE_PAIS INTEGER NOT NULL,"+
            "CODIGO_LOCALIZACION INTEGER,"+
            "LONGITUD DOUBLE NULL,"+
            "LATITUD DOUBLE NULL,"+
            "PRIMERA_LINEA_MAR INTEGER,"+
            "PRIMERA_LINEA_LAGO INTEGER,"+
            "NUM_PISOS INTEGER,"+
            "USO_INMUEBLE VARCHAR (255),"+
            "TIPO_CONSTRUCCION VARCHAR (255) NOT NULL,"+
            "IRRE_PLANTA VARCHAR (255),"+
            "AÑO_CONSTRUCCION INTEGER,"+
            "COLUMNAS_CORTAS INTEGER,"+
            "SOBREPESO INTEGER,"+
            "GOLPETEO INTEGER,"+
            "ESQUINA INTEGER,"+
            "IRRE_ELEVACION INTEGER,"+
            "HUNDIMIENTOS INTEGER,"+
            "DAÑOS_PREVIOS INTEGER,"+
            "FUE_REPARADO INTEGER,"+
            "FUE_REFORZADO INTEGER,"+
            "AÑO_REFUERZO INTEGER,"+
            "SOBREELEVACION_DESPLANTE DOUBLE,"+
            "PISO INTEGER,"+
            "TIPO_CUBIERTA INTEGER,"+
            "FORMA_CUBIERTA INTEGER,"+
            "OBJETOS_CERCA INTEGER,"+
            "AZOTEA INTEGER,"+
            "TAMAÑO_CRISTAL INTEGER,"+
            "TIPO_VENTANAS INTEGER,"+
            "TIPO_DOMOS INTEGER,"+
            "SOPORTE_VENTANA INTEGER,"+
            "PORCENTAJE_CRISTAL_FACHADAS INTEGER,"+
            "PORCENTAJE_DOMOS INTEGER,"+
            "FACHADA INTEGER,"+
            "MUROS_CONTENCION INTEGER %);";

        /// <summary>
        /// Created only for the mixed portfolio (Tipo_Cartera 2), together with TB_DatosGenerales.
        /// </summary>
        readonly string TB_Capas = "CREATE TABLE TB_Capas (" +
            "Capa_Id  INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE NOT NULL, " +
            "NumeroPoliza VARCHAR (255) NOT NULL,"+
            "NumeroCapa VARCHAR (255) NOT NULL,"+
            "Retencion VARCHAR (255),"+
            "LimiteMaximo VARCHAR (255),"+
            "Coaseguro VARCHAR (255)"+
            ");";

        /// <summary>
        /// The key has no AUTOINCREMENT, so DatosGenerales_Id is taken from the Access data when
        /// that column exists; otherwise SQLite assigns a rowid value.
        /// </summary>
        readonly string TB_DatosGenerales = "CREATE TABLE TB_DatosGenerales (" +
            "DatosGenerales_Id  INTEGER PRIMARY KEY UNIQUE NOT NULL, " +
            "NumeroPoliza VARCHAR (255) NOT NULL,"+
            "TipoPoliza VARCHAR (255) NOT NULL,"+
            "FechaInicio VARCHAR (255) NOT NULL,"+
            "FechaFin VARCHAR (255) NOT NULL,"+
            "Ramo VARCHAR (255) NOT NULL"+
            ");";


        /// <summary>
        /// The three result tables are created empty for both portfolio types; the import here
        /// writes no rows to them.
        /// </summary>
        readonly string TB_Resultados = "CREATE TABLE TB_Resultados (" +
            "ID INTEGER PRIMARY KEY AUTOINCREMENT," +
            "PELIGRO VARCHAR(255),"+
            "ESCENARIO VARCHAR(255),"+
            "VA VARCHAR(255) DEFAULT(0),"+
            "PET VARCHAR(255) DEFAULT(0),"+
            "VAT VARCHAR(255) DEFAULT(0),"+
            "PER VARCHAR(255) DEFAULT(0),"+
            "VAR VARCHAR(255) DEFAULT(0),"+
            "NOMBRE_EVENTO VARCHAR(255)"+
            ");";


        readonly string TB_Resultados_Ubicacion = "CREATE TABLE TB_Resultados_Ubicacion (" +
           "ID INTEGER PRIMARY KEY AUTOINCREMENT," +
           "ESCENARIO VARCHAR(255),"+
           "NUM_REGISTRO INTEGER,"+
           "ZAGR VARCHAR(50),"+
           "ASEGURABLE DOUBLE DEFAULT (0),"+
           "ASEGURADA DOUBLE DEFAULT (0),"+
           "RETENIDA DOUBLE DEFAULT (0),"+
           "PMAXT DOUBLE DEFAULT (0),"+
           "PMAXR DOUBLE DEFAULT (0),"+
           "EXPT DOUBLE DEFAULT (0),"+
           "EXPR DOUBLE DEFAULT (0)"+
           ");";

        readonly string TB_Resultados_Zonas = "CREATE TABLE TB_Resultados_Zonas (" +
           "ID INTEGER PRIMARY KEY AUTOINCREMENT," +
           "ESCENARIO VARCHAR(255),"+
           "CV VARCHAR(20),"+
           "REGION VARCHAR(255),"+
           "AGR VARCHAR(255),"+
           "ASEGURABLE DOUBLE DEFAULT (0),"+
           "ASEGURADA DOUBLE DEFAULT (0),"+
           "RETENIDA DOUBLE DEFAULT (0),"+
           "PMAXT DOUBLE DEFAULT (0),"+
           "PMAXR DOUBLE DEFAULT (0),"+
           "EXPT DOUBLE DEFAULT (0),"+
           "EXPR DOUBLE DEFAULT (0)"+
           ");";
        #endregion

        /// <summary>
        /// When true, InsertaInfo fills missing or zero LONGITUD/LATITUD from TB_CodigoPostal and
        /// rejects rows it cannot resolve; when false, coordinates are copied as they are.
        /// </summary>
        public bool ASGINACION_LATLNG = true;

        /// <summary>
        /// Creates the output folder when a path is given (an existing folder is kept) and stores
        /// the combined path without extension; with a null path the identifier is used as given,
        /// relative to the current directory.
        /// </summary>
        public SQLiteGenerator(ILogger logger, string identificador,string path)
        {
            if(path != null)
                System.IO.Directory.CreateDirectory(path);
            _Identificador = path==null?identificador :Path.Combine(path, identificador);
            _logger = logger;
        }

        /// <summary>
        /// Must be set before importing TB_Incisos: GeneralBase combines it, and a null value makes
        /// Path.Combine throw, which fails the import.
        /// </summary>
        public string Root_Path { get; set; }
        public string GeneralBase
        {
            // Resolves to Root_Path/Models/Monitoreo.db, which must contain TB_CodigoPostal for
            // the coordinate lookup in InsertaInfo.
            get { return Path.Combine( Root_Path, "Models", "Monitoreo.db"); }
        }

        /// <summary>
        /// Crea la cartera en Sqlite en la carpeta Sqlite del usuario
        /// </summary>
        /// <returns></returns>
        public GenericResponse CreaCarteraDB(SqliteConnection m_dbConnection)
        {
            // Each CREATE runs on the caller's open connection in a fixed order; the first failure
            // stops the rest, and tables created before it remain. CREATE TABLE fails on an
            // existing table, so this expects a new, empty file.
            SqliteCommand command = null;
            try
            {
                // For a mixed portfolio Tipo_Cartera must already be 2 here; ImportaAccessSqlite
                // sets it before calling.
                if (Tipo_Cartera == 2)
                {
                    command = new SqliteCommand(TB_Capas, m_dbConnection);
                    command.ExecuteNonQuery();
                    command = new SqliteCommand(TB_DatosGenerales, m_dbConnection);
                    command.ExecuteNonQuery();
                }

                // Created for both portfolio types; its "%" placeholder must already have been
                // resolved by Campos_Filtro.
                command = new SqliteCommand(TB_Incisos, m_dbConnection);
                command.ExecuteNonQuery();

                command = new SqliteCommand(TB_Resultados, m_dbConnection);
                command.ExecuteNonQuery();

                command = new SqliteCommand(TB_Resultados_Ubicacion, m_dbConnection);
                command.ExecuteNonQuery();

                command = new SqliteCommand(TB_Resultados_Zonas, m_dbConnection);
                command.ExecuteNonQuery();

                return new GenericResponse() { Success = true, Mensaje = "Se ha creado correctamente." };
            }
            catch (Exception ex)
            {
                _logger.LogError("CreaCarteraDB", ex);

                return new GenericResponse() { Success = false, Mensaje = "No se ha creado correctamente." };
            }

        }
        /// <summary>
        /// Checks only that the file exists at Identificador, not that it holds the expected
        /// tables.
        /// </summary>
        public bool ExisteCarteraDB()
        {
            return File.Exists(Identificador);
        }
        /// <summary>
        /// Returns true when the file is gone or never existed, and false when File.Delete throws.
        /// </summary>
        public bool EliminaCarteraSqlite()
        {
            try
            {
                if (File.Exists(Identificador))
                    File.Delete(Identificador);
                return true;
            }
            catch (Exception ex)
            {
                _logger.LogError("EliminaCarteraSqlite", ex);

                return false;
            }

        }
        /// <summary>
        /// Steps: remove earlier output, open (and so create) the SQLite file, open the Access file
        /// with the ACE OLE DB provider, then branch on the number of user tables. Every exit path
        /// deletes archivo_.Path_temp_file, so callers cannot reuse that file afterward.
        /// </summary>
        public GenericResponse ImportaAccessSqlite(FileRMonitoring archivo_)
        {
            // Runs first so that opening the connection below creates an empty database instead of
            // reusing tables from an earlier import.
            EliminaCarteraSqlite();
            DataSet dataSet = new DataSet();
            List<string> columnasIncisos = null;
            List<string> columnasCapas = null;
            List<string> columnasDatosGenerales = null;
            info = new InfoCartera();
            object tablename = null;
            GenericResponse generic;
            using (SqliteConnection m_dbConnection = new SqliteConnection("Data Source=" + Identificador + ";"))
            {
                try
                {
                    m_dbConnection.Open();
                    using (OleDbConnection conn = new OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;data source=" + archivo_.Path_temp_file))
                    {
                        conn.Open();
                        // The restriction {null, null, null, "TABLE"} keeps only user tables,
                        // leaving out system tables and views; in each returned row ItemArray[2]
                        // is TABLE_NAME.
                        DataTable dataTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, new object[] { null, null, null, "TABLE" });
                        // One table means a type 1 portfolio, and that table must be TB_Incisos.
                        if (dataTable.Rows.Count == 1)
                        {
                            // Must run before CreaCarteraDB so the TB_Incisos CREATE text already
                            // holds the extra F_ columns when it executes.
                            Campos_Filtro(conn);
                            tablename = dataTable.Rows[0];
                            if (dataTable.Rows[0].ItemArray[2].ToString() == "TB_Incisos")
                            {
                                info.TipoCartera = 1;
                                CreaCarteraDB(m_dbConnection);
                                // The SQLite column names drive the copy; an Access column with no
                                // SQLite counterpart is dropped.
                                columnasIncisos = ColumnasSqlite("TB_Incisos", m_dbConnection);

                                generic = FillTableIncisos(dataSet, conn, "TB_Incisos", columnasIncisos, m_dbConnection);
                                if (!generic.Success)
                                {
                                    dataSet.Clear();
                                    conn.Close();
                                    File.Delete(archivo_.Path_temp_file);
                                    // Returns the failing step's response as it is, with the row
                                    // number and message built by InsertaInfo.
                                    return generic;
                                }
                                // Ramo comes from the first imported row; an empty table throws
                                // here and the catch below reports failure.
                                info.Ramo = dataSet.Tables["TB_Incisos"].Rows[0]["RAMO"].ToString().ToUpper();
                            }
                            else
                            {
                                // Thrown to the outer catch, which appends this text to the
                                // failure message.
                                throw new Exception("No se encuentran las tablas necesarias para realizar la evaluación (TB_Incisos)");

                            }
                        }
                        else if (dataTable.Rows.Count == 3) //Carteras Mixtas
                        {
                            Campos_Filtro(conn);
                            // The tests are joined with OR, so the check passes when at least one
                            // of the three positions holds its expected name; positions follow the
                            // order the provider returns the tables in.
                            if ((dataTable.Rows[0].ItemArray[2].ToString() == "TB_Incisos"
                                || dataTable.Rows[1].ItemArray[2].ToString() == "TB_DatosGenerales")
                                || dataTable.Rows[2].ItemArray[2].ToString() == "TB_Capas")
                            {
                                info.TipoCartera = 2;
                                // Set before CreaCarteraDB so TB_Capas and TB_DatosGenerales are
                                // created too.
                                Tipo_Cartera = 2;
                                CreaCarteraDB(m_dbConnection);
                                columnasIncisos = ColumnasSqlite("TB_Incisos", m_dbConnection);
                                columnasCapas = ColumnasSqlite("TB_Capas", m_dbConnection);
                                columnasDatosGenerales = ColumnasSqlite("TB_DatosGenerales", m_dbConnection);
                                // Fill order is TB_DatosGenerales and TB_Capas, each in one
                                // transaction, then TB_Incisos in chunks; a failure returns at
                                // once, and tables already committed stay in the SQLite file.
                                generic = FillTable(dataSet, conn, "TB_DatosGenerales", columnasDatosGenerales, m_dbConnection);
                                if (!generic.Success)
                                {
                                    dataSet.Clear();
                                    conn.Close();
                                    File.Delete(archivo_.Path_temp_file);
                                    return generic;
                                }
                                generic = FillTable(dataSet, conn, "TB_Capas", columnasCapas, m_dbConnection);
                                if (!generic.Success)
                                {
                                    dataSet.Clear();
                                    conn.Close();
                                    File.Delete(archivo_.Path_temp_file);
                                    return generic;
                                }
                                generic = FillTableIncisos(dataSet, conn, "TB_Incisos", columnasIncisos, m_dbConnection);
                                if (!generic.Success)
                                {
                                    dataSet.Clear();
                                    conn.Close();
                                    File.Delete(archivo_.Path_temp_file);
                                    return generic;
                                }
                                // For mixed portfolios Ramo comes from the first TB_DatosGenerales
                                // row, not from TB_Incisos.
                                info.Ramo = dataSet.Tables["TB_DatosGenerales"].Rows[0]["RAMO"].ToString().ToUpper();
                            }
                            else
                            {
                                dataSet.Clear();
                                conn.Close();
                                throw new Exception("No se encuentran las tablas necesarias para realizar la evaluación (TB_Incisos | TB_DatosGenerales | TB_Capas )");
                            }
                        }
                        else
                        {
                            // Any table count other than 1 or 3 ends here; the throw reaches the
                            // catch below, which deletes the temp file and logs.
                            dataSet.Clear();
                            conn.Close();
                            throw new Exception("Revise el contenido del archivo. Numero de Tablas incorrecto.");
                        }
                    }
                    // Reached only after one of the two branches completed; the temp Access file
                    // is removed on success as well.
                    dataSet.Clear();
                    File.Delete(archivo_.Path_temp_file);
                    info.Ruta_Cartera_Sqlite = Identificador;

                    return new GenericResponse() { Success = true, Mensaje = "Se ha creado correctamente." };
                }
                catch (Exception ex)
                {
                    dataSet.Clear();
                    File.Delete(archivo_.Path_temp_file);
                    _logger.LogError("ImportaAccessSqlite", ex);

                    // Success is not set here; the message appends the exception text, such as the
                    // table-count or missing-table messages thrown above.
                    return new GenericResponse() { Mensaje = "No se ha creado correctamente. " + ex.Message };
                }
                finally
                {
                    m_dbConnection.Close();
                    m_dbConnection.Dispose();
                }
            }

        }

        /// <summary>
        /// Reads one row of the Access TB_Incisos only to get its column names; each name
        /// containing "F_" becomes an extra column in the TB_Incisos CREATE text. Example: columns
        /// F_A and F_B turn "%" into , "F_A" VARCHAR(250), "F_B" VARCHAR(250). Errors are logged
        /// and not rethrown.
        /// </summary>
        private void Campos_Filtro(OleDbConnection conn)
        {
            try
            {
                string tableName = "TB_Incisos";
                using (OleDbCommand cmd = new OleDbCommand("SELECT TOP 1 * from " + tableName + "  ", conn))
                {
                    var schemaTable = new DataTable();
                    OleDbDataAdapter adapter = new OleDbDataAdapter(cmd);
                    adapter.Fill(schemaTable);
                    List<string> columnasFaltantes = new List<string>();
                    DataColumnCollection columns = schemaTable.Columns;
                    foreach (var column in columns)
                    {
                        // Contains, not StartsWith: the text may appear anywhere in the column
                        // name.
                        if (column.ToString().Contains("F_"))
                        {
                            columnasFaltantes.Add(column.ToString());
                        }
                    }

                    if (columnasFaltantes.Count > 0)
                    {
                        string mostrar = "";
                        foreach (var x in columnasFaltantes)
                        {
                            mostrar += ", " + QuoteIdentifier(x) + " VARCHAR(250)";
                        }
                        // The leading comma joins the list to MUROS_CONTENCION, the last fixed
                        // column.
                        TB_Incisos = TB_Incisos.Replace("%", mostrar);
                    }
                    else
                    {
                        TB_Incisos = TB_Incisos.Replace("%", "");
                    }

                }
            }
            catch (Exception ex)
            {
                _logger.LogError("Campos_Filtro", ex);

            }

        }
        /// <summary>
        /// Loads the whole Access table into dataSet, opens Monitoreo.db for coordinate lookups,
        /// then hands rows to InsertaInfo in chunks of 100000, each committed in its own
        /// transaction. Example with 250000 rows: [0,100000), [100000,200000), then
        /// [200000,250000). With exactly 100000 rows there is one chunk; with none the loop is
        /// skipped and success is returned. A failing chunk is rolled back, but earlier chunks stay
        /// committed.
        /// </summary>
        private GenericResponse FillTableIncisos(DataSet dataSet, OleDbConnection conn, string tableName, List<string> columnas, SqliteConnection m_dbConnection)
        {
            SqliteConnection m_ConnectionMonitoreo = null;
            DataTable dataTable = null;
            try
            {
                // Tables.Add throws when dataSet already holds a table of this name, so each table
                // is filled once per import.
                dataTable = dataSet.Tables.Add(tableName);
                using (OleDbCommand cmd = new OleDbCommand("SELECT * from " + tableName, conn))
                {
                    OleDbDataAdapter adapter = new OleDbDataAdapter(cmd);
                    adapter.Fill(dataTable);
                }

                // A second connection, separate from the output database; GeneralBase requires
                // Root_Path.
                m_ConnectionMonitoreo = new SqliteConnection("Data Source=" + GeneralBase + ";");
                m_ConnectionMonitoreo.Open();
                int cadaciertos = 100000;
                int iterator = 0;
                int iteratorSub = 0;
                while (iteratorSub < dataTable.Rows.Count)
                {

                    // Strictly greater: when the remaining rows fit in one chunk, the else branch
                    // takes them all.
                    if (dataTable.Rows.Count > iteratorSub + cadaciertos)
                    {
                        iteratorSub += cadaciertos;
                        var resultgeneric = InsertaInfo(iterator, iteratorSub, ref tableName, columnas, m_dbConnection, dataTable, m_ConnectionMonitoreo);
                        if (!resultgeneric.Success)
                        {
                            m_ConnectionMonitoreo.Close();
                            return resultgeneric;
                        }
                        // The next chunk starts where this one ended.
                        iterator = iteratorSub;
                    }
                    else
                    {
                        // Setting iteratorSub to the row count ends the while loop after this last
                        // chunk.
                        iteratorSub = dataTable.Rows.Count;
                        var resultgeneric = InsertaInfo(iterator, iteratorSub, ref tableName, columnas, m_dbConnection, dataTable, m_ConnectionMonitoreo);
                        if (!resultgeneric.Success)
                        {
                            m_ConnectionMonitoreo.Close();
                            return resultgeneric;
                        }
                    }
                }
                m_ConnectionMonitoreo.Close();

                return new GenericResponse() { Success = true };
            }
            catch (Exception ex)
            {
                if (m_ConnectionMonitoreo != null) m_ConnectionMonitoreo.Close();
                _logger.LogError("FillTableIncisos", ex);

                return new GenericResponse() { Mensaje = ex.Message };
            }
        }
        /// <summary>
        /// Inserts rows inicio to fin-1 of dataTable into tableName in one transaction. iterator
        /// holds the absolute row index, so error messages give the 1-based row in the whole table.
        /// If anything throws, the transaction is disposed without Commit, which rolls back this
        /// chunk only.
        /// </summary>
        private GenericResponse InsertaInfo(
                                        int inicio,
                                        int fin,
                                        ref string tableName,
                                        List<string> columnas,
                                        SqliteConnection m_dbConnection,
                                        DataTable dataTable,
                                        SqliteConnection m_ConnectionMonitoreo)
        {
            int iterator = inicio;
            try
            {
                using (var transaccion = m_dbConnection.BeginTransaction())
                {
                    IList<string> values = null;
                    IList<string> columnsCSV = null;
                    for (; iterator < fin; iterator++)
                    {
                        List<string> asignacion = null;
                        if (ASGINACION_LATLNG)
                        {
                            // Coordinates count as missing when either text is empty or exactly
                            // "0"; a value such as "0.0" is kept.
                            if (dataTable.Rows[iterator]["LONGITUD"].ToString() == "" || dataTable.Rows[iterator]["LATITUD"].ToString() == "" ||
                                dataTable.Rows[iterator]["LONGITUD"].ToString() == "0" || dataTable.Rows[iterator]["LATITUD"].ToString() == "0")
                            {
                                // A row without coordinates and without CODIGO_LOCALIZACION stops
                                // the chunk.
                                if (dataTable.Rows[iterator]["CODIGO_LOCALIZACION"].ToString() == "") throw new ArgumentException("No existe el campo de Código de Localización. Registro " + dataTable.Rows[iterator]["NUM_REGISTRO"].ToString());

                                string query = "";

                                // SISMO rows with country 52 take the first coordinate pair.
                                if (dataTable.Rows[iterator]["RAMO"].ToString() == "SISMO" && dataTable.Rows[iterator]["CLAVE_PAIS"].ToString() == "52")
                                {
                                    query = "SELECT Longitud1 as LNG,Latitud1 as LAT FROM TB_CodigoPostal WHERE CodigoPostal == $codigo;";
                                }
                                else
                                {
                                    // && binds tighter than ||: pair 1 is chosen when
                                    // PRIMERA_LINEA_MAR is null, or when it is "0" and the country
                                    // is 52; every other row takes pair 2.
                                    if (dataTable.Rows[iterator].IsNull("PRIMERA_LINEA_MAR")
                                        || dataTable.Rows[iterator]["PRIMERA_LINEA_MAR"].ToString() == "0" && dataTable.Rows[iterator]["CLAVE_PAIS"].ToString() == "52")
                                        query = "SELECT Longitud1 as LNG,Latitud1 as LAT FROM TB_CodigoPostal WHERE CodigoPostal == $codigo;";
                                    else
                                        query = "SELECT Longitud2 as LNG,Latitud2 as LAT FROM TB_CodigoPostal WHERE CodigoPostal == $codigo;";
                                }


                                var command = new SqliteCommand(query, m_ConnectionMonitoreo);
                                // The location code is passed as a text parameter, not
                                // concatenated into the query.
                                command.Parameters.AddWithValue("$codigo", dataTable.Rows[iterator]["CODIGO_LOCALIZACION"].ToString());
                                var reader = command.ExecuteReader();
                                if (reader.HasRows)
                                {
                                    asignacion = new List<string>();
                                    // Only the first match is used below (indexes 0 and 1);
                                    // further matches just lengthen the list.
                                    while (reader.Read())
                                    {
                                        asignacion.Add(reader.GetValue(0).ToString());
                                        asignacion.Add(reader.GetValue(1).ToString());
                                    }
                                    reader.Close();
                                }

                                else
                                {
                                    // No TB_CodigoPostal row for the code: the row is rejected
                                    // with the same message as a missing code.
                                    throw new ArgumentException("No existe el campo de Código de Localización. Registro " + dataTable.Rows[iterator]["NUM_REGISTRO"].ToString());
                                }
                            }
                        }

                        values = new List<string>();
                        columnsCSV = new List<string>();
                        List<SqliteParameter> parametros = new List<SqliteParameter>();

                        // Walks the SQLite column order and keeps only columns the Access table
                        // also has, so the INSERT names exactly the copied columns.
                        foreach (var item in columnas)
                        {
                            StringBuilder sb = new StringBuilder(item);
                            if (dataTable.Columns.Contains(sb.ToString()))
                            {
                                string Valor = dataTable.Rows[iterator][sb.ToString()].ToString();
                                if (asignacion != null)
                                {
                                    if (sb.ToString() == "LONGITUD") Valor = asignacion[0];
                                    if (sb.ToString() == "LATITUD") Valor = asignacion[1];
                                }
                                // For portfolios other than type 1 the date columns are not copied
                                // and stay NULL.
                                if (info.TipoCartera != 1 && (sb.ToString() == "FECHA_INICIO" || sb.ToString() == "FECHA_FIN"))
                                {
                                    continue;
                                }
                                else if (info.TipoCartera == 1 && (sb.ToString() == "FECHA_INICIO" || sb.ToString() == "FECHA_FIN"))
                                {
                                    // Type 1 dates are parsed with the current culture and stored
                                    // as ISO text; an empty or unparsable value throws and fails
                                    // the chunk.
                                    Valor = DateTime.Parse(Valor).ToString("yyyy-MM-ddTHH:mm:ss");
                                }
                                // Empty text becomes a literal NULL, so the column DEFAULT does
                                // not apply and NOT NULL columns reject the row with a
                                // SqliteException.
                                if (Valor == "")
                                    values.Add("NULL");
                                else
                                {
                                    // The placeholder is named from the count before the parameter
                                    // is added, so both match. Example: values "x", "", "y" give
                                    // $p0, NULL, $p1.
                                    values.Add("$p" + parametros.Count);
                                    parametros.Add(new SqliteParameter("$p" + parametros.Count, Valor));
                                }
                                // Quoting lets names such as AÑO_CONSTRUCCION or the extra F_
                                // columns be written as identifiers.
                                columnsCSV.Add(QuoteIdentifier(item));
                            }
                        }

                        StringBuilder queryface = new StringBuilder();
                        // tableName goes in unquoted; the callers here pass only the fixed table
                        // names.
                        queryface.AppendFormat("insert into {0} ({1}) values ({2});",
                            tableName, string.Join(",", columnsCSV), string.Join(",", values));
                        var commandInserta = new SqliteCommand(queryface.ToString(), m_dbConnection);
                        commandInserta.Parameters.AddRange(parametros);

                        commandInserta.ExecuteNonQuery();
                    }

                    //Al final confirma los inserts por lotes
                    transaccion.Commit();
                }

                return new GenericResponse() { Success = true };
            }
            catch (SqliteException ex)
            {
                _logger.LogError("InsertaInfo", ex);

                // Keeps the text between the first and second colon of the SQLite message; the
                // record number is 1-based across the whole table.
                return new GenericResponse() { Mensaje = "Registro " + (iterator + 1).ToString() + ": Revise el campo: " + ex.Message.Split(':')[1] };
            }
            catch (Exception ex)
            {
                _logger.LogError("InsertaInfo", ex);

                // Covers other errors, such as a failed date parse or an unknown location code,
                // with the full exception text.
                return new GenericResponse() { Mensaje = "Registro " + (iterator + 1).ToString() + ": " + ex.Message };
            }
        }
        /// <summary>
        /// Copies a whole Access table into the SQLite table of the same name in one transaction,
        /// without the coordinate or date handling of InsertaInfo. On error the transaction is
        /// rolled back explicitly, so none of this call's rows remain, and the message names the
        /// 1-based failing row.
        /// </summary>
        private GenericResponse FillTable(DataSet dataSet, OleDbConnection conn, string tableName, List<string> columnas, SqliteConnection m_dbConnection)
        {
            int iterator = 0;
            SqliteTransaction transaccion = null;
            try
            {

                DataTable dataTable = dataSet.Tables.Add(tableName);
                using (OleDbCommand cmd = new OleDbCommand("SELECT * from " + tableName, conn))
                {
                    OleDbDataAdapter adapter = new OleDbDataAdapter(cmd);
                    adapter.Fill(dataTable);
                }
                transaccion = m_dbConnection.BeginTransaction();
                IList<string> values = null;
                IList<string> columnsCSV = null;
                for (; iterator < dataTable.Rows.Count; iterator++)
                {
                    values = new List<string>();
                    columnsCSV = new List<string>();
                    List<SqliteParameter> parametros = new List<SqliteParameter>();
                    foreach (var item in columnas)
                    {
                        StringBuilder sb = new StringBuilder(item);
                        if (dataTable.Columns.Contains(sb.ToString()))
                        {
                            string Valor = dataTable.Rows[iterator][sb.ToString()].ToString();
                            if (Valor == "")
                                values.Add("NULL");
                            else
                            {
                                values.Add("$p" + parametros.Count);
                                parametros.Add(new SqliteParameter("$p" + parametros.Count, Valor));
                            }
                            columnsCSV.Add(QuoteIdentifier(item));
                        }
                    }


                    StringBuilder queryface = new StringBuilder();
                    queryface.AppendFormat("insert into {0} ({1}) values ({2});",
                        tableName, string.Join(",", columnsCSV), string.Join(",", values));
                    var commandInserta = new SqliteCommand(queryface.ToString(), m_dbConnection);
                    commandInserta.Parameters.AddRange(parametros);

                    commandInserta.ExecuteNonQuery();

                }
                transaccion.Commit();
                return new GenericResponse() { Success = true };
            }
            catch (SqliteException ex)
            {
                if (transaccion != null) transaccion.Rollback();
                _logger.LogError("FillTable", ex);

                return new GenericResponse() { Mensaje = "Registro " + (iterator + 1).ToString() + ": Revise el campo: " + ex.Message.Split(':')[1] };
            }
            catch (Exception ex)
            {
                if (transaccion != null) transaccion.Rollback();
                _logger.LogError("FillTable", ex);

                return new GenericResponse() { Mensaje = "Registro " + (iterator + 1).ToString() + ":" + ex.Message };
            }
        }
        public List<string> ColumnasSqlite(string tableName, SqliteConnection connection)
        {
            try
            {
                SqliteCommand command = new SqliteCommand("PRAGMA table_info(" + tableName + ")", connection);
                var reader = command.ExecuteReader();
                List<string> headers = new List<string>();

                while (reader.Read())
                {
                    object columnValue = reader.GetValue(1);
                    headers.Add(columnValue.ToString());
                }
                reader.Close();

                return headers;
            }
            catch (Exception ex)
            {
                _logger.LogError("FillTable", ex);

                return null;
            }
        }

        /// <summary>
        /// Wraps the name in double quotes and doubles any embedded quote: a"b becomes "a""b".
        /// </summary>
        private static string QuoteIdentifier(string name)
        {
            return "\"" + name.Replace("\"", "\"\"") + "\"";
        }
    }
}
