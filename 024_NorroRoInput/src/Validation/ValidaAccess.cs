/*
 * Validates an imported portfolio file before it is loaded: Access or Excel through the ACE OLE DB
 * provider on Windows, or SQLite on any platform. ValidaFile opens the connection and runs
 * ValidaGeneral, which checks that each required table holds its expected columns and derives
 * CamposDinamicos. It then picks one per-row routine by portfolio type. Those routines walk the
 * rows and hand each one to accessValidador, whose accumulated FieldValidator list becomes the
 * result. GetDbCommand, GetDbAdapter and GetSchema hide the provider difference. The
 * expected-column lists and accessValidador must be set before ValidaFile runs; noticationService
 * may stay null, which only silences progress messages.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Linq;

using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Logging;

using NorroRo.Common;

namespace NorroRo.Input.Validation;

public abstract class ValidaAccess
{
    protected readonly Microsoft.Extensions.Logging.ILogger logger;
    protected IAccessValidador accessValidador;
    protected IHubService noticationService;
    /// <summary>
    /// Expected column names per table. ValidaGeneral reports any that the file lacks, and all of
    /// them are subtracted from the incisos columns when CamposDinamicos is derived.
    /// </summary>
    protected List<string> FieldsTB_Capas;
    protected List<string> FieldsTB_DatosGenerales;
    protected List<string> FieldsTB_Incisos;
    protected List<string> FieldsTB_Cumulos;
    /// <summary>
    /// Extra incisos columns required only for ACTUALIZADA or REGULATORIA portfolios, one list per
    /// ramo. Each must be non-null whenever type.Ramo calls for it, though the CamposDinamicos step
    /// accepts null.
    /// </summary>
    protected List<string> TB_IncisosSismo;
    protected List<string> TB_IncisosHidro;
    /// <summary>
    /// Special columns, set by both constructors, that are never counted as dynamic.
    /// </summary>
    protected List<string> CamposEspeciales;
    /// <summary>
    /// Incisos columns outside every known list and other than IDENTIFICADOR. Recomputed by each
    /// ValidaGeneral run that passes the incisos checks.
    /// </summary>
    public List<string> CamposDinamicos;
    /// <summary>
    /// When true, ValidaFile succeeds only with an empty result list. When false, only entries
    /// whose Tipo is ERROR make it fail.
    /// </summary>
    protected bool toleranciaErrores;

    /// <summary>
    /// Missing-column messages. Reset by ValidaFile before each ValidaGeneral call and returned as
    /// RawData when that check fails.
    /// </summary>
    private List<FieldValidator> GeneralFieldValidator;

    public ValidaAccess(Microsoft.Extensions.Logging.ILogger logger, bool toleranciaErrores)
    {
        this.toleranciaErrores = toleranciaErrores;
        this.logger = logger;
        this.CamposEspeciales = new List<string>() { "OCUPANTES", "RESERVA", "CP", "1X", "2X", "FAC", "DANO_CONSECUENCIAL","DISASTER_CASH" };
    }

    public ValidaAccess(Microsoft.Extensions.Logging.ILogger logger, bool toleranciaErrores, Microsoft.Extensions.Configuration.IConfiguration configuration)
    {
        this.toleranciaErrores = toleranciaErrores;
        this.logger = logger;
        this.CamposEspeciales = new List<string>() { "OCUPANTES", "RESERVA", "CP", "1X", "2X", "FAC", "DANO_CONSECUENCIAL", "DISASTER_CASH" };
    }

    #region Inicio

    /// <summary>
    /// Returns Success together with the FieldValidator list as RawData. Any exception is logged
    /// and yields Success false without RawData.
    /// </summary>
    public GenericResponse ValidaFile(string pathFile, NorroRo.Common.TypeImportDB type)
    {
        List<FieldValidator> list = null;
        try
        {
            // Validación Generales
            if (System.Runtime.InteropServices.RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.Windows))
            {
                // The ACE provider is reached only on Windows. Elsewhere an Access or Excel file
                // leaves list null and ends in the NotSupportedException below.
                if (type.TypeFile == TYPE_FILE.ACCESS || type.TypeFile == TYPE_FILE.EXCEL)
                {
                    // HDR=YES makes the first row of each Excel sheet supply the column names that
                    // GetSchema and the queries look up.
                    using (OleDbConnection conn = new OleDbConnection((type.TypeFile == TYPE_FILE.ACCESS) ? "Provider=Microsoft.ACE.OLEDB.12.0;data source=" + pathFile : "Provider=Microsoft.ACE.OLEDB.12.0;data source=" + pathFile + ";Extended Properties=\"Excel 12.0;HDR=YES\";"))
                    {
                        conn.Open();
                        // Reset so that messages from an earlier call on this instance do not
                        // appear in this result.
                        this.GeneralFieldValidator = new List<FieldValidator>();

                        var general = this.ValidaGeneral(conn, type);

                        // Column failures stop the process here, before any row-level query reads
                        // those columns.
                        if (!general.Success)
                        {
                            conn.Dispose();
                            return new GenericResponse()
                            {
                                Success = false,
                                RawData = this.GeneralFieldValidator
                            };
                        }

                        // ACTUALIZADA and REGULATORIA portfolios take the layered path when
                        // type.Capas is set, and the row-by-row path otherwise.
                        if (type.TipoCartera == TIPO_CARTERA.ACTUALIZADA || type.TipoCartera == TIPO_CARTERA.REGULATORIA)
                        {
                            if (type.Capas)
                            {
                                list = ValidaColectiva(conn, type);
                            }
                            else
                            {
                                list = ValidaIndependiente(conn, type);
                            }
                        }
                        else if (type.TipoCartera == TIPO_CARTERA.CUMULOS)
                        {
                            list = ValidaCumulo(conn, type);
                        }
                        else if (type.TipoCartera == TIPO_CARTERA.RNV)
                        {
                            list = ValidaNoValuable(conn, type);
                        }
                        else
                        {
                            // Any other portfolio type throws, and the general catch turns that
                            // into Success false.
                            throw new NotImplementedException(string.Format("Tipo no implementado {0}", type.TipoCartera.ToString()));
                        }
                        conn.Dispose();
                    }
                }
            }

            // SQLite is checked regardless of platform and repeats the same dispatch through the
            // provider-neutral helpers.
            if (type.TypeFile == TYPE_FILE.SQLITE)
            {
                using (DbConnection conn = new SqliteConnection($"Data Source={pathFile};"))
                {
                    conn.Open();
                    this.GeneralFieldValidator = new List<FieldValidator>();
                    var general = ValidaGeneral(conn, type);

                    if (!general.Success)
                    {
                        conn.Dispose();
                        return new GenericResponse()
                        {
                            Success = false,
                            RawData = this.GeneralFieldValidator
                        };
                    }

                    if (type.TipoCartera == TIPO_CARTERA.ACTUALIZADA || type.TipoCartera == TIPO_CARTERA.REGULATORIA)
                    {
                        if (type.Capas)
                        {
                            list = ValidaColectiva(conn, type);
                        }
                        else
                        {
                            list = ValidaIndependiente(conn, type);
                        }
                    }
                    else if (type.TipoCartera == TIPO_CARTERA.CUMULOS)
                    {
                        list = ValidaCumulo(conn, type);
                    }
                    else if (type.TipoCartera == TIPO_CARTERA.RNV)
                    {
                        list = ValidaNoValuable(conn, type);
                    }
                    else
                    {
                        throw new NotImplementedException(string.Format("Tipo no implementado {0}", type.TipoCartera.ToString()));
                    }
                    conn.Dispose();
                }
            }

            // Reached when the file type matched no branch, or when Access or Excel ran off
            // Windows. The throw lands in the general catch.
            if (list == null)
            {
                throw new NotSupportedException("No se soporta el tipo de base de datos.");
            }

            // Example: a list holding one entry whose Tipo is not ERROR fails with
            // toleranciaErrores true but passes with it false.
            if (this.toleranciaErrores)
            {
                return new GenericResponse()
                {
                    Success = list.Count == 0,
                    RawData = list
                };
            }

            return new GenericResponse()
            {
                Success = list.Where((FieldValidator i) => i.Tipo == RVALIDACION.ERROR).Count() == 0,
                RawData = list
            };
        }
        catch (OleDbException e)
        {
            // Both catches fall through to the shared Success=false response below.
            logger.LogError(e, "Error Oldb");
        }
        catch (Exception ex)
        {
            logger.LogError(ex, "Revisar inserción de archivos.");
        }
        return new GenericResponse() { Success = false };
    }

    #endregion

    #region Filtro

    /// <summary>
    /// Checks required columns table by table. It returns at the first table with gaps, after
    /// adding one message that names the missing columns; the returned Mensaje is shorter and omits
    /// them. Incisos is always checked. The SISMO and HIDRO extras are checked only for ACTUALIZADA
    /// or REGULATORIA, and DatosGenerales and Capas only when type.Capas is set.
    /// </summary>
    private GenericResponse ValidaGeneral(DbConnection conn, TypeImportDB type)
    {
        //Valida Incisos
        var incisosSchema = GetSchema(conn, type, type.TB_Incisos);
        // Intersect yields distinct names, so the count matches the list size only when every
        // expected column is present. Example: expected A,B,C against file columns A,C,X gives 2,
        // and Except below names B.
        int incisos_validacion = FieldsTB_Incisos.Intersect(incisosSchema).Count();
        if (incisos_validacion != FieldsTB_Incisos.Count)
        {
            var inter = FieldsTB_Incisos.Except(incisosSchema);
            GeneralFieldValidator.Add(new FieldValidator() { Mensaje = string.Format("El archivo no contiene las columnas básicas de la tabla {0}. Revisar si existen los siguientes campos: {1}", type.TB_Incisos, string.Join(",", inter)) });
            return new GenericResponse() { Success = false, Mensaje = string.Format("El archivo no contiene las columnas básicas de la tabla {0}.", type.TB_Incisos) };
        }

        if (type.TipoCartera == TIPO_CARTERA.ACTUALIZADA || type.TipoCartera == TIPO_CARTERA.REGULATORIA)
        {
            // AMBOS requires both extra sets, while a single ramo requires only its own.
            if (type.Ramo == RAMO.AMBOS || type.Ramo == RAMO.SISMO)
            {
                int incisos_validacion_sismo = TB_IncisosSismo.Intersect(incisosSchema).Count();
                if (incisos_validacion_sismo != TB_IncisosSismo.Count)
                {
                    var inter = TB_IncisosSismo.Except(incisosSchema);
                    GeneralFieldValidator.Add(new FieldValidator() { Mensaje = string.Format("El archivo no contiene las columnas básicas de la tabla {0} para el ramo de SISMO. Revisar si existen los siguientes campos: {1}", type.TB_Incisos, string.Join(",", inter)) });
                    return new GenericResponse() { Success = false, Mensaje = string.Format("El archivo no contiene las columnas básicas de la tabla {0} para el ramo de SISMO.", type.TB_Incisos) };
                }
            }
            if (type.Ramo == RAMO.AMBOS || type.Ramo == RAMO.HIDRO)
            {
                int incisos_validacion_hidro = TB_IncisosHidro.Intersect(incisosSchema).Count();
                if (incisos_validacion_hidro != TB_IncisosHidro.Count)
                {
                    var inter = TB_IncisosHidro.Except(incisosSchema);
                    GeneralFieldValidator.Add(new FieldValidator() { Mensaje = string.Format("El archivo no contiene las columnas básicas de la tabla {0} para el ramo de HIDRO. Revisar si existen los siguientes campos: {1}", type.TB_Incisos, string.Join(",", inter)) });
                    return new GenericResponse() { Success = false, Mensaje = string.Format("El archivo no contiene las columnas básicas de la tabla {0} para el ramo de HIDRO.", type.TB_Incisos) };
                }
            }
        }

        // Derived before the DatosGenerales and Capas checks, so it is set even when those checks
        // fail. Except uses case-sensitive string equality, so a known name spelled with other
        // casing counts as dynamic. Example: NUM_POLIZA, OCUPANTES and X, with NUM_POLIZA in
        // FieldsTB_Incisos, leave only X.
        CamposDinamicos = incisosSchema.Except(FieldsTB_DatosGenerales).Except(FieldsTB_Capas).Except(CamposEspeciales).ToList();

        if (TB_IncisosHidro != null)
        {
            CamposDinamicos = CamposDinamicos.Except(TB_IncisosHidro).ToList();
        }
        if (TB_IncisosSismo != null)
        {
            CamposDinamicos = CamposDinamicos.Except(TB_IncisosSismo).ToList();
        }
        CamposDinamicos = CamposDinamicos.Except(FieldsTB_Incisos).ToList();
        CamposDinamicos = CamposDinamicos.Except(new List<string> { "IDENTIFICADOR" }).ToList();

        // Layered portfolios also need the general-data and layer tables to carry their columns.
        if (type.Capas)
        {
            //Valida Datos generales
            var datosGeneralesSchema = GetSchema(conn, type, type.TB_DatosGenerales);
            int datosGenerales_validacion = FieldsTB_DatosGenerales.Intersect(datosGeneralesSchema).Count();
            if (datosGenerales_validacion != FieldsTB_DatosGenerales.Count)
            {
                var inter = FieldsTB_DatosGenerales.Except(datosGeneralesSchema);
                GeneralFieldValidator.Add(new FieldValidator() { Mensaje = string.Format("El archivo no contiene las columnas básicas de la tabla {0}. Revisar si existen los siguientes campos: {1}", type.TB_DatosGenerales, string.Join(",", inter)) });
                return new GenericResponse() { Success = false, Mensaje = string.Format("El archivo no contiene las columnas básicas de la tabla {0}.", type.TB_DatosGenerales) };
            }

            //Valida Capas
            var capasSchema = GetSchema(conn, type, type.TB_Capas);
            int capas_validacion = FieldsTB_Capas.Intersect(capasSchema).Count();
            if (capas_validacion != FieldsTB_Capas.Count)
            {
                var inter = FieldsTB_Capas.Except(capasSchema);
                GeneralFieldValidator.Add(new FieldValidator() { Mensaje = string.Format("El archivo no contiene las columnas básicas de la tabla {0}. Revisar si existen los siguientes campos: {1}", type.TB_Capas, string.Join(",", inter)) });
                return new GenericResponse() { Success = false, Mensaje = string.Format("El archivo no contiene las columnas básicas de la tabla {0}.", type.TB_Capas) };
            }
        }
        return new GenericResponse(true, "Formato correcto.");
    }

    /// <summary>
    /// Validates contract-keyed portfolios. For each DatosGenerales row it validates the incisos
    /// sharing that row's ID_Contrato and sums the values Valida returns into tivFilter. It then
    /// passes that contract's Capas rows and the sum to ValidaCapas. Findings accumulate inside
    /// accessValidador.
    /// </summary>
    public List<FieldValidator> ValidaCumulo(DbConnection dbConnection, TypeImportDB type)
    {
        noticationService?.SendNotification("Se inicializa la validación de la cartera.");

        // Each contract id that appears more than once yields a row, and a single duplicate aborts
        // validation with one error before any per-row work.
        string query = $"SELECT COUNT(*) as Total FROM [{type.TB_DatosGenerales}] GROUP BY ID_Contrato HAVING  COUNT(*) > 1";
        var dbCommand = GetDbCommand(query, dbConnection, type);
        using (DbDataReader dr = dbCommand.ExecuteReader())
        {
            if (dr.HasRows)
            {
                // A fresh list, so findings already held by accessValidador are not part of this
                // result.
                return new List<FieldValidator>()
                {
                    new FieldValidator()
                    {
                        Tipo=RVALIDACION.ERROR,
                        Mensaje=string.Format("El Id del Contrato debe ser unico en la tabla {0}", type.TB_DatosGenerales)
                    }
                };
            }
        }

        // Running 1-based row number across all contracts, passed to Valida to identify each
        // incisos row.
        int countIncisos = 1;
        // Rows whose NumeroPoliza is NULL are skipped as well, since NULL<>'' is never true in
        // SQL.
        query = $"SELECT * FROM [{type.TB_DatosGenerales}] WHERE [NumeroPoliza]<>''";
        dbCommand = GetDbCommand(query, dbConnection, type);
        using (DbDataReader dr = dbCommand.ExecuteReader())
        {
            double _totalCartera = type.TotalDatosGenerales;
            int index = 1;
            double porcentaje = 0;
            while (dr.Read())
            {
                string id_contrato = dr["ID_Contrato"].ToString();

                query = $"SELECT * FROM [{type.TB_Incisos}] WHERE ID_Contrato = @valor";
                dbCommand = GetDbCommand(query, dbConnection, type);
                // The id is bound as a parameter value, so it is not spliced into the SQL text.
                AddParameter(dbCommand, id_contrato);

                double tivFilter = 0;
                using (DbDataReader drInciso = dbCommand.ExecuteReader())
                {
                    while (drInciso.Read())
                    {
                        // Each incisos row adds whatever Valida returns to the total later handed
                        // to ValidaCapas with this contract's layers.
                        tivFilter += accessValidador.Valida(drInciso, countIncisos++);
                    }
                }

                query = $"SELECT * FROM [{type.TB_Capas}] WHERE ID_Contrato = @valor";
                dbCommand = GetDbCommand(query, dbConnection, type);
                AddParameter(dbCommand, id_contrato);

                // Filled fully rather than streamed, so the row count can choose between the
                // empty-table error and ValidaCapas.
                DataTable dtSchema = new DataTable(type.TB_Capas);
                var adapter = GetDbAdapter(dbCommand, type);
                adapter.Fill(dtSchema);

                if (dtSchema.Rows.Count == 0)
                {
                    accessValidador.GetFields().Add(new FieldValidator() { Tipo = RVALIDACION.ERROR, Mensaje = string.Format("La tabla {0} se encuentra vacía, o ningun registro corresponde al Id del Contrato ({1})", type.TB_DatosGenerales, id_contrato) });
                }
                else
                {
                    accessValidador.ValidaCapas(dtSchema, tivFilter);
                }

                if (noticationService != null)
                {
                    // index is an int but _totalCartera is a double, so the division keeps
                    // fractions. Example: index 30 of 120 gives 25, shown truncated; a message
                    // goes out every 30th contract.
                    porcentaje = ((index / _totalCartera) * 100);
                    if (index % 30 == 0)
                    {
                        noticationService.SendNotification(string.Format("Validando cartera {0} de {1} ({2}%) |  {3}", index, _totalCartera, int.Parse(Math.Truncate(porcentaje).ToString()), id_contrato));
                    }
                    index++;
                }
            }
        }

        noticationService?.SendNotification("Validación terminada.");

        return accessValidador.GetFields();
    }

    /// <summary>
    /// Policy-keyed counterpart of ValidaCumulo. Duplicates are checked on NumeroPoliza, incisos
    /// are matched by NUM_POLIZA, and layers are matched by NumeroPoliza.
    /// </summary>
    public List<FieldValidator> ValidaColectiva(DbConnection dbConnection, TypeImportDB type)
    {
        noticationService?.SendNotification("Se inicializa la validación de la cartera.");

        string query = $"SELECT COUNT(*) as Total FROM [{type.TB_DatosGenerales}] GROUP BY NumeroPoliza HAVING  COUNT(*) > 1";
        var dbCommand = this.GetDbCommand(query, dbConnection, type);
        using (DbDataReader dr = dbCommand.ExecuteReader())
        {
            if (dr.HasRows)
            {
                return new List<FieldValidator>()
                {
                    new FieldValidator()
                    {
                        Tipo = RVALIDACION.ERROR,
                        Mensaje= string.Format("El Número de Póliza debe ser unico en la tabla {0}", type.TB_DatosGenerales)
                    }
                };
            }
        }

        int countIncisos = 1;
        query = $"SELECT * FROM [{type.TB_DatosGenerales}] WHERE [NumeroPoliza]<>''";
        dbCommand = this.GetDbCommand(query, dbConnection, type);
        using (DbDataReader dr = dbCommand.ExecuteReader())
        {
            double _totalCartera = type.TotalDatosGenerales;
            int index = 1;
            double porcentaje = 0;
            while (dr.Read())
            {
                string _poliza = dr["NumeroPoliza"].ToString();

                // A value that does not parse leaves poliza_type at 0, so it is reported like any
                // value other than 1 or 2. Validation of that policy still continues.
                int.TryParse(dr["TipoPoliza"].ToString(), out var poliza_type);
                if (poliza_type != 1 && poliza_type != 2)
                {
                    accessValidador.GetFields().Add(new FieldValidator() { Tipo = RVALIDACION.ERROR, Mensaje = string.Format("La póliza {0} tiene una configuración incorrecta. TipoPoliza debe ser 1 o 2.", _poliza) });
                }

                query = $"SELECT * FROM [{type.TB_Incisos}] WHERE NUM_POLIZA = @valor";
                dbCommand = this.GetDbCommand(query, dbConnection, type);
                AddParameter(dbCommand, _poliza);

                double tivFilter = 0;
                using (DbDataReader drInciso = dbCommand.ExecuteReader())
                {
                    while (drInciso.Read())
                    {
                        tivFilter += accessValidador.Valida(drInciso, countIncisos++);
                    }
                }

                query = $"SELECT * FROM [{type.TB_Capas}] WHERE NumeroPoliza = @valor";
                dbCommand = this.GetDbCommand(query, dbConnection, type);
                AddParameter(dbCommand, _poliza);

                DataTable dtSchema = new DataTable(type.TB_Capas);
                var adapter = GetDbAdapter(dbCommand, type);
                adapter.Fill(dtSchema);

                if (dtSchema.Rows.Count == 0)
                {
                    accessValidador.GetFields().Add(new FieldValidator() { Tipo = RVALIDACION.ERROR, Mensaje = string.Format("La tabla {0} se encuentra vacía, o ningun registro corresponde al numero de póliza ({1})", type.TB_DatosGenerales, _poliza) });
                }
                else
                {
                    accessValidador.ValidaCapas(dtSchema, tivFilter);
                }

                if (noticationService != null)
                {
                    // Same progress arithmetic as in ValidaCumulo: a message every 30 policies,
                    // with a percentage truncated from index over TotalDatosGenerales.
                    porcentaje = ((index / _totalCartera) * 100);
                    if (index % 30 == 0)
                    {
                        noticationService.SendNotification(string.Format("Validando cartera {0} de {1} ({2}%) |  {3}", index, _totalCartera, int.Parse(Math.Truncate(porcentaje).ToString()), _poliza));
                    }
                    index++;
                }
            }
        }

        noticationService?.SendNotification("Validación terminada.");

        return accessValidador.GetFields();
    }

    /// <summary>
    /// Validates each incisos row with a non-empty NUM_POLIZA on its own, with no grouping or layer
    /// checks, and drops the value Valida returns. Progress is measured against type.TotalIncisos
    /// and sent every 500,000 rows, formatted with thousands separators.
    /// </summary>
    protected List<FieldValidator> ValidaNoValuable(DbConnection dbConnection, TypeImportDB type)
    {
        noticationService?.SendNotification("Se inicializa la validación de la cartera.");

        string query = $"SELECT * FROM [{type.TB_Incisos}] WHERE [NUM_POLIZA]<>''";
        using (DbDataReader dr = GetDbCommand(query, dbConnection, type).ExecuteReader())
        {
            int countIncisos = 1;
            double _totalCartera = type.TotalIncisos;
            int index = 1;
            double porcentaje = 0;
            while (dr.Read())
            {
                accessValidador.Valida(dr, countIncisos++);

                if (noticationService != null)
                {
                    porcentaje = ((index / _totalCartera) * 100);
                    if (index % 500000 == 0)
                    {
                        noticationService.SendNotification(string.Format("Validando cartera {0} de {1} ({2}%)", index.ToString("N0"), _totalCartera.ToString("N0"), int.Parse(Math.Truncate(porcentaje).ToString())));
                    }
                    index++;
                }
            }
        }
        return accessValidador.GetFields();
    }

    /// <summary>
    /// The same row-by-row pass as ValidaNoValuable, used for ACTUALIZADA or REGULATORIA portfolios
    /// without layers.
    /// </summary>
    protected List<FieldValidator> ValidaIndependiente(DbConnection dbConnection, TypeImportDB type)
    {
        noticationService?.SendNotification("Se inicializa la validación de la cartera.");

        string query = $"SELECT * FROM [{type.TB_Incisos}] WHERE [NUM_POLIZA]<>''";
        using (DbDataReader dr = GetDbCommand(query, dbConnection, type).ExecuteReader())
        {
            int countIncisos = 1;
            double _totalCartera = type.TotalIncisos;
            int index = 1;
            double porcentaje = 0;
            while (dr.Read())
            {
                _ = dr["NUM_POLIZA"];
                accessValidador.Valida(dr, countIncisos++);

                if (noticationService != null)
                {
                    porcentaje = ((index / _totalCartera) * 100);
                    if (index % 500000 == 0)
                    {
                        noticationService.SendNotification(string.Format("Validando cartera {0} de {1} ({2}%)", index.ToString("N0"), _totalCartera.ToString("N0"), int.Parse(Math.Truncate(porcentaje).ToString())));
                    }
                    index++;
                }
            }
        }
        return accessValidador.GetFields();
    }

    #endregion

    #region Commons

    /// <summary>
    /// Returns one table's column names through the provider's metadata API. These names feed
    /// ValidaGeneral's set comparisons.
    /// </summary>
    private List<string> GetSchema(DbConnection dbConnection, TypeImportDB type, string table)
    {
        if (type.TypeFile == TYPE_FILE.ACCESS || type.TypeFile == TYPE_FILE.EXCEL)
        {
            // The restriction array filters on catalog, schema and table name, with null leaving
            // the first two unrestricted. A missing table yields no rows and so an empty list,
            // which then fails every expected column.
            DataTable schema = (dbConnection as OleDbConnection).GetOleDbSchemaTable(OleDbSchemaGuid.Columns, new object[] { null, null, table });

            var columnOrdinalForName = schema.Columns["COLUMN_NAME"].Ordinal;
            return schema.Rows.Cast<DataRow>().Select(r => r.ItemArray[columnOrdinalForName].ToString()).ToList();

        }
        if (type.TypeFile == TYPE_FILE.SQLITE)
        {
            return SqliteTools.GetColumns(dbConnection as SqliteConnection, table);
        }
        throw new NotSupportedException("No se soporta el tipo de base de datos.");
    }

    /// <summary>
    /// Picks the command class that matches the file type. The connection must belong to the same
    /// provider, since the as-cast gives null otherwise.
    /// </summary>
    private DbCommand GetDbCommand(string query, DbConnection connection, TypeImportDB type)
    {
        if (type.TypeFile == TYPE_FILE.ACCESS || type.TypeFile == TYPE_FILE.EXCEL)
        {
            return new OleDbCommand(query, connection as OleDbConnection);
        }
        if (type.TypeFile == TYPE_FILE.SQLITE)
        {
            return new SqliteCommand(query, connection as SqliteConnection);
        }
        throw new NotSupportedException("No se soporta el tipo de base de datos.");
    }

    private static void AddParameter(DbCommand dbCommand, object value)
    {
        DbParameter parameter = dbCommand.CreateParameter();
        parameter.ParameterName = "@valor";
        parameter.Value = value ?? DBNull.Value;
        dbCommand.Parameters.Add(parameter);
    }

    /// <summary>
    /// The connection is already open when Fill runs, so Fill leaves it open for the following
    /// queries.
    /// </summary>
    private DbDataAdapter GetDbAdapter(DbCommand dbCommand, TypeImportDB type)
    {
        if (type.TypeFile == TYPE_FILE.ACCESS || type.TypeFile == TYPE_FILE.EXCEL)
        {
            return new OleDbDataAdapter(dbCommand as OleDbCommand);
        }
        if (type.TypeFile == TYPE_FILE.SQLITE)
        {
            return new SqliteDataAdapter(dbCommand as SqliteCommand);
        }
        throw new NotSupportedException("No se soporta el tipo de base de datos.");
    }

    #endregion
}
