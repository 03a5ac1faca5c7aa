/*
 * Copies a template Access .mdb file from the application's Layout folder to pathFile and builds
 * an OLE DB connection string for the copy. It then runs SQL on a connection that the caller opens
 * with that string. The expected order is CreateDataBase, then opening the connection,
 * BeginTransaction, repeated WriteRow calls and CommitTransaction, then optionally
 * CloseWriterRHMex, and finally CloseWriter. The transaction field links BeginTransaction,
 * WriteRow and CommitTransaction.
 */
using System.Data.OleDb;
using Microsoft.Extensions.Logging;

namespace NorroRo.Core.Access
{
    public class WriterAccess
    {
        readonly NorroRo.Common.TIPO_CARTERA tipo;
        readonly string pathFile;
        readonly ILogger _logger;
        /// <summary>
        /// Format template whose {0} is replaced by pathFile when the database is created.
        /// </summary>
        public string connectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};";
        /// <summary>
        /// Stays null until CreateConnectionAccess succeeds.
        /// </summary>
        public string Connection;
        /// <summary>
        /// Set only by BeginTransaction and shared by WriteRow and CommitTransaction.
        /// </summary>
        OleDbTransaction transaction;

        public WriterAccess(NorroRo.Common.TIPO_CARTERA tipo, string pathFile, ILogger logger)
        {
            this.tipo = tipo;
            this.pathFile = pathFile;
            _logger = logger;
        }

        public bool CreateDataBase(bool colectiva)
        {
            return CreateConnectionAccess(colectiva);
        }

        public bool CreateDataBase(bool colectiva, NorroRo.Common.RAMO ramo)
        {
            return CreateConnectionAccess(colectiva, ramo);
        }

        public void BeginTransaction(OleDbConnection connection)
        {
            transaction = connection.BeginTransaction();
        }
        public void CommitTransaction(OleDbConnection connection)
        {
            // Commits whatever BeginTransaction stored, so BeginTransaction must run first or this
            // dereferences null.
            transaction.Commit();
        }

        /// <summary>
        /// For AUTO, ramo is ignored. For other portfolio types, every ramo except HIDRO uses the
        /// same templates as AUTO.
        /// </summary>
        private bool CreateConnectionAccess(bool colectiva, NorroRo.Common.RAMO ramo = NorroRo.Common.RAMO.NA)
        {
            try
            {
                string currentDirectory = AppDomain.CurrentDomain.BaseDirectory;
                string fileName = "";
                // For example, ACTUALIZADA with colectiva true picks Colectiva_A.mdb whatever ramo
                // is. Any other type with HIDRO and colectiva false picks
                // Independiente_RH-Mex_R.mdb.
                if (tipo == NorroRo.Common.TIPO_CARTERA.ACTUALIZADA)
                {
                    if (colectiva)
                        fileName = "Colectiva_A.mdb";
                    else
                        fileName = "Independiente_A.mdb";
                }
                else
                {
                    // MEx
                    if (ramo == NorroRo.Common.RAMO.HIDRO)
                    {
                        if (colectiva)
                            fileName = "Colectiva_RH-Mex_R.mdb";
                        else
                            fileName = "Independiente_RH-Mex_R.mdb";
                    }
                    else
                    {
                        // Default Vida
                        if (colectiva)
                            fileName = "Colectiva_A.mdb";
                        else
                            fileName = "Independiente_A.mdb";
                    }

                }

                var path = Path.Combine(currentDirectory, "Layout", fileName);
                // A missing template throws here, and the general catch below logs it and returns
                // false.
                if (!File.Exists(path))
                {
                    throw new FileNotFoundException(string.Format("Archivo no encontrado: {0}", path));
                }

                // Overwrite is true, so an existing file at pathFile is replaced by a fresh
                // template copy.
                File.Copy(path, pathFile, true);

                Connection = string.Format(connectionString, pathFile);
                return true;
            }
            catch (OleDbException err)
            {
                // OLE DB errors are rethrown wrapped, while all other exceptions are logged and
                // turned into a false result.
                throw new Exception("Error al realizar operaciones de Access", err);
            }
            catch (Exception err)
            {
                _logger.LogError(err, "CreateConnectionAccess");
                return false;
            }
        }

        public List<string> GetColumnsTable(string tableName)
        {
            return null;
        }

        public void WriteRow(string query, OleDbConnection connection)
        {
            // Passing the stored transaction enlists the statement in the open transaction; the
            // query text runs exactly as given.
            OleDbCommand command = new OleDbCommand(query, connection, transaction);
            command.ExecuteNonQuery();
            command.Dispose();
        }

        public void CloseWriterRHMex(OleDbConnection connection)
        {
            // Rebuild rrc1 through temp_weltezo so its rows are stored in IDENTIFICADOR order.
            // These commands are created without the stored transaction.
            var sql = "SELECT * INTO temp_weltezo FROM(SELECT * FROM rrc1 ORDER BY IDENTIFICADOR ASC);";
            OleDbCommand cmd = new OleDbCommand(sql, connection);
            cmd.ExecuteNonQuery();
            cmd.Dispose();

            // SELECT INTO creates its target table, so rrc1 must be dropped before it is recreated
            // from the temporary copy.
            sql = "DROP TABLE rrc1;";
            cmd = new OleDbCommand(sql, connection);
            cmd.ExecuteNonQuery();
            cmd.Dispose();

            sql = "SELECT * INTO rrc1 FROM(SELECT * FROM temp_weltezo ORDER BY IDENTIFICADOR ASC);";
            cmd = new OleDbCommand(sql, connection);
            cmd.ExecuteNonQuery();
            cmd.Dispose();

            sql = "DROP TABLE temp_weltezo;";
            cmd = new OleDbCommand(sql, connection);
            cmd.ExecuteNonQuery();
            cmd.Dispose();

            // IDENTIFICADOR is removed only after both ordered copies, because they sort on it.
            // Running this method a second time would fail at the first ORDER BY.
            sql = "ALTER TABLE rrc1 DROP COLUMN IDENTIFICADOR;";
            cmd = new OleDbCommand(sql, connection);
            cmd.ExecuteNonQuery();
            cmd.Dispose();
        }

        public void CloseWriter(OleDbConnection connection)
        {
            try
            {
                // Close and Dispose failures are logged, not rethrown.
                connection.Close();
                connection.Dispose();
                // This clears only the local parameter, so the caller's variable still refers to
                // the disposed connection.
                connection = null;
            }
            catch (Exception err)
            {
                _logger.LogError(err, "CloseWriter");
                connection = null;
            }
        }
    }
}
