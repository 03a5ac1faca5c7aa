using WELTEZO.WebAuth.Models.Entities;
using Microsoft.AspNetCore.Identity;
using Microsoft.AspNetCore.Identity.EntityFrameworkCore;
using NorroRo.Common;
using NorroRo.Database.Models.Entity;
using Microsoft.EntityFrameworkCore;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Oracle.ManagedDataAccess.Client;
using System.Data.Common;
using System.Data.OleDb;
using Microsoft.Data.SqlClient;
using NorroRo.Common.ViewsModels;
using NorroRo.Common.Plus;
using NorroRo.Common.Regulatorio;
using NorroRo.Config;
using NorroRo.Common.Config;
using System.Data;
using MySql.Data.MySqlClient;
using Newtonsoft.Json;

namespace NorroRo.Database.Models
{
    /// <summary>
    /// Clase DbContext para administrar la base de datos.
    /// </summary>
    public class ApplicationDbContext : IdentityDbContext<AppUser, IdentityRole<Guid>, Guid>
    {
        /// <summary>
        /// Tabla Cartera de la Base de Datos.
        /// </summary>
        public DbSet<TB_Cartera> TB_Cartera { get; set; }

        /// <summary>
        /// Tabla Incisos de la Base de Datos.
        /// </summary>
        public DbSet<TB_Inciso> TB_Inciso { get; set; }

        /// <summary>
        /// Tabla Capa de la Base de Datos.
        /// </summary>
        public DbSet<TB_Capa> TB_Capa { get; set; }

        /// <summary>
        /// Tabla Poliza de la Base de Datos.
        /// </summary>
        public DbSet<TB_Poliza> TB_Poliza { get; set; }
        /// <summary>
        /// Tabla CodigoPostal de la Base de Datos.
        /// </summary>
        public DbSet<TB_CodigoPostal> TB_CodigoPostal { get; set; }

        /// <summary>
        /// Tabla Notificacion de la Base de Datos.
        /// </summary>
        public DbSet<TB_Notificacion> TB_Notificacion { get; set; }

        /// <summary>
        /// Tabla Queue de la Base de Datos.
        /// </summary>
        public DbSet<TB_Queue> TB_Queue { get; set; }

        /// <summary>
        /// Tabla Evaluacion de la Base de Datos.
        /// </summary>
        public DbSet<TB_Evaluacion> TB_Evaluacion { get; set; }

        /// <summary>
        /// Tabla Resultado de la Base de Datos
        /// </summary>
        public DbSet<TB_Resultado> TB_Resultado { get; set; }

        /// <summary>
        /// Tabla Configuacion del Sistema en la Base de Datos
        /// </summary>
        public DbSet<TB_Configuracion> TB_Configuracion { get; set; }

        /// <summary>
        /// Tabla Campania de la base de datos
        /// </summary>
        public DbSet<TB_Campania> TB_Campania { get; set; }

        /// <summary>
        /// Tabla Inspeccion de la base de datos.
        /// </summary>
        public DbSet<TB_Inspeccion> TB_Inspeccion { get; set; }

        /// <summary>
        /// Tabla Localizacion de la base de datos.
        /// </summary>
        public DbSet<TB_Localizacion> TB_Localizacion { get; set; }
        /// <summary>
        /// Constructor de la clase ApplicationDbContext.
        /// </summary>
        /// <param name="options"></param>
        public ApplicationDbContext(DbContextOptions options) : base(options)
        {

        }

        /// <summary>
        /// Funcion para modificar opciones de configuracion de la base de datos.
        /// </summary>
        /// <param name="optionsBuilder"></param>
        protected override void OnConfiguring(DbContextOptionsBuilder optionsBuilder)
        {
           
        }

        /// <summary>
        /// Funcion para modificar opciones del modelado de la base de datos.
        /// </summary>
        /// <param name="modelBuilder"></param>
        protected override void OnModelCreating(ModelBuilder modelBuilder)
        {
            // Unique index on the Cartera column, so two portfolios can never share the same
            // value; a duplicate is rejected by the database when SaveChanges runs, not by EF in
            // memory.
            modelBuilder.Entity<TB_Cartera>().HasIndex(p => new { p.Cartera }).IsUnique(true);
            // Non-unique index on CP: many TB_CodigoPostal rows may share one code, and the index
            // only speeds lookups by code.
            modelBuilder.Entity<TB_CodigoPostal>().HasIndex(b => b.CP);
            // RAMO is stored as its underlying int, not as text, so renumbering the enum changes
            // the meaning of rows already saved; the stored-procedure readers below also parse
            // this column as an int and cast it back to RAMO.
            modelBuilder.Entity<TB_Inciso>().Property(c => c.RAMO).HasConversion<int>();
            // Named index "RAMO_Index" on the item's RAMO column, so migrations produce a stable
            // index name instead of the generated one.
            modelBuilder.Entity<TB_Inciso>().HasIndex(p => new { p.RAMO }, "RAMO_Index");
            // The portfolio's owner is configured with no collection on AppUser and NoAction on
            // delete: removing a user does not cascade to their portfolios, so a user who still
            // owns portfolios cannot be deleted while the foreign key points at them.
            modelBuilder.Entity<TB_Cartera>()
            .HasOne(i => i.AppUser).WithMany().OnDelete(DeleteBehavior.NoAction);

            // Configures the portfolio–policy link from the portfolio side; the block that follows
            // configures the same foreign key from the policy side, so both must keep the same
            // delete behaviour or they conflict.
            modelBuilder.Entity<TB_Cartera>()
                .HasMany(e => e.Polizas)
                .WithOne(i => i.Cartera)
                .OnDelete(DeleteBehavior.Cascade);

            // Same relationship as above, seen from TB_Poliza; deleting a portfolio cascades to
            // all of its policies.
            modelBuilder.Entity<TB_Poliza>()
                .HasOne<TB_Cartera>(e => e.Cartera)
                .WithMany(i => i.Polizas)
                .OnDelete(DeleteBehavior.Cascade);

            // Deleting a policy cascades to its items in the database, which is why DeleteCartera
            // can remove TB_Poliza rows without deleting TB_Inciso rows itself.
            modelBuilder.Entity<TB_Poliza>()
                .HasMany(e => e.Incisos)
                .WithOne(i => i.Poliza)
                .OnDelete(DeleteBehavior.Cascade);


            // Deleting an evaluation cascades to its result rows (ResultadosItems).
            modelBuilder.Entity<TB_Evaluacion>()
                .HasMany(e => e.ResultadosItems)
                .WithOne(i => i.Evaluacion)
                .OnDelete(DeleteBehavior.Cascade);

            // Deleting a portfolio also cascades to its evaluations; DeleteCartera still deletes
            // them explicitly before the portfolio row.
            modelBuilder.Entity<TB_Cartera>()
                .HasMany(e => e.Evaluaciones)
                .WithOne(e => e.Cartera)
                .OnDelete(DeleteBehavior.Cascade);

            // Adds the JSON conversions for the TB_Evaluacion list and object properties defined
            // in the nested class below.
            modelBuilder.ApplyConfiguration(new TB_EvaluacionConfiguration());

            // The base IdentityDbContext builds the user, role, claim and login tables keyed by
            // Guid; without this call those entities would not be mapped.
            base.OnModelCreating(modelBuilder);
        }

        /// <summary>
        /// Funcion para obtener el siguiente registro de una sequencia en la base de datos Oracle.
        /// </summary>
        /// <param name="table">Nombre de la tabla asociada a la secuencia</param>
        /// <returns></returns>
        public string GetOracleSquence(string table)
        {
            // Stays empty when the table has no identity column, so callers can tell "no sequence"
            // ("") from "query failed" (null).
            string result = "";
            try
            {
                // Uses the context's existing connection without opening it, so the connection
                // must already be open; with a non-Oracle provider the cast yields null, the next
                // line throws, and the catch returns null.
                using (OracleCommand command = Database.GetDbConnection().CreateCommand() as OracleCommand)
                {
                    // For an identity column, DATA_DEFAULT in ALL_TAB_COLUMNS holds the default
                    // expression that reads the column's generated sequence with nextval, which is
                    // the form ORACLE_INSERT_QUERY takes as its sequence argument. The table name
                    // must match the dictionary exactly, including case.
                    command.CommandText = "SELECT DATA_DEFAULT FROM ALL_TAB_COLUMNS WHERE TABLE_NAME = :tableName AND IDENTITY_COLUMN = 'YES'";
                    // A null table name is bound as NULL; "TABLE_NAME = NULL" matches no rows, so
                    // the method returns "" rather than failing.
                    command.Parameters.Add(new OracleParameter("tableName", (object)table ?? DBNull.Value));
                    /* Leer la columna LONG completa */
                    command.InitialLONGFetchSize = -1;
                    // InitialLONGFetchSize = -1 (set just above) makes the reader fetch the whole
                    // LONG value; without it the LONG DATA_DEFAULT column would not be read in
                    // full.
                    OracleDataReader dr = command.ExecuteReader();
                                       
                    // Only the first row is used; a table has at most one identity column, so the
                    // break just stops the loop early.
                    while (dr.Read())
                    {
                        // GetOracleString reads the LONG column as text; the Value of that string
                        // is the default expression itself.
                        result = dr.GetOracleString(0).Value;
                        break;                        
                    }
                    // The reader is closed before the command is disposed at the end of the using
                    // block.
                    dr.Close();
                }
            }catch ( Exception ex )
            {
                // Any failure (wrong provider, closed connection, dictionary access error)
                // collapses into null; the exception is discarded.
                return null;
            }
            return result;
        }
        /// <summary>
        /// Creates a command on the context's connection, typed by the provider named in the
        /// configuration rather than by the connection actually in use.
        /// </summary>
        private DbCommand GetCommand()
        {
            // The configuration is read again for each comparison; if the configured type does not
            // match the real connection, the "as" cast returns null instead of throwing.
            if (ConfigManager.GetConfig().TypeServerDataBase == NorroRo.Common.Config.TypeServerDataBase.SQLSERVER)
                return Database.GetDbConnection().CreateCommand() as SqlCommand;
            else if (ConfigManager.GetConfig().TypeServerDataBase == NorroRo.Common.Config.TypeServerDataBase.ORACLE)
                return Database.GetDbConnection().CreateCommand() as OracleCommand;

            // MySQL and any other configured type reach this line, so SQL_NonQuery cannot be used
            // with them; MYSQL_INSERT_QUERY is the MySQL path.
            throw new NotImplementedException("Proveedor no configurado");
        }

        /// <summary>
        /// Funcion para ejecutar consultas que no retornan un resultado directo
        /// </summary>
        /// <param name="command">Parametro de tipo cadena con la consulta SQL o CommandText</param>
        /// <returns></returns>
        public async Task<bool> SQL_NonQuery(string command, string sequence = null)
        {
            // GetCommand is called outside the try, so a NotImplementedException for an
            // unsupported provider reaches the caller instead of becoming false.
            using (DbCommand cmd = GetCommand())
            {
                // The text runs as given, with no parameters attached, so any values must already
                // be embedded in the command string.
                cmd.CommandText = command;
                try
                {
                    // The connection must already be open; on a closed connection this throws and
                    // the method returns false.
                    await cmd.ExecuteNonQueryAsync();
                    // True only means the command ran without an exception; a statement that
                    // affects zero rows still returns true.
                    return true;                                                            
                }
                catch (Exception ex)
                {
                    // Every exception, including SQL errors and timeouts, becomes false and its
                    // details are discarded.
                    return false;
                }
            }
        }

        /// <summary>
        /// Funcion para ejecutar consultas de insercion en MySQL que retornan el ultimo ID insertado.
        /// </summary>
        /// <param name="command">Parametro de tipo cadena con la consulta SQL o CommandText</param>
        /// <returns></returns>
        public int MYSQL_INSERT_QUERY(string command)
        {
            // Returns the generated id of the inserted row, or 0 on any failure, so 0 cannot be
            // told apart from an error.
            try
            {
                // As with the other helpers, the connection is used as it is; a non-MySQL provider
                // makes the cast null and the call fails into the catch.
                using (MySqlCommand cmd = Database.GetDbConnection().CreateCommand() as MySqlCommand)
                {
                    cmd.CommandText = command;
                    // ExecuteNonQuery runs the insert; the affected-row count is not checked here,
                    // unlike the Oracle helper.
                    cmd.ExecuteNonQuery();
                    // LastInsertedId is a long and is narrowed with an unchecked cast: an id above
                    // int.MaxValue wraps to a negative or wrong number instead of throwing.
                    return (int)cmd.LastInsertedId;
                }
            }
            catch (Exception ex)
            {
                // Any exception, including a null command, ends here and returns 0.
                return 0;
            }
        }

        /// <summary>
        /// Funcion para ejecutar consultas para Oracle SQL que retorna un escalar. Ejemplo, InsertQuery,
        /// </summary>
        /// <param name="command">Parametro de tipo cadena con la consulta Oracle SQL.</param>
        /// <param name="sequence">(OPCIONAL) Parametro de tipo cadena con el nombre del secuencial utilizado en el Query.</param>
        /// <returns></returns>
        public int ORACLE_INSERT_QUERY(string command, string sequence = null)
        {
            // Holds the id read from the sequence; it stays 0 if the currval query returns no row.
            int index = 0;
            try
            {
                // Same command is reused for the insert and for the follow-up currval query, so
                // both run in the same session on the same connection.
                using (OracleCommand cmd = Database.GetDbConnection().CreateCommand() as OracleCommand)
                {
                    cmd.CommandText = command;
                    // OracleXmlCommandType.None makes the text run as ordinary SQL, not as an XML
                    // save or query operation.
                    cmd.XmlCommandType = OracleXmlCommandType.None;
                    // An insert that affects no rows returns 0 at once, the same value as a
                    // failure.
                    if (cmd.ExecuteNonQuery() > 0)
                    {
                        // Without a sequence name the method never reads an id; see the return at
                        // the end of the try.
                        if (sequence != null)
                        {                            
                            // Rewrites the sequence's nextval call to currval, e.g.
                            // "MY_SEQ.nextval" becomes "SELECT MY_SEQ.currval FROM DUAL". currval
                            // gives the value this session just drew during the insert. Replace is
                            // case-sensitive, so the argument must spell "nextval" in lowercase.
                            cmd.CommandText = string.Format("SELECT {0} FROM DUAL", sequence.Replace("nextval", "currval"));
                            // The reader is read for at most one row; DUAL returns exactly one.
                            OracleDataReader dr = cmd.ExecuteReader();
                            while (dr.Read())
                            {
                                // GetInt32 expects the sequence value to fit in an int.
                                index = dr.GetInt32(0);                                
                                break;
                            }
                            // The reader is closed before the command is disposed.
                            dr.Close();
                        }
                    }
                    else
                        return 0;
                }
                // With a sequence the caller gets the new id; without one, 1 only signals that at
                // least one row was inserted.
                if (sequence != null)
                    return index;
                else
                    return 1;
            }
            catch (Exception ex)
            {
                // Every exception returns 0, which callers cannot separate from "no rows
                // inserted".
                return 0;
            }
        }

        /* HELPER QUERIES */
        /// <summary>
        /// Función para eliminar todo lo asociado a la cartera.
        /// </summary>
        /// <param name="carteraId"></param>
        /// <returns>Retorna el numero de registros eliminados de la tabla Cartera.</returns>
        public async Task<int> DeleteCartera(int carteraId)
        {
            // The two branches run the same deletes in the same order; they differ only in
            // quoting. The non-MySQL branch double-quotes identifiers (exact-case names for
            // Oracle, quoted identifiers for SQL Server); the MySQL branch uses bare names and
            // backticks around Key.
            if (ConfigManager.GetConfig().TypeServerDataBase != TypeServerDataBase.MYSQL)
            {
                // Evaluations are loaded first because configuration rows are keyed by text built
                // from the evaluation id and are not linked by a foreign key; once TB_Evaluacion
                // is deleted those ids would be lost. AsNoTracking keeps the loaded rows out of
                // the change tracker.
                var evaluaciones = await TB_Evaluacion.Where(i => i.CarteraId == carteraId).AsNoTracking().ToListAsync();
                // With no evaluations the configuration cleanup is skipped; the deletes below
                // still run.
                if(evaluaciones.Count > 0)
                {
                    // One DELETE per evaluation, each sent separately.
                    foreach(var item in evaluaciones)
                    {
                        // The configuration key is "E_" followed by the evaluation id, e.g.
                        // EvaluacionId 42 deletes the row whose Key is 'E_42'.
                        await Database.ExecuteSqlRawAsync(string.Format("DELETE FROM \"TB_Configuracion\" WHERE \"Key\" = '{0}'", "E_"+item.EvaluacionId));
                    }
                }
                // The 60-second timeout applies to every later command on this context instance,
                // not only to this method; the configuration deletes above still use the earlier
                // timeout.
                Database.SetCommandTimeout(60);
                // Policies go first; their items are removed by the policy → item cascade from the
                // model, when the schema enforces it.
                await Database.ExecuteSqlRawAsync(string.Format("DELETE FROM \"TB_Poliza\" WHERE \"CarteraId\" = {0}", carteraId));
                // Campaigns are deleted before the portfolio so no row still references it when
                // the TB_Cartera row is removed.
                await Database.ExecuteSqlRawAsync(string.Format("DELETE FROM \"TB_Campania\" WHERE \"CarteraId\" = {0}", carteraId));
                // Evaluations go before the portfolio; their result rows follow through the
                // evaluation → result cascade.
                await Database.ExecuteSqlRawAsync(string.Format("DELETE FROM \"TB_Evaluacion\" WHERE \"CarteraId\" = {0}", carteraId));
                // The returned count comes only from the TB_Cartera delete: 1 when the portfolio
                // existed, 0 when it did not. Each statement commits on its own unless the caller
                // has started a transaction.
                return await Database.ExecuteSqlRawAsync(string.Format("DELETE FROM \"TB_Cartera\" WHERE \"CarteraId\" = {0}", carteraId));
            }
            else
            {
                // Same lookup as the non-MySQL branch; the ids feed the "E_" configuration keys
                // below.
                var evaluaciones = await TB_Evaluacion.Where(i => i.CarteraId == carteraId).AsNoTracking().ToListAsync();
                // Skips the configuration cleanup when the portfolio has no evaluations.
                if (evaluaciones.Count > 0)
                {
                    foreach (var item in evaluaciones)
                    {
                        // Key is wrapped in backticks because KEY is a reserved word in MySQL; the
                        // trailing semicolon is part of the string sent.
                        await Database.ExecuteSqlRawAsync(string.Format("DELETE FROM TB_Configuracion WHERE `Key` = '{0}';", "E_" + item.EvaluacionId));
                    }
                }
                // Same context-wide timeout change as in the other branch.
                Database.SetCommandTimeout(60);
                // Policies first, items following through the cascade.
                await Database.ExecuteSqlRawAsync(string.Format("DELETE FROM TB_Poliza WHERE CarteraId = {0};", carteraId));
                // Campaigns before the portfolio row.
                await Database.ExecuteSqlRawAsync(string.Format("DELETE FROM TB_Campania WHERE CarteraId = {0};", carteraId));
                // Evaluations before the portfolio row.
                await Database.ExecuteSqlRawAsync(string.Format("DELETE FROM TB_Evaluacion WHERE CarteraId = {0};", carteraId));
                // Returns the number of TB_Cartera rows removed, 0 or 1 for a given id.
                return await Database.ExecuteSqlRawAsync(string.Format("DELETE FROM TB_Cartera WHERE CarteraId = {0};", carteraId));
            }
        }

        #region Procedures
        /* PROCEDURES PARA CONSULTA */
        /// <summary>
        /// Funcion para ejecutar Procedimientos Almacenados que pueden retornar un valor.
        /// </summary>
        /// <param name="CarteraId">ID dela cartera que contiene la póliza a verificar.</param>
        /// <param name="PolizaId">ID de la póliza a verificar.</param>
        /// <returns>Retorna la suma de los valores PMA de cada inciso.</returns>
        /// 
        [Obsolete("Se ha cambiado el método a LINQ para una mejor compatibilidad con otros servidores de base de datos.")]
        public async Task<ProcedureResponse> SP_VA_Inicisos(int CarteraId, int PolizaId)
        {
            // The command comes from the context's connection while the parameters are
            // SqlParameter objects, so this method only works when the provider is SQL Server.
            using (var command = Database.GetDbConnection().CreateCommand())
            {
                try
                {
                    // StoredProcedure makes SqlClient call SP_VA_INCISOS by name and bind the
                    // parameters by their names, not by position.
                    command.CommandType = CommandType.StoredProcedure;
                    // Calls the procedure SP_VA_INCISOS; the output @Total parameter below carries
                    // its result.
                    command.CommandText = "SP_VA_INCISOS";

                    /* Parametro de OUTPUT TOTAL */
                    var Param_OUT_Total = new SqlParameter("@Total", SqlDbType.BigInt)
                    {
                        DbType = DbType.Double,
                        Direction = ParameterDirection.Output
                    };
                    /* INTEGER RETURN RESPONSE */
                    var Param_RETURN_Value = new SqlParameter()
                    {
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.ReturnValue
                    };
                    /* PARAMETRO NULLABLE */
                    object nulVal = null;
                    // A CarteraId of 0 is sent as NULL, which the procedure receives as "no
                    // portfolio filter".
                    if (CarteraId == 0)
                        nulVal = DBNull.Value;
                    else
                        nulVal = CarteraId;

                    /* CONFIGURACION DEL PARAMETRO OPCIONAL */
                    SqlParameter Param_CarteraId = new SqlParameter("@CarteraId", nulVal)
                    {
                        /* INPUT PARAM */
                        Direction = ParameterDirection.Input,
                        SqlDbType = SqlDbType.Int,
                        IsNullable = true,
                    };

                    // Same rule for PolizaId: 0 becomes NULL. nulVal is reused for each parameter,
                    // and each SqlParameter keeps the value given when it was created.
                    if (PolizaId == 0)
                        nulVal = DBNull.Value;
                    else
                        nulVal = PolizaId;
                    /* CONFIGURACION DEL PARAMETRO OPCIONAL */
                    SqlParameter Param_PolizaId = new SqlParameter("@PolizaId", nulVal)
                    {
                        IsNullable = true,
                        SqlDbType = SqlDbType.Int,
                        /* INPUT PARAM */
                        Direction = ParameterDirection.Input
                    };

                    /* AGREGAR LOS PARAMETROS AL COMMANDO Y LUEGO EJECUTAR LA CONSULTA CON EXECUTENONQUERYASYNC */
                    command.Parameters.Add(Param_CarteraId);
                    // Parameter order does not matter for a stored procedure call, because
                    // SqlClient matches the parameters by name.
                    command.Parameters.Add(Param_PolizaId);
                    // @Total was created as BigInt, but setting DbType to Double afterwards
                    // changes its SQL type to float, so the output comes back as a double.
                    command.Parameters.Add(Param_OUT_Total);
                    // The unnamed ReturnValue parameter receives the procedure's RETURN code.
                    command.Parameters.Add(Param_RETURN_Value);

                    /* EVALUAR SI HAY ERRORES EN LA EJECUCUION. */
                    try
                    {
                        // EF opens the connection here and CloseConnectionAsync in the finally
                        // block releases it, so the connection is not left open after the call.
                        await Database.OpenConnectionAsync();
                        // ExecuteNonQueryAsync is enough because the results arrive only through
                        // the output and return parameters.
                        await command.ExecuteNonQueryAsync();
                    }
                    catch (Exception ex)
                    {
                        // On failure only the state and the message are filled; RawData and
                        // CodeResponse keep their defaults.
                        return new ProcedureResponse()
                        {
                            dataBaseState = DataBaseState.ERROR,
                            Mensaje = ex.Message
                        };
                    }
                    finally
                    {
                        // Runs on both the error and the success path, before the output
                        // parameters are read.
                        await Database.CloseConnectionAsync();
                    }

                    /* PROCESAR LOS RESULTADOS */
                    return new ProcedureResponse()
                    {
                        dataBaseState = DataBaseState.OK,
                        RawData = Param_OUT_Total.Value.Equals(DBNull.Value) ? 0 : Convert.ToDouble(Param_OUT_Total.Value),
                        CodeResponse = (int)Param_RETURN_Value.Value
                    };

                }
                finally
                {
                    // Disposes the command before the using block disposes it again.
                    command?.Dispose();
                }
            }
        }

        /// <summary>
        /// Funcion para ejecutar Procedimientos Almacenados que pueden retornar un valor.
        /// </summary>
        /// <param name="CarteraId">ID dela cartera que contiene la póliza a verificar.</param>
        /// <param name="PolizaId">ID de la póliza a verificar.</param>
        /// <param name="ramo">Especificar el ramo de la póliza para mejorar la velocidad de conteo.</param>
        /// <returns>Retorna el total de incisos.</returns>
        /// 
        [Obsolete("Se ha cambiado el método a LINQ para una mejor compatibilidad con otros servidores de base de datos.")]
        public async Task<ProcedureResponse> SP_COUNT_ALL_Inicisos(int CarteraId, int PolizaId, RAMO ramo = RAMO.NA)
        {
            // Same SQL Server-only pattern as SP_VA_Inicisos, with an extra RAMO filter.
            using (var command = Database.GetDbConnection().CreateCommand())
            {
                try
                {
                    command.CommandType = CommandType.StoredProcedure;
                    // SP_COUNT_ALL_INCISOS returns its count in @Total.
                    command.CommandText = "SP_COUNT_ALL_INCISOS";

                    /* Parametro de OUTPUT TOTAL */
                    var Param_OUT_Total = new SqlParameter("@Total", SqlDbType.BigInt)
                    {
                        DbType = DbType.Double,
                        Direction = ParameterDirection.Output
                    };
                    /* INTEGER RETURN RESPONSE */
                    var Param_RETURN_Value = new SqlParameter()
                    {
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.ReturnValue
                    };
                    /* PARAMETRO NULLABLE */
                    object nulVal = null;
                    // 0 for CarteraId means "all portfolios" and is sent as NULL.
                    if (CarteraId == 0)
                        nulVal = DBNull.Value;
                    else
                        nulVal = CarteraId;
                    /* CONFIGURACION DEL PARAMETRO OPCIONAL */
                    SqlParameter Param_CarteraId = new SqlParameter("@CarteraId", nulVal)
                    {
                        /* INPUT PARAM */
                        Direction = ParameterDirection.Input,
                        SqlDbType = SqlDbType.Int,
                        IsNullable = true,
                    };

                    // 0 for PolizaId means "all policies" and is sent as NULL.
                    if (PolizaId == 0)
                        nulVal = DBNull.Value;
                    else
                        nulVal = PolizaId;

                    SqlParameter Param_PolizaId = new SqlParameter("@PolizaId", nulVal)
                    {
                        IsNullable = true,
                        SqlDbType = SqlDbType.Int,
                        /* INPUT PARAM */
                        Direction = ParameterDirection.Input
                    };

                    // RAMO.NA (the default) and RAMO.AMBOS both send NULL, so no branch filter is
                    // applied; any other value is sent as its int, matching how RAMO is stored.
                    if (ramo == RAMO.NA || ramo == RAMO.AMBOS)
                        nulVal = DBNull.Value;
                    else
                        nulVal = (int)ramo;

                    // @Ramo is an int parameter, matching the int column that RAMO is stored in.
                    SqlParameter Param_Ramo = new SqlParameter("@Ramo", nulVal)
                    {
                        IsNullable = true,
                        SqlDbType = SqlDbType.Int,
                        /* INPUT PARAM */
                        Direction = ParameterDirection.Input
                    };

                    /* AGREGAR LOS PARAMETROS AL COMMANDO Y LUEGO EJECUTAR LA CONSULTA CON EXECUTESCALARASYNC */
                    command.Parameters.Add(Param_CarteraId);
                    command.Parameters.Add(Param_PolizaId);
                    command.Parameters.Add(Param_Ramo);
                    command.Parameters.Add(Param_OUT_Total);
                    // Return code parameter, read after execution as in the other procedures.
                    command.Parameters.Add(Param_RETURN_Value);

                    /* EVALUAR SI HAY ERRORES EN LA EJECUCUION. */
                    try
                    {
                        await Database.OpenConnectionAsync();
                        // ExecuteScalarAsync is called, but its result is ignored; the count is
                        // read from @Total after the call.
                        await command.ExecuteScalarAsync();
                    }
                    catch (Exception ex)
                    {
                        // Any execution error becomes an ERROR response with the exception
                        // message.
                        return new ProcedureResponse()
                        {
                            dataBaseState = DataBaseState.ERROR,
                            Mensaje = ex.Message
                        };
                    }
                    finally
                    {
                        // Connection released on both paths.
                        await Database.CloseConnectionAsync();
                    }

                    /* PROCESAR LOS RESULTADOS */
                    return new ProcedureResponse()
                    {
                        dataBaseState = DataBaseState.OK,
                        RawData = Param_OUT_Total.Value.Equals(DBNull.Value) ? 0 : Convert.ToInt32(Param_OUT_Total.Value),
                        CodeResponse = (int)Param_RETURN_Value.Value
                    };

                }
                finally
                {
                    // Command disposed before the using block's own disposal.
                    command?.Dispose();
                }
            }
        }

        /// <summary>
        /// Funcion para ejecutar Procedimientos Almacenados que retornan el total de carteras.
        /// </summary>
        /// <param name="appUserId">Id del Usuario de tipo Guid.</param>
        /// <param name="cartera">Nombre de la cartera (Opcional).</param>
        /// <returns>Retorna el total de carteras.</returns>
        /// 
        [Obsolete("Se ha cambiado el método a LINQ para una mejor compatibilidad con otros servidores de base de datos.")]
        public async Task<ProcedureResponse> SP_COUNT_Cartera(Guid appUserId, string cartera = null)
        {
            // SQL Server-only portfolio count; the parameters are SqlParameter objects.
            using (var command = Database.GetDbConnection().CreateCommand())
            {
                try
                {
                    command.CommandType = CommandType.StoredProcedure;
                    // Calls SP_CountCarteras; its total comes back in @Total.
                    command.CommandText = "SP_CountCarteras";

                    /* Parametro de OUTPUT TOTAL */
                    var Param_OUT_Total = new SqlParameter("@Total", SqlDbType.BigInt)
                    {
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.Output
                    };
                    /* INTEGER RETURN RESPONSE */
                    var Param_RETURN_Value = new SqlParameter()
                    {
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.ReturnValue
                    };
                    /* PARAMETRO NULLABLE */
                    object nulVal = null;
                    // A null or empty name is sent as NULL (no name filter); SP_Get_All_Cartera
                    // sends "" as an empty string, so the two methods can filter differently for
                    // "".
                    if (string.IsNullOrEmpty(cartera))
                        nulVal = DBNull.Value;
                    else
                        nulVal = cartera;
                    /* CONFIGURACION DEL PARAMETRO OPCIONAL */
                    SqlParameter Param_Cartera = new SqlParameter("@Cartera", nulVal)
                    {
                        /* INPUT PARAM */
                        Direction = ParameterDirection.Input,
                        SqlDbType = SqlDbType.NVarChar,
                        IsNullable = true,
                    };

                    // Guid.Empty means "any user" and is sent as NULL.
                    if (appUserId.Equals(Guid.Empty))
                        nulVal = DBNull.Value;
                    else
                        nulVal = appUserId;

                    /* CONFIGURACION DEL PARAMETRO OPCIONAL */
                    SqlParameter Param_AppUserId = new SqlParameter("@AppUserId", nulVal)
                    {
                        IsNullable = true,
                        SqlDbType = SqlDbType.UniqueIdentifier,
                        /* INPUT PARAM */
                        Direction = ParameterDirection.Input
                    };

                    /* AGREGAR LOS PARAMETROS AL COMMANDO Y LUEGO EJECUTAR LA CONSULTA CON EXECUTENONQUERYASYNC */
                    command.Parameters.Add(Param_AppUserId);
                    // The parameters are matched by name, so the order in which they are added
                    // does not matter.
                    command.Parameters.Add(Param_Cartera);
                    // Here DbType Int32 turns @Total into an int output.
                    command.Parameters.Add(Param_OUT_Total);
                    // Return code parameter.
                    command.Parameters.Add(Param_RETURN_Value);

                    /* EVALUAR SI HAY ERRORES EN LA EJECUCUION. */
                    try
                    {
                        await Database.OpenConnectionAsync();
                        // Only the output and return parameters carry results.
                        await command.ExecuteNonQueryAsync();
                    }
                    catch (Exception ex)
                    {
                        // Error path: the state plus the message only.
                        return new ProcedureResponse()
                        {
                            dataBaseState = DataBaseState.ERROR,
                            Mensaje = ex.Message,
                        };
                    }
                    finally
                    {
                        // Connection released on both paths.
                        await Database.CloseConnectionAsync();
                    }

                    /* PROCESAR LOS RESULTADOS */
                    return new ProcedureResponse()
                    {
                        dataBaseState = DataBaseState.OK,
                        RawData = Convert.ToInt32(Param_OUT_Total.Value),
                        CodeResponse = (int)Param_RETURN_Value.Value
                    };

                }
                finally
                {
                    // Command disposed in the outer finally.
                    command?.Dispose();
                }
            }
        }

        /// <summary>
        /// Funcion para ejecutar Procedimientos Almacenados que retornan una lista de carteras.
        /// </summary>
        /// <param name="PageNo">Página de registros que se montraran.</param>
        /// <param name="PageSize">Total de registros por página</param>
        /// <param name="appUserId">Id del Usuario de tipo Guid.</param>
        /// <param name="cartera">Nombre de la cartera (Opcional).</param>
        /// <returns></returns>
        /// 
        [Obsolete("Se ha cambiado el método a LINQ para una mejor compatibilidad con otros servidores de base de datos.")]
        public async Task<ProcedureResponse> SP_Get_All_Cartera(int PageNo, int PageSize, Guid appUserId, string cartera = null)
        {
            // SQL Server-only paged portfolio list, read row by row from a result set.
            using (var command = Database.GetDbConnection().CreateCommand())
            {
                try
                {
                    command.CommandType = CommandType.StoredProcedure;
                    // SP_GetAllCarteras returns one result set; there are no output or return
                    // parameters.
                    command.CommandText = "SP_GetAllCarteras";

                    // The page number is sent as given; how it is counted (from 0 or from 1) is
                    // decided by the procedure.
                    SqlParameter Param_PageNo = new SqlParameter("@PageNo", PageNo)
                    {
                        /* PARAMETRO DE INPUT */
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.Input
                    };

                    // Rows per page, sent as given.
                    SqlParameter Param_PageSize = new SqlParameter("@PageSize", PageSize)
                    {
                        /* PARAMETRO DE INPUT */
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.Input
                    };

                    // Only null becomes NULL here; an empty string is sent as '' to the procedure.
                    object NullVal = null;
                    if (cartera == null)
                        NullVal = DBNull.Value;
                    else
                        NullVal = cartera;

                    SqlParameter Param_Cartera = new SqlParameter("@Cartera", NullVal)
                    {
                        /* PARAMETRO OPCIONAL DE INPUT */
                        Direction = ParameterDirection.Input,
                        SqlDbType = SqlDbType.NVarChar,
                        IsNullable = true,
                    };

                    // Guid.Empty becomes NULL, meaning "any user".
                    if (appUserId.Equals(Guid.Empty))
                        NullVal = DBNull.Value;
                    else
                        NullVal = appUserId;

                    SqlParameter Param_AppuserGuid = new SqlParameter("@AppUserId", NullVal)
                    {
                        IsNullable = true,
                        SqlDbType = SqlDbType.UniqueIdentifier,
                        /* PARAMETRO OPCIONAL DE INPUT */
                        Direction = ParameterDirection.Input
                    };

                    // The procedure binds by name, so the order of these Add calls does not
                    // matter.
                    command.Parameters.Add(Param_PageNo);
                    command.Parameters.Add(Param_PageSize);
                    command.Parameters.Add(Param_AppuserGuid);
                    command.Parameters.Add(Param_Cartera);

                    try
                    {
                        // The connection opens before ExecuteReaderAsync; the finally block below
                        // closes it.
                        await Database.OpenConnectionAsync();

                        // The reader is read in full before the connection closes.
                        var result = await command.ExecuteReaderAsync();
                        List<CarteraViewModel> carteras = new List<CarteraViewModel>();

                        while (await result.ReadAsync())
                        {
                            // Columns are read by position, so this mapping depends on the
                            // procedure's column order: 1 currency, 2 owner, 3 name, 4 creation
                            // date, 5 status, 6 id, 7 type. Column 0 is not read. Each value goes
                            // through ToString and a parse, so a NULL in a numeric column throws
                            // and turns the whole call into an ERROR response.
                            carteras.Add(new CarteraViewModel()
                            {
                                Propietario = result[2].ToString(),
                                Cartera = result[3].ToString(),
                                Estatus = (ESTATUS)(int.Parse(result[5].ToString())),
                                FechaCreacion = DateTime.Parse(result[4].ToString()).ToString("dd/MM/yyyy HH:mm:ss"),
                                Moneda = (TIPO_MONEDA)(int.Parse(result[1].ToString())),
                                CarteraId = int.Parse(result[6].ToString()),
                                TipoCartera = (TIPO_CARTERA)int.Parse(result[7].ToString()),
                            });
                        }

                        // Closes the reader before the return, so the connection can be closed in
                        // the finally block.
                        await result.CloseAsync();

                        // RawData holds a List<CarteraViewModel>, possibly empty, and callers must
                        // cast it back.
                        return new ProcedureResponse()
                        {
                            dataBaseState = DataBaseState.OK,
                            RawData = carteras,
                        };
                    }
                    catch (Exception ex)
                    {
                        // Errors while reading or parsing also land here, and the rows already
                        // read are discarded.
                        return new ProcedureResponse()
                        {
                            dataBaseState = DataBaseState.ERROR,
                            Mensaje = ex.Message,
                        };
                    }
                    finally
                    {
                        // Connection released after success or failure.
                        await Database.CloseConnectionAsync();
                    }
                }
                finally
                {
                    // Command disposed in the outer finally.
                    command?.Dispose();
                }
            }
        }

        /// <summary>
        /// Función para retornar el total de polizas que existen en la base de datos.
        /// </summary>
        /// <returns></returns>
        [Obsolete("Se ha cambiado el método a LINQ para una mejor compatibilidad con otros servidores de base de datos.")]
        public async Task<ProcedureResponse> SP_COUNT_Polizas(int carteraId, int estatus = 0, string numPoliza = null)
        {
            // SQL Server-only policy count with optional portfolio, status and number filters.
            using (var command = Database.GetDbConnection().CreateCommand())
            {
                try
                {
                    command.CommandType = CommandType.StoredProcedure;
                    // SP_CountPolizas returns the count in @Total and a code as its return value.
                    command.CommandText = "SP_CountPolizas";

                    /* Parametro de OUTPUT TOTAL */
                    var Param_OUT_Total = new SqlParameter("@Total", SqlDbType.BigInt)
                    {
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.Output
                    };
                    /* INTEGER RETURN RESPONSE */
                    var Param_RETURN_Value = new SqlParameter()
                    {
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.ReturnValue
                    };
                    /* PARAMETRO NULLABLE */
                    object nulVal = null;
                    // Only null becomes NULL; an empty policy number is sent as ''.
                    if (numPoliza == null)
                        nulVal = DBNull.Value;
                    else
                        nulVal = numPoliza;
                    /* CONFIGURACION DEL PARAMETRO OPCIONAL */
                    SqlParameter Param_NumPoliza = new SqlParameter("@NumPoliza", nulVal)
                    {
                        /* INPUT PARAM */
                        Direction = ParameterDirection.Input,
                        SqlDbType = SqlDbType.NVarChar,
                        IsNullable = true,
                    };

                    // The portfolio id goes to the procedure parameter @Cartera; 0 means "all
                    // portfolios" and is sent as NULL.
                    if (carteraId == 0)
                        nulVal = DBNull.Value;
                    else
                        nulVal = carteraId;

                    /* CONFIGURACION DEL PARAMETRO OPCIONAL */
                    SqlParameter Param_CarteraId = new SqlParameter("@Cartera", nulVal)
                    {
                        IsNullable = true,
                        SqlDbType = SqlDbType.Int,
                        /* INPUT PARAM */
                        Direction = ParameterDirection.Input
                    };

                    // Status 0 means "any status" and is sent as NULL.
                    if (estatus == 0)
                        nulVal = DBNull.Value;
                    else
                        nulVal = estatus;

                    // @Estatus is sent as an int.
                    SqlParameter Param_Estatus = new SqlParameter("@Estatus", nulVal)
                    {
                        IsNullable = true,
                        SqlDbType = SqlDbType.Int,
                        /* INPUT PARAM */
                        Direction = ParameterDirection.Input
                    };

                    /* AGREGAR LOS PARAMETROS AL COMMANDO Y LUEGO EJECUTAR LA CONSULTA CON EXECUTENONQUERYASYNC */
                    command.Parameters.Add(Param_CarteraId);
                    // Name binding makes the order of these Add calls irrelevant.
                    command.Parameters.Add(Param_Estatus);
                    command.Parameters.Add(Param_NumPoliza);
                    // @Total is an Int32 output here, which makes the plain (int) unboxing below
                    // valid.
                    command.Parameters.Add(Param_OUT_Total);
                    // Return code parameter.
                    command.Parameters.Add(Param_RETURN_Value);

                    /* EVALUAR SI HAY ERRORES EN LA EJECUCUION. */
                    try
                    {
                        await Database.OpenConnectionAsync();
                        // Only the output and return values matter.
                        await command.ExecuteNonQueryAsync();
                    }
                    catch (Exception ex)
                    {
                        // Error path returns the message only.
                        return new ProcedureResponse()
                        {
                            dataBaseState = DataBaseState.ERROR,
                            Mensaje = ex.Message
                        };
                    }
                    finally
                    {
                        // Connection released on both paths.
                        await Database.CloseConnectionAsync();
                    }

                    /* PROCESAR LOS RESULTADOS */
                    return new ProcedureResponse()
                    {
                        dataBaseState = DataBaseState.OK,
                        RawData = Param_OUT_Total.Value.Equals(DBNull.Value) ? 0 : (int)(Param_OUT_Total.Value),
                        CodeResponse = Param_RETURN_Value.Value.Equals(DBNull.Value) ? 0 : (int)Param_RETURN_Value.Value
                    };

                }
                finally
                {
                    // Command disposed in the outer finally.
                    command?.Dispose();
                }
            }
        }
        /// <summary>
        /// Funcion para ejecutar Procedimientos Almacenados que retornan una lista de polizas.
        /// </summary>
        /// <param name="PageNo">Página de registros que se montraran.</param>
        /// <param name="PageSize">Total de registros por página</param>
        /// <param name="CarteraId">Id de la cartera.</param>
        /// <param name="NumPoliza">Filtro por numero de póliza (Opcional).</param>
        /// <param name="estatus">Filtra las pólizas por su estatus.</param>
        /// <returns></returns>
        /// 
        [Obsolete("Se ha cambiado el método a LINQ para una mejor compatibilidad con otros servidores de base de datos.")]
        public async Task<ProcedureResponse> SP_Get_All_Polizas(int PageNo, int PageSize, int CarteraId, string NumPoliza = null, int estatus = 0)
        {
            // SQL Server-only paged policy list, read row by row from a result set.
            using (var command = Database.GetDbConnection().CreateCommand())
            {
                try
                {
                    command.CommandType = CommandType.StoredProcedure;
                    // SP_GetAllPolizas returns one result set.
                    command.CommandText = "SP_GetAllPolizas";

                    // Page number sent as given.
                    SqlParameter Param_PageNo = new SqlParameter("@PageNo", PageNo)
                    {
                        /* PARAMETRO DE INPUT */
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.Input
                    };

                    // Page size sent as given.
                    SqlParameter Param_PageSize = new SqlParameter("@PageSize", PageSize)
                    {
                        /* PARAMETRO DE INPUT */
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.Input
                    };

                    // Null policy number becomes NULL; "" is sent as is.
                    object NullVal = null;
                    if (NumPoliza == null)
                        NullVal = DBNull.Value;
                    else
                        NullVal = NumPoliza;

                    // The optional policy-number filter.
                    SqlParameter Param_Poliza = new SqlParameter("@NumPoliza", NullVal)
                    {
                        /* PARAMETRO OPCIONAL DE INPUT */
                        Direction = ParameterDirection.Input,
                        SqlDbType = SqlDbType.NVarChar,
                        IsNullable = true,
                    };

                    // CarteraId 0 means "all portfolios", sent as NULL to @Cartera.
                    if (CarteraId == 0)
                        NullVal = DBNull.Value;
                    else
                        NullVal = CarteraId;

                    // The portfolio id goes to @Cartera as an int.
                    SqlParameter Param_CarteraId = new SqlParameter("@Cartera", NullVal)
                    {
                        IsNullable = true,
                        SqlDbType = SqlDbType.Int,
                        /* PARAMETRO OPCIONAL DE INPUT */
                        Direction = ParameterDirection.Input
                    };

                    // Status 0 means "any status" and is sent as NULL.
                    if (estatus == 0)
                        NullVal = DBNull.Value;
                    else
                        NullVal = estatus;

                    // The optional status filter, as an int.
                    SqlParameter Param_Estatus = new SqlParameter("@Estatus", NullVal)
                    {
                        IsNullable = true,
                        SqlDbType = SqlDbType.Int,
                        /* PARAMETRO OPCIONAL DE INPUT */
                        Direction = ParameterDirection.Input
                    };

                    // Order of the parameters does not matter when binding by name.
                    command.Parameters.Add(Param_PageNo);
                    command.Parameters.Add(Param_PageSize);
                    command.Parameters.Add(Param_CarteraId);
                    command.Parameters.Add(Param_Poliza);
                    command.Parameters.Add(Param_Estatus);

                    try
                    {
                        // Opened here and closed in the finally block below.
                        await Database.OpenConnectionAsync();

                        // The result set is read in full inside this try block.
                        var result = await command.ExecuteReaderAsync();
                        // The list holds PolizaViewModel rows despite the variable's name.
                        List<PolizaViewModel> carteras = new List<PolizaViewModel>();

                        while (await result.ReadAsync())
                        {
                            // Mapped by column position, 1 through 11. IsValid relies on the bit
                            // column's text being "True"/"False" for bool.Parse; ValidationResumen
                            // uses Convert.ToString, so NULL becomes ""; ValorAsegurable maps NULL
                            // to 0; every other column throws on NULL and the call returns ERROR.
                            carteras.Add(new PolizaViewModel()
                            {
                                PolizaId = int.Parse(result[1].ToString()),
                                NumPoliza = result[2].ToString(),
                                Propietario = result[3].ToString(),
                                TipoPoliza = (TIPO_POLIZA)(int.Parse(result[4].ToString())),
                                Ramo = (RAMO)(int.Parse(result[5].ToString())),
                                FechaInicio = DateTime.Parse(result[6].ToString()),
                                FechaFin = DateTime.Parse(result[7].ToString()),
                                IsValid = bool.Parse(result[8].ToString()),
                                ValidationResumen = Convert.ToString(result[9]),
                                CarteraId = int.Parse(result[10].ToString()),
                                ValorAsegurable = result[11].Equals(DBNull.Value) ? 0 : Convert.ToDouble(result[11])
                            });
                        }

                        // The reader is closed synchronously before the return.
                        result.Close();

                        // RawData holds a List<PolizaViewModel>.
                        return new ProcedureResponse()
                        {
                            dataBaseState = DataBaseState.OK,
                            RawData = carteras,
                        };
                    }
                    catch (Exception ex)
                    {
                        // Parse and read errors are reported together with database errors.
                        return new ProcedureResponse()
                        {
                            dataBaseState = DataBaseState.ERROR,
                            Mensaje = ex.Message,
                        };
                    }
                    finally
                    {
                        // Connection released on both paths.
                        await Database.CloseConnectionAsync();
                    }
                }
                finally
                {
                    // Command disposed in the outer finally.
                    command?.Dispose();
                }
            }
        }

        /// <summary>
        /// Función para retornar el total de incisos por póliza.
        /// </summary>
        /// <returns></returns>
        [Obsolete("Se ha cambiado el método a LINQ para una mejor compatibilidad con otros servidores de base de datos.")]
        public async Task<ProcedureResponse> SP_COUNT_Incisos(int polizaId, string identificador = null)
        {
            // SQL Server-only item count for one policy, optionally filtered by identifier.
            using (var command = Database.GetDbConnection().CreateCommand())
            {
                try
                {
                    command.CommandType = CommandType.StoredProcedure;
                    // SP_CountIncisos returns its count in @Total.
                    command.CommandText = "SP_CountIncisos";

                    /* Parametro de OUTPUT TOTAL */
                    var Param_OUT_Total = new SqlParameter("@Total", SqlDbType.BigInt)
                    {
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.Output
                    };
                    /* INTEGER RETURN RESPONSE */
                    var Param_RETURN_Value = new SqlParameter()
                    {
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.ReturnValue
                    };
                    /* PARAMETRO NULLABLE */
                    object nulVal = null;
                    // Only null becomes NULL; "" is sent as an empty-string filter.
                    if (identificador == null)
                        nulVal = DBNull.Value;
                    else
                        nulVal = identificador;
                    /* CONFIGURACION DEL PARAMETRO OPCIONAL */
                    SqlParameter Param_Identificador = new SqlParameter("@Identificador", nulVal)
                    {
                        /* INPUT PARAM */
                        Direction = ParameterDirection.Input,
                        SqlDbType = SqlDbType.NVarChar,
                        IsNullable = true,
                    };

                    // polizaId 0 means "all policies" and is sent as NULL to @Poliza.
                    if (polizaId == 0)
                        nulVal = DBNull.Value;
                    else
                        nulVal = polizaId;

                    /* CONFIGURACION DEL PARAMETRO OPCIONAL */
                    SqlParameter Param_PolizaId = new SqlParameter("@Poliza", nulVal)
                    {
                        IsNullable = true,
                        SqlDbType = SqlDbType.Int,
                        /* INPUT PARAM */
                        Direction = ParameterDirection.Input
                    };

                    /* AGREGAR LOS PARAMETROS AL COMMANDO Y LUEGO EJECUTAR LA CONSULTA CON EXECUTENONQUERYASYNC */
                    command.Parameters.Add(Param_PolizaId);
                    // Parameters bind by name, so the order of these Add calls is irrelevant.
                    command.Parameters.Add(Param_Identificador);
                    // @Total is declared as an Int32 output.
                    command.Parameters.Add(Param_OUT_Total);
                    // Return code parameter.
                    command.Parameters.Add(Param_RETURN_Value);

                    /* EVALUAR SI HAY ERRORES EN LA EJECUCUION. */
                    try
                    {
                        await Database.OpenConnectionAsync();
                        // Only the output and return values matter.
                        await command.ExecuteNonQueryAsync();
                    }
                    catch (Exception ex)
                    {
                        // Error path returns the message only.
                        return new ProcedureResponse()
                        {
                            dataBaseState = DataBaseState.ERROR,
                            Mensaje = ex.Message
                        };
                    }
                    finally
                    {
                        // Connection released on both paths.
                        await Database.CloseConnectionAsync();
                    }

                    /* PROCESAR LOS RESULTADOS */
                    return new ProcedureResponse()
                    {
                        dataBaseState = DataBaseState.OK,
                        RawData = Convert.ToInt32(Param_OUT_Total.Value),
                        CodeResponse = (int)Param_RETURN_Value.Value
                    };

                }
                finally
                {
                    // Command disposed in the outer finally.
                    command?.Dispose();
                }
            }
        }
        /// <summary>
        /// Funcion para ejecutar Procedimientos Almacenados que retornan una lista de incisos.
        /// </summary>
        /// <param name="PageNo">Página de registros que se montraran.</param>
        /// <param name="PageSize">Total de registros por página</param>
        /// <param name="polizaId">Id de la póliza.</param>
        /// <param name="identificador">Descripcion del inciso (Opcional).</param>
        /// <returns></returns>
        [Obsolete("Se ha cambiado el método a LINQ para una mejor compatibilidad con otros servidores de base de datos.")]
        public async Task<ProcedureResponse> SP_Get_All_Incisos(TIPO_CARTERA tipoCartera, int PageNo, int PageSize, int polizaId, string identificador = null)
        {
            // SQL Server-only paged item list; tipoCartera picks which catalog turns the use code
            // into text.
            using (var command = Database.GetDbConnection().CreateCommand())
            {
                try
                {
                    command.CommandType = CommandType.StoredProcedure;
                    // SP_GetAllIncisos returns one result set.
                    command.CommandText = "SP_GetAllIncisos";

                    // Page number sent as given.
                    SqlParameter Param_PageNo = new SqlParameter("@PageNo", PageNo)
                    {
                        /* PARAMETRO DE INPUT */
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.Input
                    };

                    // Page size sent as given.
                    SqlParameter Param_PageSize = new SqlParameter("@PageSize", PageSize)
                    {
                        /* PARAMETRO DE INPUT */
                        DbType = DbType.Int32,
                        Direction = ParameterDirection.Input
                    };

                    // Null identifier becomes NULL; "" is sent as is.
                    object NullVal = null;
                    if (identificador == null)
                        NullVal = DBNull.Value;
                    else
                        NullVal = identificador;

                    // The optional identifier filter (the variable name notwithstanding).
                    SqlParameter Param_Poliza = new SqlParameter("@Identificador", NullVal)
                    {
                        /* PARAMETRO OPCIONAL DE INPUT */
                        Direction = ParameterDirection.Input,
                        SqlDbType = SqlDbType.NVarChar,
                        IsNullable = true,
                    };

                    // polizaId 0 means "all policies" and is sent as NULL.
                    if (polizaId == 0)
                        NullVal = DBNull.Value;
                    else
                        NullVal = polizaId;

                    // Policy id sent to @Poliza.
                    SqlParameter Param_PolizaId = new SqlParameter("@Poliza", NullVal)
                    {
                        IsNullable = true,
                        SqlDbType = SqlDbType.Int,
                        /* PARAMETRO OPCIONAL DE INPUT */
                        Direction = ParameterDirection.Input
                    };

                    // Order of the parameters does not matter when binding by name.
                    command.Parameters.Add(Param_PageNo);
                    command.Parameters.Add(Param_PageSize);
                    command.Parameters.Add(Param_PolizaId);
                    command.Parameters.Add(Param_Poliza);

                    try
                    {
                        // The connection is open for the whole read and closed in the finally
                        // block.
                        await Database.OpenConnectionAsync();

                        // Read row by row below.
                        var result = await command.ExecuteReaderAsync();
                        List<IncisoViewModel> incisos = new List<IncisoViewModel>();

                        /* CATALOGS */
                        DetalleCatalogoPlus catalogoPlus = null;
                        // Only one of the two catalogs is created, and the other stays null; the
                        // loop uses only the one that matches tipoCartera.
                        DetalleCatalogoRegulatorio catalogoRegulatorio = null;
                        // Reset on every row in the loop, so a name never carries over from the
                        // previous item.
                        string nameValue = "";
                        // ACTUALIZADA uses the Plus catalog; every other type creates the
                        // regulatory catalog, even types that get no name in the loop.
                        if (tipoCartera == TIPO_CARTERA.ACTUALIZADA)
                            catalogoPlus = new DetalleCatalogoPlus();
                        else
                            catalogoRegulatorio = new DetalleCatalogoRegulatorio();

                        while (await result.ReadAsync())
                        {
                            // Column 6 is the building-use code; it is narrowed to short for the
                            // catalog lookups, so a value outside short's range wraps.
                            int usoInmueble = int.Parse(result[6].ToString());
                            // Column 4 holds RAMO as its stored int.
                            RAMO ramo = (RAMO)int.Parse(result[4].ToString());
                            // Each RAMO uses its own lookup: HIDRO items use the hydro table, all
                            // others the general table.
                            if (tipoCartera == TIPO_CARTERA.ACTUALIZADA)
                            {
                                // Same code, different text depending on the branch: a HIDRO item
                                // is looked up with GetUsoInmuebleHidro.
                                nameValue = ramo == RAMO.HIDRO ? catalogoPlus.GetUsoInmuebleHidro((short)usoInmueble) : catalogoPlus.GetUsoInmueble((short)usoInmueble);
                            }else if(tipoCartera == TIPO_CARTERA.REGULATORIA)
                            {
                                // Regulatory portfolios use the regulatory catalog's equivalent
                                // pair of lookups.
                                nameValue = ramo == RAMO.HIDRO ? catalogoRegulatorio.GetUsoInmuebleHidro((short)usoInmueble) : catalogoRegulatorio.GetUsoInmueble((short)usoInmueble);
                            }
                            else
                            {
                                // Any other portfolio type shows no name.
                                nameValue = "";
                            }
                            // Mapped by position: 1 policy id, 2 item id, 3 identifier, 5 floors,
                            // 6 use code, 7 insured value, 8 extra data. ValorAsegurableS formats
                            // the same value with the current culture's currency pattern and two
                            // decimals, e.g. 1500.5 gives 1,500.50 with that culture's symbol. A
                            // NULL in any parsed column throws and the call returns ERROR.
                            incisos.Add(new IncisoViewModel()
                            {
                                PolizaId = int.Parse(result[1].ToString()),
                                Id = int.Parse(result[2].ToString()),
                                Identificador = result[3].ToString(),
                                Ramo = ramo,
                                NumPisos = int.Parse(result[5].ToString()),
                                UsoInmueble = int.Parse(result[6].ToString()),
                                UsoInmuebleS = nameValue,
                                DataExtra = result[8].ToString(),
                                ValorAsegurable = double.Parse(result[7].ToString()),
                                ValorAsegurableS = double.Parse(result[7].ToString()).ToString("C2"),
                            });
                        }

                        // The reader is closed before the return.
                        result.Close();

                        // RawData holds a List<IncisoViewModel>.
                        return new ProcedureResponse()
                        {
                            dataBaseState = DataBaseState.OK,
                            RawData = incisos,
                        };
                    }
                    catch (Exception ex)
                    {
                        // Read, parse and catalog errors all come back as ERROR with the exception
                        // message.
                        return new ProcedureResponse()
                        {
                            dataBaseState = DataBaseState.ERROR,
                            Mensaje = ex.Message,
                        };
                    }
                    finally
                    {
                        // Connection released on both paths.
                        await Database.CloseConnectionAsync();
                    }
                }
                finally
                {
                    // Command disposed in the outer finally.
                    command?.Dispose();
                }
            }
        }
        #endregion


        #region  TablesConfiguration
        /// <summary>
        /// Clase para configuracion de Mapeo de datos de la tabla Evaluacion.
        /// </summary>
        public class TB_EvaluacionConfiguration : IEntityTypeConfiguration<TB_Evaluacion>
        {
            /// <summary>
            /// The temporalities, periods and hazard of an evaluation have no table of their own:
            /// each is kept as JSON text in a column of TB_Evaluacion.
            /// </summary>
            public void Configure(Microsoft.EntityFrameworkCore.Metadata.Builders.EntityTypeBuilder<TB_Evaluacion> builder)
            {
                // Newtonsoft.Json writes the list as text and reads it back as List<Temporalidad>;
                // a null list is stored as the text "null" and read back as null. No value
                // comparer is supplied, so EF Core compares the property by reference: adding an
                // item to the existing list is not detected as a change, while assigning a new
                // list is.
                builder.Property(e => e.Temporalidades).HasConversion(
                    v => JsonConvert.SerializeObject(v),
                    v => JsonConvert.DeserializeObject<List<NorroRo.Common.Evaluacion.Temporalidad>>(v));
                // Same conversion for the periods; renaming or retyping Periodo's members changes
                // how rows already saved are read back.
                builder.Property(e => e.Periodos).HasConversion(
                    v => JsonConvert.SerializeObject(v),
                    v => JsonConvert.DeserializeObject<List<NorroRo.Common.Evaluacion.Periodo>>(v));
                // The hazard is a single ItemAmenaza object serialized the same way; a null object
                // round-trips as null.
                builder.Property(e => e.Amenaza).HasConversion(
                    v => JsonConvert.SerializeObject(v),
                    v => JsonConvert.DeserializeObject<ItemAmenaza>(v));
            }
        }
        #endregion
    }

}
