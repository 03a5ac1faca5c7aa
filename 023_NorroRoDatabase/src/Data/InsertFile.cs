/*
 * Reads policy data from an Access, Excel or SQLite file and writes it into the application
 * database as TB_Poliza rows with their TB_Inciso and, for collective files, TB_Capa children.
 * InsertaFile opens the source connection and picks one of four readers from the portfolio type
 * and the Capas flag. Each reader walks the source rows, builds entities into the shared batch
 * lists and flushes them in batches, each batch inside its own transaction on the context.
 * Flushing uses EFCore.BulkExtensions or, in generic mode, per-row Oracle or MySQL queries or
 * plain EF SaveChanges. The protected fields _type, cartera and _logger must be set before
 * InsertaFile runs, and the Inserta_TB_* mappers must be overridden; for regulatory HIDRO imports
 * from Access or Excel, a zipped copy of the source kept per portfolio blocks a second import of
 * the same kind.
 */
using EFCore.BulkExtensions;
using Microsoft.Data.Sqlite;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Storage;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Common.Config;
using NorroRo.Common.Tarifas;
using NorroRo.Config;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;

namespace NorroRo.Database.Data
{
    /// <summary>
    /// Base for the file importers. It holds the batching and persistence logic, while the per-row
    /// mapping to TB_Inciso is left to the virtual Inserta_TB_* methods, whose base versions throw.
    /// </summary>
    public abstract class InsertFile : IInsertFile
    {
        /// <summary>
        /// Target database context; every batch writes through it and through the transactions
        /// opened on it.
        /// </summary>
        protected readonly ApplicationDbContext _applicationDbContext;
        protected List<string> FieldsTB_Capas;
        protected List<string> FieldsTB_DatosGenerales;
        protected List<string> FieldsTB_Incisos;
        protected List<string> TB_IncisosSismo;
        protected List<string> TB_IncisosHidro;
        /// <summary>
        /// Batch buffer of the policies built from the current batch of source rows. The readers
        /// replace it with a new list when a batch rolls over, so a flushed batch is not inserted a
        /// second time.
        /// </summary>
        protected List<TB_Poliza> tB_Polizas = new List<TB_Poliza>();
        /// <summary>
        /// In the bulk paths this receives the incisos of the flushed policies, copied in once the
        /// policy ids are known. It is reset together with tB_Polizas.
        /// </summary>
        protected List<TB_Inciso> tB_Incisos = new List<TB_Inciso>();
        /// <summary>
        /// In the bulk paths this receives the capas of the flushed policies after their ids are
        /// set. It is reset at each new batch by the collective and accumulation readers.
        /// </summary>
        protected List<TB_Capa> tB_Capas = new List<TB_Capa>();
        /// <summary>
        /// Names of extra source columns kept as dynamic fields; when null, GuardaCamposDinamicos
        /// returns null.
        /// </summary>
        public List<string> CamposDinamicos { get; set; }
        /// <summary>
        /// True until CheckIdentificadorField has run once. The readers test it so the column scan
        /// happens only on the first reader seen by this instance, and nothing in this class sets
        /// it back to true.
        /// </summary>
        protected bool CheckExisteIdentificador = true;

        protected ILogger _logger;
        /// <summary>
        /// Target portfolio. Its CarteraId and AppUserId are stamped on every policy, and its id
        /// also names the folder of the saved Access copy.
        /// </summary>
        protected TB_Cartera cartera;
        /// <summary>
        /// Import settings read throughout: file type, portfolio type, branch, Capas flag, source
        /// table names and the expected row totals that size the batches.
        /// </summary>
        protected TypeImportDB _type;
        /// <summary>
        /// Optional progress sink; every use is guarded by a null test, so imports also run without
        /// it.
        /// </summary>
        protected IHubService noticationService;
        protected ITarifaService tarifaService;
        /// <summary>
        /// Result of CheckIdentificadorField: whether the source table has a column named
        /// IDENTIFICADOR in any letter case.
        /// </summary>
        protected bool ExisteIdentificador;
        /// <summary>
        /// Source of TMP_SISTEMA for the Access copy folder; CheckIfExistAccess and SaveCopyAccess
        /// throw when it is null.
        /// </summary>
        public IConfiguration configuration;

        protected InsertFile(ApplicationDbContext applicationDbContext)
        {
            _applicationDbContext = applicationDbContext;
        }

        /// <summary>
        /// Opens the file at pathFile, dispatches to a reader and returns that reader's response.
        /// Any exception that reaches this level is logged and turned into a generic failure
        /// response, so callers never see the exception. This covers an unsupported file type, an
        /// unknown portfolio type and a failure to open the connection.
        /// </summary>
        public GenericResponse InsertaFile(string pathFile)
        {
            GenericResponse response = null;
            // The generic path is the default for any server other than SQL Server and PostgreSQL,
            // which keep EFCore.BulkExtensions. Example: ORACLE gives generic = true; SQLSERVER
            // gives false unless USE_GENERIC_INSERT is set.
            bool generic = ConfigManager.GetConfig().TypeServerDataBase != TypeServerDataBase.SQLSERVER
                && ConfigManager.GetConfig().TypeServerDataBase != TypeServerDataBase.POSTGRESQL;

            // USE_GENERIC_INSERT can only force the generic path on; when false it leaves the
            // server-based choice as it was.
            if (ConfigManager.GetConfig().USE_GENERIC_INSERT)
            {
                generic = ConfigManager.GetConfig().USE_GENERIC_INSERT;
            }

            try
            {
                // The ACE OLE DB provider is used only on Windows, so Access and Excel files are
                // opened only there. On other systems they fall through to the SQLite test and end
                // in the NotSupportedException.
                if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
                {
                    if (_type.TypeFile == TYPE_FILE.ACCESS || _type.TypeFile == TYPE_FILE.EXCEL)
                    {
                        // Access uses the file itself as the data source. Excel adds Extended
                        // Properties with HDR=YES, so the first sheet row supplies the column
                        // names the readers look up.
                        using (DbConnection _connection = new OleDbConnection(_type.TypeFile == TYPE_FILE.ACCESS ? $"Provider=Microsoft.ACE.OLEDB.12.0;data source={pathFile}" : $"Provider=Microsoft.ACE.OLEDB.12.0;data source={pathFile};Extended Properties=\"Excel 12.0;HDR=YES\";"))
                        {
                            _connection.Open();
                            // ACTUALIZADA and REGULATORIA share the same readers. The Capas flag
                            // chooses collective import (header, incisos and capas tables) over
                            // independent import (one policy per incisos row).
                            if (_type.TipoCartera == TIPO_CARTERA.ACTUALIZADA || _type.TipoCartera == TIPO_CARTERA.REGULATORIA)
                            {
                                // A regulatory HIDRO import is refused before any reading when a
                                // zipped copy of the same kind, collective or individual, already
                                // exists for this portfolio.
                                if (_type.TipoCartera == TIPO_CARTERA.REGULATORIA && _type.Ramo == RAMO.HIDRO && CheckIfExistAccess())
                                {
                                    return new GenericResponse(success: false, $"Ya se ha importado un archivo de tipo {(_type.Capas ? "Colectiva" : "Individual")} a la cartera con anterioridad. El archivo no se importará.");
                                }

                                if (_type.Capas)
                                {
                                    response = InsertaColectiva(_connection, generic);
                                }
                                else
                                {
                                    response = InsertaIndependiente(_connection, generic);
                                }
                            }
                            else if (_type.TipoCartera == TIPO_CARTERA.CUMULOS)
                            {
                                response = InsertaCumulo(_connection, generic);
                            }
                            else if (_type.TipoCartera == TIPO_CARTERA.RNV)
                            {
                                response = InsertaRNV(_connection, generic);
                            }
                            else
                            {
                                throw new NotImplementedException($"Tipo no implementado {_type.TipoCartera}");
                            }
                            // Closes the OLE DB connection before the source file is zipped; the
                            // enclosing using disposes it again on exit, which is allowed.
                            _connection.Dispose();

                            // SaveCopyAccess runs after the reader has written its batches, so a
                            // false result here reports failure after those batches were
                            // committed.
                            if (_type.TipoCartera == TIPO_CARTERA.REGULATORIA && _type.Ramo == RAMO.HIDRO)
                            {
                                if (!SaveCopyAccess(pathFile))
                                {
                                    return new GenericResponse(success: false, $"Ya se ha importado un archivo de tipo {(_type.Capas ? "Colectiva" : "Individual")} a la cartera.");
                                }
                            }

                            return response;
                        }
                    }
                }

                // SQLite is accepted on any platform and follows the same dispatch, but without
                // the regulatory HIDRO copy check.
                if (_type.TypeFile == TYPE_FILE.SQLITE)
                {
                    // The SQLite connection string holds only the file path.
                    using (DbConnection _connection = new SqliteConnection(@$"Data Source={pathFile};"))
                    {
                        _connection.Open();
                        if (_type.TipoCartera == TIPO_CARTERA.ACTUALIZADA || _type.TipoCartera == TIPO_CARTERA.REGULATORIA)
                        {
                            if (_type.Capas)
                            {
                                response = InsertaColectiva(_connection, generic);
                            }
                            else
                            {
                                response = InsertaIndependiente(_connection, generic);
                            }
                        }
                        else if (_type.TipoCartera == TIPO_CARTERA.CUMULOS)
                        {
                            response = InsertaCumulo(_connection, generic);
                        }
                        else if (_type.TipoCartera == TIPO_CARTERA.RNV)
                        {
                            response = InsertaRNV(_connection, generic);
                        }
                        else
                        {
                            throw new NotImplementedException($"Tipo no implementado {_type.TipoCartera}");
                        }
                        // Disposed here as in the OLE DB branch; the using block disposes it again
                        // on exit.
                        _connection.Dispose();
                        return response;
                    }
                }

                // Reached for Access or Excel outside Windows and for any other file type; the
                // catch below handles it like any other exception.
                throw new NotSupportedException("No se soporta el tipo de base de datos.");
            }
            catch (DbException db)
            {
                // Database errors only get their own log message; both catches return the same
                // failure response below.
                _logger.LogError(db, "Error DB");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, $"Revisar inserción de archivos.");
            }

            return new GenericResponse() { Success = false, Mensaje = "Error al insertar el archivo. Revisar la validación." };
        }

        /// <summary>
        /// Imports non-valuable-risk rows. Every row of the incisos table becomes one RNV policy
        /// with a single inciso built by Inserta_TB_RiesgosNoValuables, and the policies are
        /// flushed in batches of up to 50,000. Any exception, including one from the row mapper, is
        /// logged and returned as a failure response; batches committed before it stay committed.
        /// </summary>
        private GenericResponse InsertaRNV(DbConnection dbConnection, bool generic)
        {
            // This query has no WHERE filter, unlike the independent reader, so rows with an empty
            // NUM_POLIZA are imported too.
            string strSelectTbDG = $"SELECT * FROM [{_type.TB_Incisos}]"; //Se seleccionan todos los registros de la tabla
            try
            {
                DbCommand cmdSource = GetDbCommand(strSelectTbDG, dbConnection);

                if (noticationService is object)
                {
                    noticationService.SendNotification($"Guardando pólizas.");
                }

                using (var reader = cmdSource.ExecuteReader())
                {
                    if (CheckExisteIdentificador) // Revisamos si existe el campo de IDENTIFICADOR en la tabla.
                        CheckIdentificadorField(reader);


                    // Batch size is the smaller of the expected row count and 50,000. The count
                    // comes from _type.TotalIncisos, not from the reader, so the commit points
                    // depend on it matching the rows actually read.
                    int numTransacciones = _type.TotalIncisos < 50_000 ? _type.TotalIncisos : 50_000;
                    int numReg = 1;
                    int tamTransaccion = numTransacciones;
                    // numReader counts the rows of all finished batches and numReg is the 1-based
                    // position inside the current batch. numReg2 is the running record number
                    // handed to the row mapper across the whole import.
                    int numReader = 0;
                    int numReg2 = 1;
                    IDbContextTransaction transactionBD = null;

                    double totalReg = _type.TotalIncisos;
                    int notNumReg = 1;
                    double percent = 0;
                    // Worked batching with TotalIncisos = 120,000: batches of 50,000 and 50,000,
                    // then at numReader = 100,000 the sum 100,000 + 50,000 exceeds 120,000, so the
                    // last batch shrinks to 20,000. Each batch commits when numReg equals its
                    // size.
                    while (reader.Read())
                    {
                        // Reiniciamos conteo
                        if (numReg > tamTransaccion)
                        {
                            // A new batch starts. The finished batch's size is added to numReader
                            // and the shared lists are replaced, so policies already flushed are
                            // not written again.
                            numReader += tamTransaccion;
                            numReg = 1;
                            if (numReader + numTransacciones > _type.TotalIncisos)
                            {
                                tamTransaccion = _type.TotalIncisos - numReader;
                            }

                            tB_Polizas = new List<TB_Poliza>();
                            tB_Incisos = new List<TB_Inciso>();
                        }

                        if (numReg == 1)
                        {
                            // Each batch opens its transaction on the context at its first row;
                            // the matching Commit comes at the batch's last row.
                            transactionBD = _applicationDbContext.Database.BeginTransaction();
                        }

                        // Appends one policy to tB_Polizas; numReg2 is incremented here so every
                        // row gets a distinct record number.
                        InsertaPolizaRNV(reader, (numReg2++));

                        // Flush point: the whole batch is written and then committed before the
                        // next row starts a new batch.
                        if (numReg == tamTransaccion)
                        {
                            if (generic)
                            {
                                IndependienteGenerico(tB_Polizas, tB_Incisos);
                            }
                            else
                            {
                                IndependienteBulkInsert(tB_Polizas, tB_Incisos);
                            }
                            transactionBD.Commit();

                        }
                        numReg++;
                        if (noticationService is object)
                        {
                            // Progress is sent every 100 rows. Example: row 2,000 of 120,000 gives
                            // 1.67, shown truncated as 1%.
                            percent = (notNumReg / totalReg) * 100;
                            if (notNumReg % 100 == 0)
                            {
                                noticationService.SendNotification($"Guardando pólizas {notNumReg} de {totalReg} ({int.Parse(Math.Truncate(percent).ToString())}%)");
                            }

                            // notNumReg only advances when a notification service exists, and it
                            // is used for nothing but progress here.
                            notNumReg++;
                        }
                    }
                }

                return new GenericResponse() { Success = true, Mensaje = "Se han insertado correctamenta las pólizas." };
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, nameof(InsertaRNV));
                return new GenericResponse() { Success = false, Mensaje = "Ha ocurrido un error al insetar las pólizas." };
            }
        }

        /// <summary>
        /// Imports accumulation contracts. Each general-data row with a non-empty ID_Contrato
        /// becomes one policy, whose incisos and capas are read with two extra parameterized
        /// queries on the same connection. Policies are flushed in batches of up to 10,000 through
        /// the collective writers. The header query runs outside the try, so its failure reaches
        /// InsertaFile's catch instead of the failure response here.
        /// </summary>
        private GenericResponse InsertaCumulo(DbConnection dbConnection, bool generic)
        {
            string strSelectTbDG = $"SELECT * FROM [{_type.TB_DatosGenerales}] WHERE [ID_Contrato]<>''"; //Se seleccionan todos los registros de la tabla
            // The header reader stays open for the whole import while the per-contract readers run
            // beside it on the same connection.
            using (DbDataReader drSourceTbDG = GetDbCommand(strSelectTbDG, dbConnection).ExecuteReader()) //Se obtiene un IDataReader con el objeto necesario y la query.
            {
                // Batches are counted in contracts, not incisos: the size is the smaller of
                // TotalDatosGenerales and 10,000.
                int numTransacciones = _type.TotalDatosGenerales < 10_000 ? _type.TotalDatosGenerales : 10_000;
                int numReg = 1;
                int tamTransaccion = numTransacciones;
                int numReader = 0;
                int numReg2 = 1;
                double totalReg = _type.TotalDatosGenerales;
                int notNumReg = 1;
                double percent = 0;
                IDbContextTransaction transactionBD = null;
                if (noticationService is object)
                {
                    noticationService.SendNotification($"Guardando pólizas.");
                }

                try
                {
                    while (drSourceTbDG.Read())
                    {
                        if (CheckExisteIdentificador) // Revisamos si existe el campo de IDENTIFICADOR en la tabla.
                            CheckIdentificadorField(drSourceTbDG);

                        // Reiniciamos conteo
                        if (numReg > tamTransaccion)
                        {
                            numReader += tamTransaccion;
                            numReg = 1;
                            if (numReader + numTransacciones > _type.TotalDatosGenerales)
                            {
                                tamTransaccion = _type.TotalDatosGenerales - numReader;
                            }

                            tB_Polizas = new List<TB_Poliza>();
                            tB_Incisos = new List<TB_Inciso>();
                            tB_Capas = new List<TB_Capa>();
                        }

                        if (numReg == 1)
                        {
                            transactionBD = _applicationDbContext.Database.BeginTransaction();
                        }

                        // ID_Contrato is the contract's policy number: it is stored as NumPoliza
                        // and used to find the contract's incisos and capas.
                        string num_poliza = drSourceTbDG["ID_Contrato"].ToString();
                        // Returns failure at the first contract already stored for this portfolio;
                        // the Count runs one database query per contract.
                        if (_applicationDbContext.TB_Poliza.Count(i => i.NumPoliza == num_poliza && i.CarteraId == cartera.CarteraId) > 0)
                        {
                            return new GenericResponse() { Success = false, Mensaje = $"La Id de Contrato {num_poliza} ya existe en la cartera." };
                        }

                        // Insertamos cabecera de la póliza
                        TB_Poliza tB_Poliza;
                        RAMO ramo = _type.Ramo;

                        // For mixed (AMBOS) files the branch comes from the RAMO column. Any value
                        // other than SISMO, in any letter case, is taken as HIDRO.
                        if (ramo == RAMO.AMBOS)
                        {
                            ramo = drSourceTbDG["RAMO"].ToString().ToUpper() == "SISMO" ? RAMO.SISMO : RAMO.HIDRO;
                        }

                        // An empty or unparsable date leaves DateTime.MinValue, the default of the
                        // out variable, without raising an error.
                        DateTime.TryParse(drSourceTbDG["FechaInicio"].ToString(), out DateTime fechaInicio);
                        DateTime.TryParse(drSourceTbDG["FechaFin"].ToString(), out DateTime fechaFin);
                        tB_Poliza = new TB_Poliza()
                        {
                            FechaFin = fechaFin,
                            FechaInicio = fechaInicio,
                            NumPoliza = num_poliza,
                            AppUserId = cartera.AppUserId,
                            CarteraId = cartera.CarteraId,
                            Ramo = ramo,
                            IsValid = true
                        };

                        tB_Poliza.Incisos = new List<TB_Inciso>();
                        // SISMO / HIDRO

                        strSelectTbDG = $"SELECT * FROM [{_type.TB_Incisos}] WHERE ID_Contrato = @num_poliza"; //Todos los incisos que corresponden a la póliza
                        // The contract number goes in as a parameter, not into the SQL text; only
                        // the table name from _type is spliced in.
                        DbCommand cmdSourceRamo = GetDbCommand(strSelectTbDG, dbConnection);
                        AddParameter(cmdSourceRamo, "@num_poliza", num_poliza);
                        using (DbDataReader drSourceRamo = cmdSourceRamo.ExecuteReader())
                        {
                            //Insertamos los incisos
                            while (drSourceRamo.Read())
                            {
                                // Every inciso of a contract goes through Inserta_TB_Cumulo with
                                // the resolved branch, whatever it is, and numReg2 keeps counting
                                // across contracts.
                                tB_Poliza.Incisos.Add(Inserta_TB_Cumulo(drSourceRamo, (numReg2++), ramo));
                            }
                        }

                        TIPO_POLIZA tipoPoliza = TIPO_POLIZA.AGRUPADA;

                        strSelectTbDG = $"SELECT * FROM [{_type.TB_Capas}] WHERE ID_Contrato = @num_poliza"; //Todos los capas que corresponden a la póliza
                        DbCommand cmdSourceCapas = GetDbCommand(strSelectTbDG, dbConnection);
                        AddParameter(cmdSourceCapas, "@num_poliza", num_poliza);
                        tB_Poliza.Capas = new List<TB_Capa>();
                        using (DbDataReader drSourceTbCapas = cmdSourceCapas.ExecuteReader())
                        {
                            //pasamos las capas de la tabla tb_capas a la tabla TB_Capa 
                            while (drSourceTbCapas.Read())
                            {
                                // InsertaCapas reads each capa; its NumeroCapa is replaced after
                                // sorting.
                                tB_Poliza.Capas.Add(InsertaCapas(drSourceTbCapas));
                            }
                        }

                        //ordenamos las capas de forma ascendiente
                        tB_Poliza.Capas = tB_Poliza.Capas.OrderBy(i => i.LimiteMaximo).ToList();

                        //Hacemos la comprobacion de si la capa maxima tiene retencion para pasar con los demas registros para confirmar la validez de los registros
                        tipoPoliza = tB_Poliza.Capas.First().Retencion == null ? TIPO_POLIZA.AGRUPADA : TIPO_POLIZA.SEMIAGRUPADA;

                        //Agregamos el valor de NumeroCapa basandonos en los valores de LimiteMaximo
                        var cont = 0;
                        // After sorting, NumeroCapa is the zero-based rank by LimiteMaximo,
                        // replacing the value InsertaCapas read. Example: limits 500, 100 and 300
                        // become capa "0" (100), "1" (300) and "2" (500).
                        foreach (var i in tB_Poliza.Capas)
                        {
                            i.NumeroCapa = cont.ToString();
                            cont++;
                        }

                        // The type comes from the capa with the lowest LimiteMaximo, the first
                        // after sorting: a null Retencion gives AGRUPADA, anything else
                        // SEMIAGRUPADA. A contract with no capas makes First throw, and the catch
                        // below turns that into the failure response.
                        tB_Poliza.TipoPoliza = tipoPoliza;

                        // Incisos and capas travel attached to the policy; the writers take them
                        // from its navigation lists, not from the shared lists passed alongside.
                        tB_Polizas.Add(tB_Poliza);

                        // Flush at the batch's last contract, then commit.
                        if (numReg == tamTransaccion)
                        {
                            if (generic)
                            {
                                ColectivaGenerico(tB_Polizas, tB_Incisos, tB_Capas);
                            }
                            else
                            {
                                ColectivaBulkInsert(tB_Polizas, tB_Incisos, tB_Capas);
                            }

                            transactionBD.Commit();
                        }

                        numReg++;
                        if (noticationService is object)
                        {
                            // Sent every 100 contracts, measured against TotalDatosGenerales.
                            percent = (notNumReg / totalReg) * 100;
                            if (notNumReg % 100 == 0)
                            {
                                noticationService.SendNotification($"Guardando cúmulos {notNumReg} de {totalReg} ({int.Parse(Math.Truncate(percent).ToString())}%)");
                            }

                            notNumReg++;
                        }
                    }


                    return new GenericResponse() { Success = true, Mensaje = "Se han insertado correctamenta las pólizas." };
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "Inserción Colectiva");
                    return new GenericResponse() { Success = false, Mensaje = "Ha ocurrido un error al insetar las pólizas." };
                }
            }
        }

        /// <summary>
        /// Scans the reader's column names and records in ExisteIdentificador whether an
        /// IDENTIFICADOR column exists, ignoring case. Either way it clears
        /// CheckExisteIdentificador, so later calls from the reading loops are skipped. A reader
        /// with no columns gives false.
        /// </summary>
        public void CheckIdentificadorField(DbDataReader reader)
        {
            for (int i = 0; i < reader.FieldCount; i++)
            {
                if (reader.GetName(i).Equals("IDENTIFICADOR", StringComparison.InvariantCultureIgnoreCase))
                {
                    ExisteIdentificador = true;
                    CheckExisteIdentificador = false;
                    return;
                }
            }

            ExisteIdentificador = false;
            CheckExisteIdentificador = false;
        }

        /// <summary>
        /// Builds a command for the provider that matches the connection opened in InsertaFile: OLE
        /// DB for Access and Excel on Windows, SQLite otherwise. Any other combination, such as
        /// Access outside Windows, throws NotSupportedException.
        /// </summary>
        private DbCommand GetDbCommand(string query, DbConnection connection)
        {
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                if (_type.TypeFile == TYPE_FILE.ACCESS || _type.TypeFile == TYPE_FILE.EXCEL)
                {
                    return new OleDbCommand(query, connection as OleDbConnection);
                }
            }

            if (_type.TypeFile == TYPE_FILE.SQLITE)
            {
                return new SqliteCommand(query, connection as SqliteConnection);
            }

            throw new NotSupportedException("No se soporta el tipo de base de datos.");
        }

        /// <summary>
        /// Creates the parameter through the command's own factory, so the same code serves OLE DB
        /// and SQLite. A null value is sent as DBNull.Value.
        /// </summary>
        private static void AddParameter(DbCommand command, string name, object value)
        {
            DbParameter parameter = command.CreateParameter();
            parameter.ParameterName = name;
            parameter.Value = value ?? DBNull.Value;
            command.Parameters.Add(parameter);
        }

        /// <summary>
        /// Imports collective policies. Each general-data row with a non-empty NumeroPoliza becomes
        /// one policy with its incisos and capas, read with two parameterized queries, and policies
        /// are flushed in batches of up to 10,000. It returns failure at the first policy already
        /// in the portfolio or with a TipoPoliza other than 1 or 2; batches committed before that
        /// point stay stored.
        /// </summary>
        protected GenericResponse InsertaColectiva(DbConnection dbConnection, bool generic)
        {
            // ORDER BY NumeroPoliza makes the policies arrive in policy-number order, so numReg2
            // numbers their incisos in that order too.
            string strSelectTbDG = $"SELECT * FROM [{_type.TB_DatosGenerales}] WHERE [NumeroPoliza]<>'' ORDER BY NumeroPoliza"; //Se seleccionan todos los registros de la tabla
            using (DbDataReader drSourceTbDG = GetDbCommand(strSelectTbDG, dbConnection).ExecuteReader()) //Se obtiene un IDataReader con el objeto necesario y la query.
            {
                // Example: TotalDatosGenerales = 25,000 gives batches of 10,000, 10,000 and 5,000;
                // with 800 it is a single batch of 800.
                int numTransacciones = _type.TotalDatosGenerales < 10_000 ? _type.TotalDatosGenerales : 10_000;
                int numReg = 1;
                int tamTransaccion = numTransacciones;
                int numReader = 0;
                int numReg2 = 1;
                double totalReg = _type.TotalDatosGenerales;
                int notNumReg = 1;
                double percent = 0;
                IDbContextTransaction transactionBD = null;
                if (noticationService is object)
                {
                    noticationService.SendNotification($"Guardando pólizas.");
                }

                try
                {
                    while (drSourceTbDG.Read())
                    {
                        if (CheckExisteIdentificador) // Revisamos si existe el campo de IDENTIFICADOR en la tabla.
                            CheckIdentificadorField(drSourceTbDG);

                        // Reiniciamos conteo
                        if (numReg > tamTransaccion)
                        {
                            numReader += tamTransaccion;
                            numReg = 1;
                            if (numReader + numTransacciones > _type.TotalDatosGenerales)
                            {
                                tamTransaccion = _type.TotalDatosGenerales - numReader;
                            }

                            tB_Polizas = new List<TB_Poliza>();
                            tB_Incisos = new List<TB_Inciso>();
                            tB_Capas = new List<TB_Capa>();
                        }

                        if (numReg == 1)
                        {
                            transactionBD = _applicationDbContext.Database.BeginTransaction();
                        }

                        string num_poliza = drSourceTbDG["NumeroPoliza"].ToString();
                        // This is the same duplicate rule as for contracts: one query per policy
                        // against the rows already saved for this portfolio.
                        if (_applicationDbContext.TB_Poliza.Count(i => i.NumPoliza == num_poliza && i.CarteraId == cartera.CarteraId) > 0)
                        {
                            return new GenericResponse() { Success = false, Mensaje = $"La póliza {num_poliza} ya existe en la cartera." };
                        }

                        // Insertamos cabecera de la póliza
                        TB_Poliza tB_Poliza;
                        RAMO ramo = _type.Ramo;

                        // In mixed files the branch comes from each header row's RAMO column.
                        if (ramo == RAMO.AMBOS)
                        {
                            ramo = drSourceTbDG["RAMO"].ToString().ToUpper() == "SISMO" ? RAMO.SISMO : RAMO.HIDRO;
                        }

                        // Missing or unparsable dates become DateTime.MinValue.
                        DateTime.TryParse(drSourceTbDG["FechaInicio"].ToString(), out DateTime fechaInicio);
                        DateTime.TryParse(drSourceTbDG["FechaFin"].ToString(), out DateTime fechaFin);
                        tB_Poliza = new TB_Poliza()
                        {
                            FechaFin = fechaFin,
                            FechaInicio = fechaInicio,
                            NumPoliza = num_poliza,
                            AppUserId = cartera.AppUserId,
                            CarteraId = cartera.CarteraId,
                            Ramo = ramo,
                            IsValid = true,
                        };

                        tB_Poliza.Incisos = new List<TB_Inciso>();
                        // SISMO / HIDRO

                        strSelectTbDG = $"SELECT * FROM [{_type.TB_Incisos}] WHERE NUM_POLIZA = @num_poliza"; //Todos los incisos que corresponden a la póliza
                        // Incisos are matched by NUM_POLIZA and capas by NumeroPoliza; both
                        // queries get the header's policy number as a parameter.
                        DbCommand cmdSourceRamo = GetDbCommand(strSelectTbDG, dbConnection);
                        AddParameter(cmdSourceRamo, "@num_poliza", num_poliza);
                        using (DbDataReader drSourceRamo = cmdSourceRamo.ExecuteReader())
                        {
                            //Insertamos los incisos
                            while (drSourceRamo.Read())
                            {
                                // Only SISMO and HIDRO rows produce incisos; with any other branch
                                // the policy keeps an empty Incisos list.
                                if (tB_Poliza.Ramo == RAMO.SISMO)
                                {
                                    tB_Poliza.Incisos.Add(Inserta_TB_Inciso_Sismo(drSourceRamo, (numReg2++), ramo));
                                }
                                else if (ramo == RAMO.HIDRO)
                                {
                                    tB_Poliza.Incisos.Add(Inserta_TB_Inciso_Hidro(drSourceRamo, (numReg2++), ramo));
                                }
                            }
                        }

                        strSelectTbDG = $"SELECT * FROM [{_type.TB_Capas}] WHERE NumeroPoliza = @num_poliza"; //Todos los capas que corresponden a la póliza
                        DbCommand cmdSourceCapas = GetDbCommand(strSelectTbDG, dbConnection);
                        AddParameter(cmdSourceCapas, "@num_poliza", num_poliza);
                        tB_Poliza.Capas = new List<TB_Capa>();
                        using (DbDataReader drSourceTbCapas = cmdSourceCapas.ExecuteReader())
                        {
                            //pasamos las capas de la tabla tb_capas a la tabla TB_Capa 
                            while (drSourceTbCapas.Read())
                            {
                                // Capas keep the order the reader returns, since this query has no
                                // ORDER BY and they are not sorted before numbering.
                                tB_Poliza.Capas.Add(InsertaCapas(drSourceTbCapas));
                            }
                        }

                        TIPO_POLIZA tipoPoliza = TIPO_POLIZA.AGRUPADA;
                        // TipoPoliza must be 1 (SEMIAGRUPADA) or 2 (AGRUPADA). Any other
                        // value, including empty or non-numeric text that parses to 0, stops the
                        // import with this policy's number.
                        int.TryParse(drSourceTbDG["TipoPoliza"].ToString(), out int valorTipoPoliza);
                        if (valorTipoPoliza == (int)TIPO_POLIZA.SEMIAGRUPADA)
                        {
                            tipoPoliza = TIPO_POLIZA.SEMIAGRUPADA;
                        }
                        else if (valorTipoPoliza == (int)TIPO_POLIZA.AGRUPADA)
                        {
                            tipoPoliza = TIPO_POLIZA.AGRUPADA;
                        }
                        else
                        {
                            return new GenericResponse() { Success = false, Mensaje = $"La póliza {num_poliza} tiene una configuración incorrecta. TipoPoliza debe ser 1 o 2." };
                        }

                        // NumeroCapa becomes the zero-based position, replacing the value read
                        // from the table. Example: three capas get "0", "1" and "2" in reading
                        // order.
                        var cont = 0;
                        foreach (var i in tB_Poliza.Capas)
                        {
                            i.NumeroCapa = cont.ToString();
                            cont++;
                        }

                        tB_Poliza.TipoPoliza = tipoPoliza;

                        tB_Polizas.Add(tB_Poliza);

                        // Flush at the batch's last policy, then commit.
                        if (numReg == tamTransaccion)
                        {
                            if (generic)
                            {
                                ColectivaGenerico(tB_Polizas, tB_Incisos, tB_Capas);
                            }
                            else
                            {
                                ColectivaBulkInsert(tB_Polizas, tB_Incisos, tB_Capas);
                            }

                            transactionBD.Commit();
                        }

                        numReg++;
                        if (noticationService is object)
                        {
                            // Sent every 100 policies, measured against TotalDatosGenerales.
                            percent = (notNumReg / totalReg) * 100;
                            if (notNumReg % 100 == 0)
                            {
                                noticationService.SendNotification($"Guardando pólizas {notNumReg} de {totalReg} ({int.Parse(Math.Truncate(percent).ToString())}%)");
                            }

                            notNumReg++;
                        }
                    }


                    return new GenericResponse() { Success = true, Mensaje = "Se han insertado correctamenta las pólizas." };
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "Inserción Colectiva");
                    return new GenericResponse() { Success = false, Mensaje = "Ha ocurrido un error al insetar las pólizas." };
                }
            }
        }

        /// <summary>
        /// Writes a batch of collective policies without bulk copy. On Oracle and MySQL each policy
        /// is inserted by its own query, and the id returned by that insert is written into each of
        /// its capas and incisos before they are inserted. On any other server the policies are
        /// added to the context and saved, and EF Core follows the Incisos and Capas navigation
        /// lists.
        /// </summary>
        private void ColectivaGenerico(List<TB_Poliza> tB_Polizas, List<TB_Inciso> tB_Incisos, List<TB_Capa> tB_Capas)
        {
            if (ConfigManager.GetConfig().TypeServerDataBase == TypeServerDataBase.ORACLE)
            {
                var _query = new OracleDB_Helper();
                // The policy sequence is looked up once per batch and handed to each policy
                // insert.
                var squence = _applicationDbContext.GetOracleSquence(nameof(TB_Poliza));
                foreach (var poliza in tB_Polizas)
                {
                    var id_poliza = _applicationDbContext.ORACLE_INSERT_QUERY(_query.QueryInsert_Poliza(poliza), squence);
                    foreach (var capa in poliza.Capas)
                    {
                        // Children need the parent's id, so they are inserted only after the
                        // policy insert has returned it.
                        capa.PolizaId = id_poliza;
                        _applicationDbContext.ORACLE_INSERT_QUERY(_query.QueryInsert_Capa(capa));
                    }

                    foreach (var inciso in poliza.Incisos)
                    {
                        inciso.PolizaId = id_poliza;
                        _applicationDbContext.ORACLE_INSERT_QUERY(_query.QueryInsert_Inciso(inciso));
                    }
                }
            }
            else if (ConfigManager.GetConfig().TypeServerDataBase == TypeServerDataBase.MYSQL)
            {
                var _query = new MySQLDB_Helper();
                foreach (var poliza in tB_Polizas)
                {
                    var id_poliza = _applicationDbContext.MYSQL_INSERT_QUERY(_query.QueryInsert_Poliza(poliza));
                    foreach (var capa in poliza.Capas)
                    {
                        capa.PolizaId = id_poliza;
                        _applicationDbContext.MYSQL_INSERT_QUERY(_query.QueryInsert_Capa(capa));
                    }

                    foreach (var inciso in poliza.Incisos)
                    {
                        inciso.PolizaId = id_poliza;
                        _applicationDbContext.MYSQL_INSERT_QUERY(_query.QueryInsert_Inciso(inciso));
                    }
                }
            }
            else
            {
                // AddRange on the object graph also marks the attached incisos and capas as new,
                // so one SaveChanges stores all three tables.
                _applicationDbContext.AddRange(tB_Polizas);
                _applicationDbContext.SaveChanges();
            }
        }

        /// <summary>
        /// Bulk-inserts a batch with parents first. PreserveInsertOrder with SetOutputIdentity
        /// writes the generated PolizaId back into each policy object, and the loop copies it into
        /// each inciso and capa before their own bulk inserts. Without it the children would not
        /// carry their policy's id. The children are collected into the shared lists, which the
        /// caller replaces at every new batch.
        /// </summary>
        private void ColectivaBulkInsert(List<TB_Poliza> tB_Polizas, List<TB_Inciso> tB_Incisos, List<TB_Capa> tB_Capas)
        {
            BulkConfig Config = new BulkConfig
            {
                PreserveInsertOrder = true,
                SetOutputIdentity = true
            };
            _applicationDbContext.BulkInsert(tB_Polizas, Config);
           
            foreach (var tP in tB_Polizas)
            {
                foreach (var i in tP.Incisos)
                {
                    i.PolizaId = tP.PolizaId;
                }

                tB_Incisos.AddRange(tP.Incisos);

                foreach (var i in tP.Capas)
                {
                    i.PolizaId = tP.PolizaId;
                }

                tB_Capas.AddRange(tP.Capas);

            }

            // Children go in only after every policy of the batch has its id.
            _applicationDbContext.BulkInsert(tB_Incisos, Config);
            _applicationDbContext.BulkInsert(tB_Capas, Config);
        }


        /// <summary>
        /// Maps one capa row. A null LimiteMaximo becomes 0; otherwise the text must parse as a
        /// double or double.Parse throws and the reader's catch ends the import. Coaseguro and
        /// Retencion stay null when null or empty.
        /// </summary>
        protected virtual TB_Capa InsertaCapas(DbDataReader data)
        {
            return new TB_Capa()
            {
                LimiteMaximo = data["LimiteMaximo"].Equals(DBNull.Value) ? 0 : (double?)double.Parse(data["LimiteMaximo"].ToString()),
                Coaseguro = GetDoubleValue(data["Coaseguro"], true),
                Retencion = GetDoubleValue(data["Retencion"], true),
                NumeroCapa = data["NumeroCapa"]?.ToString()
            };
        }

        /// <summary>
        /// Imports independent policies. Every incisos row with a non-empty NUM_POLIZA becomes its
        /// own policy with one inciso, and the policies are flushed in batches of up to 1,000
        /// through the independent writers. Exceptions are logged and returned as a failure
        /// response.
        /// </summary>
        protected GenericResponse InsertaIndependiente(DbConnection dbConnection, bool generic)
        {
            string strSelectTbDG = ""; //Se seleccionan todos los registros de la tabla
            strSelectTbDG = $"SELECT * FROM [{_type.TB_Incisos}] WHERE [NUM_POLIZA] Is Not Null AND [NUM_POLIZA]<>''"; // Se crea el objeto de consulta a la tabla
            try
            {
                DbCommand cmdSource = GetDbCommand(strSelectTbDG, dbConnection);

                if (noticationService is object)
                {
                    noticationService.SendNotification($"Guardando pólizas.");
                }

                using (var reader = cmdSource.ExecuteReader())
                {
                    if (CheckExisteIdentificador) // Revisamos si existe el campo de IDENTIFICADOR en la tabla.
                        CheckIdentificadorField(reader);


                    // Example: TotalIncisos = 2,500 gives batches of 1,000 and 1,000; at numReader
                    // = 2,000 the sum 2,000 + 1,000 exceeds 2,500, so the last batch is 500.
                    int numTransacciones = _type.TotalIncisos < 1000 ? _type.TotalIncisos : 1000; //E valor asigando a la generación de bulks
                    int numReg = 1;
                    int tamTransaccion = numTransacciones;
                    int numReader = 0;
                    int numReg2 = 1;
                    IDbContextTransaction transactionBD = null;

                    double totalReg = _type.TotalIncisos;
                    int notNumReg = 1;
                    double percent = 0;
                    while (reader.Read())
                    {
                        // Reiniciamos conteo
                        if (numReg > tamTransaccion)
                        {
                            numReader += tamTransaccion;
                            numReg = 1;
                            if (numReader + numTransacciones > _type.TotalIncisos)
                            {
                                tamTransaccion = _type.TotalIncisos - numReader;
                            }

                            tB_Polizas = new List<TB_Poliza>();
                            tB_Incisos = new List<TB_Inciso>();
                        }

                        if (numReg == 1)
                        {
                            transactionBD = _applicationDbContext.Database.BeginTransaction();
                        }

                        // Appends a policy to tB_Polizas; the independent writers take its inciso
                        // from the policy's Incisos list.
                        InsertaPolizaIndependiente(reader, (numReg2++));

                        if (numReg == tamTransaccion)
                        {
                            if (generic)
                            {
                                IndependienteGenerico(tB_Polizas, tB_Incisos);
                            }
                            else
                            {
                                IndependienteBulkInsert(tB_Polizas, tB_Incisos);
                            }
                            transactionBD.Commit();

                        }
                        numReg++;
                        if (noticationService is object)
                        {
                            percent = (notNumReg / totalReg) * 100;
                            if (notNumReg % 100 == 0)
                            {
                                noticationService.SendNotification($"Guardando pólizas {notNumReg} de {totalReg} ({int.Parse(Math.Truncate(percent).ToString())}%)");
                            }

                            notNumReg++;
                        }
                    }
                }

                return new GenericResponse() { Success = true, Mensaje = "Se han insertado correctamenta las pólizas." };
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, nameof(InsertaIndependiente));
                return new GenericResponse() { Success = false, Mensaje = "Ha ocurrido un error al insetar las pólizas." };
            }
        }

        /// <summary>
        /// Same per-server choice as ColectivaGenerico, for policies with incisos only. Oracle and
        /// MySQL insert each policy by query and stamp the returned id on its incisos; any other
        /// server saves through EF Core.
        /// </summary>
        private void IndependienteGenerico(List<TB_Poliza> tB_Polizas, List<TB_Inciso> tB_Incisos)
        {
            if (ConfigManager.GetConfig().TypeServerDataBase == TypeServerDataBase.ORACLE)
            {
                var _query = new OracleDB_Helper();
                var squence = _applicationDbContext.GetOracleSquence(nameof(TB_Poliza));
                foreach (var poliza in tB_Polizas)
                {
                    var id_poliza = _applicationDbContext.ORACLE_INSERT_QUERY(_query.QueryInsert_Poliza(poliza), squence);
                    foreach (var inciso in poliza.Incisos)
                    {
                        inciso.PolizaId = id_poliza;
                        _applicationDbContext.ORACLE_INSERT_QUERY(_query.QueryInsert_Inciso(inciso));
                    }
                }
            }
            else if (ConfigManager.GetConfig().TypeServerDataBase == TypeServerDataBase.MYSQL)
            {
                var _query = new MySQLDB_Helper();
                foreach (var poliza in tB_Polizas)
                {
                    var id_poliza = _applicationDbContext.MYSQL_INSERT_QUERY(_query.QueryInsert_Poliza(poliza));
                    foreach (var inciso in poliza.Incisos)
                    {
                        inciso.PolizaId = id_poliza;
                        _applicationDbContext.MYSQL_INSERT_QUERY(_query.QueryInsert_Inciso(inciso));
                    }
                }
            }
            else
            {
                _applicationDbContext.AddRange(tB_Polizas);
                _applicationDbContext.SaveChanges();
            }
        }

        /// <summary>
        /// Bulk-inserts the policies first so that SetOutputIdentity fills their PolizaId. It then
        /// copies that id into each inciso, gathers the incisos into the shared list and
        /// bulk-inserts them.
        /// </summary>
        private void IndependienteBulkInsert(List<TB_Poliza> tB_Polizas, List<TB_Inciso> tB_Incisos)
        {
            BulkConfig Config = new BulkConfig
            {
                PreserveInsertOrder = true,
                SetOutputIdentity = true
            };
            _applicationDbContext.BulkInsert(tB_Polizas, Config);
            foreach (var tP in tB_Polizas)
            {
                foreach (var i in tP.Incisos)
                {
                    i.PolizaId = tP.PolizaId;
                }

                tB_Incisos.AddRange(tP.Incisos);
            }

            _applicationDbContext.BulkInsert(tB_Incisos, Config);
        }

        /// <summary>
        /// Builds one INDEPENDIENTE policy from a single incisos row, reading NUM_POLIZA,
        /// FECHA_INICIO and FECHA_FIN from that same row, and adds it to tB_Polizas. It returns
        /// true whenever it finishes; failures surface as exceptions from the reader or the inciso
        /// mapper.
        /// </summary>
        protected bool InsertaPolizaIndependiente(DbDataReader data, int numReg)
        {
            RAMO ramoF = _type.Ramo;
            // With mixed files the branch is read per row; a RAMO other than SISMO, in any letter
            // case, gives HIDRO.
            if (ramoF == RAMO.AMBOS)
            {
                ramoF = data["RAMO"].ToString().ToUpper() == "SISMO" ? RAMO.SISMO : RAMO.HIDRO;
            }

            DateTime.TryParse(data["FECHA_INICIO"].ToString(), out var fecha_inicio);
            DateTime.TryParse(data["FECHA_FIN"].ToString(), out var fecha_fin);
            var oPoliza = new TB_Poliza()
            {
                NumPoliza = data["NUM_POLIZA"].ToString(),
                TipoPoliza = TIPO_POLIZA.INDEPENDIENTE,
                Ramo = ramoF,
                FechaInicio = fecha_inicio,
                FechaFin = fecha_fin,
                AppUserId = cartera.AppUserId,
                CarteraId = cartera.CarteraId,
                IsValid = true
            };

            oPoliza.Incisos = new List<TB_Inciso>();
            if (ramoF == RAMO.SISMO)
            {
                // numReg++ passes the current value; the increment only changes this method's
                // copy, so the caller's counter decides the numbering.
                oPoliza.Incisos.Add(Inserta_TB_Inciso_Sismo(data, (numReg++), ramoF));
            }
            else if (ramoF == RAMO.HIDRO)
            {
                oPoliza.Incisos.Add(Inserta_TB_Inciso_Hidro(data, (numReg++), ramoF));
            }

            tB_Polizas.Add(oPoliza);

            return true;
        }

        /// <summary>
        /// Builds one RNV policy with branch RIESGOSNOVALUABLES and its single inciso from the same
        /// row, and adds it to tB_Polizas. Unparsable dates become DateTime.MinValue.
        /// </summary>
        protected bool InsertaPolizaRNV(DbDataReader data, int numReg)
        {
            DateTime.TryParse(data["FECHA_INICIO"].ToString(), out var fecha_inicio);
            DateTime.TryParse(data["FECHA_FIN"].ToString(), out var fecha_fin);
            var oPoliza = new TB_Poliza()
            {
                NumPoliza = data["NUM_POLIZA"].ToString(),
                TipoPoliza = TIPO_POLIZA.RNV,
                Ramo = RAMO.RIESGOSNOVALUABLES,
                FechaInicio = fecha_inicio,
                FechaFin = fecha_fin,
                AppUserId = cartera.AppUserId,
                CarteraId = cartera.CarteraId,
                IsValid = true
            };

            oPoliza.Incisos = new List<TB_Inciso>();
            oPoliza.Incisos.Add(Inserta_TB_RiesgosNoValuables(data, (numReg++)));
            tB_Polizas.Add(oPoliza);

            return true;
        }

        /// <summary>
        /// Row mappers that derived importers override. The base versions throw
        /// NotImplementedException, which the calling reader's catch turns into a failure response.
        /// </summary>
        public virtual TB_Inciso Inserta_TB_Inciso_Hidro(DbDataReader data, int numReg, RAMO ramo)
        {
            throw new NotImplementedException();
        }

        public virtual TB_Inciso Inserta_TB_Inciso_Sismo(DbDataReader data, int numReg, RAMO ramo)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Called for every inciso of an accumulation contract, whatever its branch.
        /// </summary>
        public virtual TB_Inciso Inserta_TB_Cumulo(DbDataReader data, int numReg, RAMO ramo)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Called by the RNV reader once per source row.
        /// </summary>
        public virtual TB_Inciso Inserta_TB_RiesgosNoValuables(DbDataReader data, int numReg)
        {
            throw new NotImplementedException();
        }

        public void AsignaTarifa(TB_Inciso inciso)
        {

        }

        /// <summary>
        /// Collects the configured dynamic columns of the current row into a dictionary of strings,
        /// skipping null values, and returns its serialized form; with no CamposDinamicos list it
        /// returns null. Example: fields A and B where B is null give a dictionary holding only A.
        /// A column missing from the reader or a serialization error is logged with the record
        /// number and rethrown as a new Exception.
        /// </summary>
        public string GuardaCamposDinamicos(DbDataReader data, int numReg)
        {
            Dictionary<string, object> dictionaryField;
            string jsonFields;
            if (CamposDinamicos is object)
            {
                try
                {
                    dictionaryField = new Dictionary<string, object>();

                    foreach (var field in CamposDinamicos)
                    {
                        if (data[field] != DBNull.Value)
                        {
                            dictionaryField.Add(field, data[field].ToString());
                        }
                    }

                    jsonFields = NorroRo.Common.DynamicFields.SerializeDynamicFields(dictionaryField);
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, $"Problemas en el registro: {numReg}");
                    throw new Exception();
                }
            }
            else
            {
                return null;
            }

            return jsonFields;
        }

        /// <summary>
        /// Shared rule of the Get*Value helpers: DBNull and empty text give null when canBeNull is
        /// true, and 0 otherwise. Other text is parsed with the current culture's number format,
        /// and text that fails to parse gives 0, not null. Example: "abc" gives 0 even with
        /// canBeNull true.
        /// </summary>
        protected double? GetDoubleValue(object oValue, bool canBeNull)
        {
            if (oValue.Equals(DBNull.Value))
            {
                if (!canBeNull)
                {
                    return 0;
                }

                return null;
            }

            if (string.IsNullOrEmpty(oValue.ToString()))
            {
                if (!canBeNull)
                {
                    return 0;
                }

                return null;
            }

            double.TryParse(oValue.ToString(), out var r);
            return r;
        }

        /// <summary>
        /// Same rules as GetDoubleValue for int; text with decimals fails to parse, so "3.5" gives
        /// 0.
        /// </summary>
        protected int? GetIntValue(object oValue, bool canBeNull)
        {
            if (oValue.Equals(DBNull.Value))
            {
                if (!canBeNull)
                {
                    return 0;
                }

                return null;
            }

            if (string.IsNullOrEmpty(oValue.ToString()))
            {
                if (!canBeNull)
                {
                    return 0;
                }

                return null;
            }

            int.TryParse(oValue.ToString(), out var r);
            return r;
        }

        /// <summary>
        /// Same rules for short; values outside -32,768 to 32,767 fail to parse, so "40000" gives
        /// 0.
        /// </summary>
        protected short? GetShortValue(object oValue, bool canBeNull)
        {
            if (oValue.Equals(DBNull.Value))
            {
                if (!canBeNull)
                {
                    return 0;
                }

                return null;
            }

            if (string.IsNullOrEmpty(oValue.ToString()))
            {
                if (!canBeNull)
                {
                    return 0;
                }

                return null;
            }

            short.TryParse(oValue.ToString(), out var r);
            return r;
        }

        /// <summary>
        /// Tells whether a zipped copy of the same import kind already exists under
        /// TMP_SISTEMA/tmp_mdb_h/&lt;portfolio guid&gt;, named colectiva.zip or independiente.zip
        /// according to the Capas flag. A null configuration throws, and InsertaFile's catch turns
        /// that into a failure response.
        /// </summary>
        private bool CheckIfExistAccess()
        {
            if (configuration == null) throw new Exception("Configuration no inicializado");
            string TMP_SISTEMA = configuration["TMP_SISTEMA"];
            // The Guid is built from the integer CarteraId by ToGuid, so each portfolio gets its
            // own stable folder name.
            var carteraID = ToGuid(cartera.CarteraId);
            string filename = _type.Capas ? "colectiva.zip" : "independiente.zip";
            if (System.IO.File.Exists(Path.Combine(Path.Combine(TMP_SISTEMA, "tmp_mdb_h", carteraID.ToString()), filename)))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Stores the imported file as a single-entry zip in the portfolio's folder, creating the
        /// folder first. Returns false when a zip of the same kind is already there or when any
        /// step throws, which is logged; otherwise it returns ZipAccess's result.
        /// </summary>
        private bool SaveCopyAccess(string pathfile)
        {
            if (configuration == null) throw new Exception("Configuration no inicializado");
            string TMP_SISTEMA = configuration["TMP_SISTEMA"];
            var carteraID = ToGuid(cartera.CarteraId);
            string name = _type.Capas ? "colectiva.mdb" : "independiente.mdb";
            string filename = _type.Capas ? "colectiva.zip" : "independiente.zip";
            var carpetaCartera = Path.Combine(TMP_SISTEMA, "tmp_mdb_h", carteraID.ToString());

            try
            {
                if (!Directory.Exists(carpetaCartera))
                {
                    Directory.CreateDirectory(carpetaCartera);
                }

                // An existing copy makes this call return false without overwriting it.
                if (System.IO.File.Exists(Path.Combine(carpetaCartera, filename)))
                {
                    return false;
                }

                return ZipAccess(name, pathfile, Path.Combine(carpetaCartera, filename));
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, nameof(SaveCopyAccess));
                return false;
            }
        }

        /// <summary>
        /// Creates destFile as a new archive holding pathFile under the fixed entry name
        /// colectiva.mdb or independiente.mdb, whatever the source file is called. Exceptions
        /// propagate to SaveCopyAccess; otherwise it returns true.
        /// </summary>
        private bool ZipAccess(string name, string pathFile, string destFile)
        {
            using (ZipArchive archive = ZipFile.Open(destFile, ZipArchiveMode.Create))
            {
                archive.CreateEntryFromFile(pathFile, name);
            }

            return true;
        }

        /// <summary>
        /// Places the four bytes of value at the start of an otherwise zero 16-byte array. With
        /// BitConverter's little-endian order, 5 becomes 00000005-0000-0000-0000-000000000000, so
        /// distinct integers give distinct Guids.
        /// </summary>
        public Guid ToGuid(int value)
        {
            byte[] bytes = new byte[16];
            BitConverter.GetBytes(value).CopyTo(bytes, 0);
            return new Guid(bytes);
        }

        /// <summary>
        /// Gives every row of the Access incisos table a numeric ROW_ID_WELTEZO value. Returns true
        /// on success and false, after logging, when adding or filling the column fails; failures
        /// to change the primary key are reported and the method continues.
        /// </summary>
        private bool Add_ROW_ID_RHMex(OleDbConnection oleDbConnection)
        {
            // Large tables get ROW_ID_WELTEZO filled row by row in committed blocks. Smaller ones get
            // an AUTOINCREMENT column that Access numbers itself.
            if (_type.TotalIncisos > 100_000)
            {
                OleDbCommand oleDbCommand;
                string strSelectTbDG = "";
                try
                {
                    oleDbCommand = oleDbConnection.CreateCommand();
                    // The existing constraint is assumed to be named PrimaryKey; when no such
                    // constraint exists the failure is logged as a warning and the method goes on.
                    strSelectTbDG = $"ALTER TABLE [{_type.TB_Incisos}] DROP CONSTRAINT PrimaryKey;";
                    oleDbCommand.CommandText = strSelectTbDG;
                    oleDbCommand.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "No primarykey defined");
                }

                try
                {
                    oleDbCommand = oleDbConnection.CreateCommand();
                    // The new key covers NUM_POLIZA and NUM_REGISTRO, the pair the UPDATE below
                    // uses to find each row.
                    strSelectTbDG = $"ALTER TABLE [{_type.TB_Incisos}] ADD CONSTRAINT PrimaryKey PRIMARY KEY(NUM_POLIZA, NUM_REGISTRO)";
                    oleDbCommand.CommandText = strSelectTbDG;
                    oleDbCommand.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "No new pk_name defined");
                }

                try
                {
                    //Aqui hay que añadir un campo con id numérico a la tabla para distinguir cada inciso a nivel de BD
                    oleDbCommand = oleDbConnection.CreateCommand();
                    // The column starts empty and is filled below, one UPDATE per row.
                    strSelectTbDG = $"ALTER TABLE [{_type.TB_Incisos}] ADD COLUMN ROW_ID_WELTEZO NUMBER;";
                    oleDbCommand.CommandText = strSelectTbDG;
                    oleDbCommand.ExecuteNonQuery();

                    //Ahora hay que rellenar ese campo con valores incrementales.
                    string strSelectTbICols = $"SELECT NUM_POLIZA,NUM_REGISTRO FROM [{_type.TB_Incisos}] WHERE [NUM_POLIZA] Is Not Null AND [NUM_POLIZA]<>''";
                    DbCommand cmdTbInCols = GetDbCommand(strSelectTbICols, oleDbConnection);

                    if (noticationService is object)
                    {
                        noticationService.SendNotification($"Revisando integridad de pólizas.");
                    }

                    // The row reader stays open while the UPDATEs run on the same connection
                    // through a separate command.
                    using (DbDataReader drSourceTbInc = cmdTbInCols.ExecuteReader())
                    {
                        // Batches of up to 50,000 updates, sized from TotalIncisos in the same way
                        // as in the import readers.
                        int numTransacciones = _type.TotalIncisos < 50_000 ? _type.TotalIncisos : 50_000;
                        int numReg = 1;
                        int tamTransaccion = numTransacciones;
                        int numReader = 0;
                        OleDbTransaction transactionBD = null;
                        double totalReg = _type.TotalIncisos;
                        int notNumReg = 1;
                        double percent = 0;
                        while (drSourceTbInc.Read())
                        {
                            if (numReg > tamTransaccion)
                            {
                                numReader += tamTransaccion;
                                numReg = 1;
                                if (numReader + numTransacciones > _type.TotalIncisos)
                                {
                                    tamTransaccion = _type.TotalIncisos - numReader;
                                }
                            }

                            if (numReg == 1)
                            {
                                // This transaction is opened on the OLE DB connection itself, not
                                // on the EF Core context.
                                transactionBD = oleDbConnection.BeginTransaction();
                            }

                            // A command on a connection with a pending OLE DB transaction must
                            // carry that transaction, so it is set on every row, including the
                            // first of each batch.
                            oleDbCommand.Transaction = transactionBD;
                            //Update
                            strSelectTbDG = $"UPDATE [{_type.TB_Incisos}] " +
                                "SET ROW_ID_WELTEZO=? WHERE NUM_POLIZA=? AND NUM_REGISTRO=?;";

                            oleDbCommand.CommandText = strSelectTbDG;
                            oleDbCommand.Parameters.Clear();
                            // OLE DB binds ? markers by position, not by name, so the three
                            // parameters must be added in the order ROW_ID_WELTEZO, NUM_POLIZA,
                            // NUM_REGISTRO.
                            oleDbCommand.Parameters.AddWithValue("@row_id", notNumReg);
                            oleDbCommand.Parameters.AddWithValue("@num_poliza", drSourceTbInc["NUM_POLIZA"].ToString());
                            oleDbCommand.Parameters.AddWithValue("@num_registro", drSourceTbInc["NUM_REGISTRO"]);
                            oleDbCommand.ExecuteNonQuery();
                            // Confirmamos la transacción
                            if (numReg == tamTransaccion)
                            {
                                // Each block of updates is committed at its last row, as the
                                // import readers do with their inserts.
                                transactionBD.Commit();
                            }
                            numReg++;

                            if (noticationService is object)
                            {
                                percent = (notNumReg / totalReg) * 100;
                                // Sent every 1,000 rows here, not every 100.
                                if (notNumReg % 1000 == 0)
                                {
                                    noticationService.SendNotification($"Revisando integridad de pólizas {notNumReg} de {totalReg} ({int.Parse(Math.Truncate(percent).ToString())}%)");
                                }
                            }

                            // notNumReg is also the ROW_ID_WELTEZO value, so it advances on every
                            // row whether or not a notification service exists. The ids run 1, 2,
                            // 3 and so on in reader order.
                            notNumReg++;
                        }

                    }


                    return true;
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, nameof(Add_ROW_ID_RHMex));
                    return false;
                }
            }
            else
            {
                try
                {
                    //Aqui hay que añadir un campo con id numérico a la tabla para distinguir cada inciso a nivel de BD
                    OleDbCommand oleDbCommand;
                    string strSelectTbDG = "";
                    try
                    {
                        oleDbCommand = oleDbConnection.CreateCommand();
                        strSelectTbDG = $"ALTER TABLE [{_type.TB_Incisos}] DROP CONSTRAINT PrimaryKey;";
                        oleDbCommand.CommandText = strSelectTbDG;
                        oleDbCommand.ExecuteNonQuery();
                    }
                    catch (Exception)
                    {
                        // In this branch a missing key is written to the console, not to the
                        // logger.
                        Console.WriteLine("No primarykey defined");
                    }

                    oleDbCommand = oleDbConnection.CreateCommand();
                    // The new column is also made the primary key, taking the place of the one
                    // dropped above.
                    strSelectTbDG = $"ALTER TABLE [{_type.TB_Incisos}] ADD COLUMN ROW_ID_WELTEZO AUTOINCREMENT PRIMARY KEY;";
                    oleDbCommand.CommandText = strSelectTbDG;
                    oleDbCommand.ExecuteNonQuery();

                    return true;
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, nameof(Add_ROW_ID_RHMex));
                    return false;
                }
            }
        }
    }
}
