/*
 * Works out what kind of portfolio an import file holds and which tables to read. It accepts
 * SQLite, Access or Excel files and fills a TypeImportDB with the portfolio type (TipoCartera),
 * the line (Ramo), table names and row counts, returned as RawData in a GenericResponse. Each
 * public entry point first writes the file format's table names into instance fields. It then
 * either hands a connection to ProcesaDbConnection, which dispatches on TypeFile through
 * GetTables, GetColumns and GetCommand, or, in ProcesaOpenXML, reads the workbook itself. Tables
 * are tried in a fixed order (RNV, rrc1, cúmulos, incisos) and the first match decides. Rule
 * failures return Success false with a message, and exceptions are logged and turned into a
 * failure response.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Linq;
using Microsoft.Data.Sqlite;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System.Data.Common;
using Microsoft.Extensions.Logging;
using NorroRo.Config;
using NorroRo.Common;
using NorroRo.Locale;

namespace NorroRo.Input
{
    /// <summary>
    /// Holds per-call state in the table-name fields. Every entry point overwrites those fields
    /// before anything reads them, so the names used are always those of the latest call's format.
    /// </summary>
    public class ProcessFile
    {
        /// <summary>
        /// Receives the exceptions caught by the public entry points, which pass only a fixed
        /// message back to the caller.
        /// </summary>
        private readonly ILogger logger;
        public ProcessFile(ILogger logger)
        {
            this.logger = logger;
        }
        /// <summary>
        /// Checks an SQLite file. The result is whatever ProcesaDbConnection returns for the
        /// connection, or a failure response when anything throws.
        /// </summary>
        public GenericResponse ProcesaSQLITE(string path)
        {
            try
            {
                // These fields are read by ProcesaDbConnection, so they must be set before it
                // runs. SQLite uses lowercase names and "tb_rnv" for the RNV table. Later
                // comparisons ignore case, so only the spelling matters.
                hidro_incisos_regulatoria = "rrc1";
                hidro_datosgenerales_regulatoria = "tb_datosgeneralescartera";
                tb_capas = "tb_capas";
                tb_datosgenerales = "tb_datosgenerales";
                tb_incisos = "tb_incisos";
                tb_cumulos = "tb_cumulos";
                tb_rnv = "tb_rnv";
                TypeImportDB typeDB = new TypeImportDB();
                typeDB.TypeFile = TYPE_FILE.SQLITE;
                // The using block disposes the connection on every exit, including exceptions.
                // ProcesaDbConnection also disposes it on most of its own return paths.
                using (var connection = new SqliteConnection(string.Format("Data Source={0};", path)))
                {
                   return ProcesaDbConnection(connection, typeDB);
                }
            }
            catch (Exception error)
            {
                // The exception detail goes only to the log. The caller just gets Success false
                // and a fixed text.
                logger.LogError(error, "Proceso de revisión de access.");

                return new GenericResponse()
                {
                    Success = false,
                    Mensaje = "Revisar el proceso de access"
                };
            }
        }
        /// <summary>
        /// Same flow as ProcesaSQLITE, but with Access table names and an OLE DB connection, so
        /// ProcesaDbConnection takes its OLE DB branches.
        /// </summary>
        public GenericResponse ProcesaAccess(string path)
        {
            try
            {
                // Access names are mixed case, and RNV lives in TB_RiesgosNoValuables. Matching
                // against the schema list is case-insensitive.
                hidro_incisos_regulatoria = "rrc1";
                hidro_datosgenerales_regulatoria = "TB_DatosGeneralesCartera";
                tb_capas = "TB_Capas";
                tb_datosgenerales = "TB_DatosGenerales";
                tb_incisos = "TB_Incisos";
                tb_cumulos = "TB_Cumulos";
                tb_rnv = "TB_RiesgosNoValuables";
                TypeImportDB typeDB = new TypeImportDB();
                typeDB.TypeFile = TYPE_FILE.ACCESS;
                // The file path goes straight into the data source. Opening happens later, inside
                // ProcesaDbConnection.
                using (var connection = new OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;" + "data source=" + path + ";"))
                {
                   return ProcesaDbConnection(connection, typeDB);
                }
            }
            catch (Exception error)
            {
                logger.LogError(error, "Proceso de revisión de access.");

                return new GenericResponse()
                {
                    Success = false,
                    Mensaje = "Revisar el proceso de access"
                };
            }
        }

        /// <summary>
        /// Checks a workbook through OLE DB. Each worksheet appears as a table, and
        /// ProcesaDbConnection treats it like a database with extra row filters for the EXCEL type.
        /// </summary>
        public GenericResponse ProcesaExcel(string path)
        {
            try
            {
                // OLE DB lists worksheets as tables whose names end in "$", so the expected names
                // carry that suffix to match GetTables output exactly, apart from case.
                hidro_incisos_regulatoria = "rrc1$";
                hidro_datosgenerales_regulatoria = "TB_DatosGeneralesCartera$";
                tb_capas = "TB_Capas$";
                tb_datosgenerales = "TB_DatosGenerales$";
                tb_incisos = "TB_Incisos$";
                tb_cumulos = "TB_Cumulos$";
                tb_rnv = "TB_RiesgosNoValuables$";
                TypeImportDB typeDB = new TypeImportDB();
                typeDB.TypeFile = TYPE_FILE.EXCEL;
                // HDR=YES makes the first row the column names. GetColumns depends on that, and so
                // do the bracketed column references such as [NUM_POLIZA] in the queries.
                using (var connection = new OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;" + "data source=" + path + ";" + "Extended Properties=\"Excel 12.0;HDR=YES\";"))
                {
                   return ProcesaDbConnection(connection, typeDB);
                }
            }
            catch (Exception error)
            {
                logger.LogError(error, "Proceso de revisión de access.");

                return new GenericResponse()
                {
                    Success = false,
                    Mensaje = "Revisar el proceso de access"
                };
            }
        }

        /// <summary>
        /// Reads the workbook package directly, without OLE DB. Sheet names are matched as they
        /// appear, so they take no "$" suffix. This path checks sheets and their header cells but
        /// runs no count queries. The type is EXCEL, the workbook type that ExcelToSqlite.Convert
        /// takes.
        /// </summary>
        public GenericResponse ProcesaOpenXML(string path)
        {
            try
            {
                // Same names as for Access, with no "$", because sheet names are read straight
                // from the workbook.
                hidro_incisos_regulatoria = "rrc1";
                hidro_datosgenerales_regulatoria = "TB_DatosGeneralesCartera";
                tb_capas = "TB_Capas";
                tb_datosgenerales = "TB_DatosGenerales";
                tb_incisos = "TB_Incisos";
                tb_cumulos = "TB_Cumulos";
                tb_rnv = "TB_RiesgosNoValuables";
                TypeImportDB typeDB = new TypeImportDB();
                typeDB.TypeFile = TYPE_FILE.EXCEL;
                // The second argument false opens the package read-only, so the check never
                // changes the file.
                using (SpreadsheetDocument document = SpreadsheetDocument.Open(path, false))
                {
                    // Collects the workbook's sheets in their stored order. Every later branch
                    // looks sheets up in this list by name.
                    List<Sheet> lstSheet = new List<Sheet>();
                    var workbookPart = document.WorkbookPart;
                    foreach(var _sheet in workbookPart.Workbook.GetFirstChild<Sheets>())
                    {
                        var sheet = (Sheet)_sheet;
                        lstSheet.Add(sheet);
                    }
                    // Sheet names are compared after ToLower on both sides. The branch order
                    // matches ProcesaDbConnection, so a workbook with several known sheets is
                    // classed by the first one found.
                    if (lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(tb_rnv.ToLower())) != null)
                    {
                        List<string> repeat_Fields=null;

                        typeDB.TipoCartera = TIPO_CARTERA.RNV;
                        typeDB.TB_Incisos = tb_rnv;
                        typeDB.Ramo = RAMO.NA;
                        int total = 0;
                        var sheet = lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(tb_rnv.ToLower()));
                        // GetColumnsOpenXML gives the sheet's header cells. Grouping by header
                        // text and keeping groups of more than one gives the repeated names. For
                        // example, headers POLIZA, RAMO, POLIZA give ["POLIZA"].
                        repeat_Fields = OpenXMLTools.GetColumnsOpenXML((WorksheetPart)workbookPart.GetPartById(sheet.Id), workbookPart).GroupBy(info => info.Value).Where(g => (g.Count()>1)).Select(g=>g.Key).ToList();
                        // Any repeated header stops the check, and the message lists the repeats
                        // and names the table.
                        if(repeat_Fields.Count>0)
                        {
                            return new GenericResponse()
                            {
                                Success = false,
                                Mensaje =string.Format("Existen campos duplicados ({0}) en la tabla {1}.",string.Join(",",repeat_Fields),typeDB.TB_Incisos)
                            };
                        }
                        typeDB.TotalIncisos = total;
                        return new GenericResponse()
                        {
                            Success = true,
                            RawData = typeDB
                        };
                    }
                    else if (lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(hidro_incisos_regulatoria.ToLower())) != null)
                    {
                        List<string> repeat_Fields=null;

                        typeDB.TipoCartera = TIPO_CARTERA.REGULATORIA;
                        typeDB.TB_Incisos = hidro_incisos_regulatoria;
                        typeDB.Ramo = RAMO.HIDRO;
                        int total = 0;
                        var sheet = lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(hidro_incisos_regulatoria.ToLower()));
                        repeat_Fields = OpenXMLTools.GetColumnsOpenXML((WorksheetPart)workbookPart.GetPartById(sheet.Id), workbookPart).GroupBy(info => info.Value).Where(g => (g.Count()>1)).Select(g=>g.Key).ToList();
                        if(repeat_Fields.Count>0)
                        {
                            return new GenericResponse()
                            {
                                Success = false,
                                Mensaje =string.Format("Existen campos duplicados ({0}) en la tabla {1}.",string.Join(",",repeat_Fields),typeDB.TB_Incisos)
                            };
                        }
                        typeDB.TotalIncisos = total;
                        // The general-data sheet is optional here. When it is present, the capas
                        // sheet is read too and Capas becomes true. When it is absent, Capas is
                        // false and the check still succeeds.
                        if (lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(hidro_datosgenerales_regulatoria.ToLower())) != null)
                        {
                            typeDB.TB_DatosGenerales = hidro_datosgenerales_regulatoria;
                            sheet = lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(hidro_datosgenerales_regulatoria.ToLower()));
                            repeat_Fields = OpenXMLTools.GetColumnsOpenXML((WorksheetPart)workbookPart.GetPartById(sheet.Id), workbookPart).GroupBy(info => info.Value).Where(g => (g.Count()>1)).Select(g=>g.Key).ToList();
                            if(repeat_Fields.Count>0)
                            {
                               return new GenericResponse()
                               {
                                   Success = false,
                                   Mensaje =string.Format("Existen campos duplicados ({0}) en la tabla {1}.",string.Join(",",repeat_Fields),typeDB.TB_DatosGenerales)
                               };
                            }
                            typeDB.TB_Capas = tb_capas;
                            typeDB.Capas = true;
                            typeDB.TotalDatosGenerales = total;
                            // The capas sheet is found by name in the same list and checked for
                            // repeated headers like the others.
                            sheet = lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(tb_capas.ToLower()));
                            repeat_Fields = OpenXMLTools.GetColumnsOpenXML((WorksheetPart)workbookPart.GetPartById(sheet.Id), workbookPart).GroupBy(info => info.Value).Where(g => (g.Count()>1)).Select(g=>g.Key).ToList();
                            if(repeat_Fields.Count>0)
                            {
                               return new GenericResponse()
                               {
                                   Success = false,
                                   Mensaje =string.Format("Existen campos duplicados ({0}) en la tabla {1}.",string.Join(",",repeat_Fields),typeDB.TB_Capas)
                               };
                            }
                            typeDB.TotalCapas = total;
                        }
                        else
                        {
                            typeDB.Capas = false;
                        }
                        return new GenericResponse()
                        {
                            Success = true,
                            RawData = typeDB
                        };
                    }
                    else if (lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(tb_cumulos.ToLower())) != null)
                    {
                        typeDB.TipoCartera = TIPO_CARTERA.CUMULOS;
                        typeDB.TB_Incisos = tb_cumulos;
                        Sheet sheet=null;
                        List<string> repeat_Fields = null;
                        List<ColumnInfo_OPENXML> lstColumns=null;
                        int total = 0;
                        // For cúmulos the general-data sheet is required. Without it the method
                        // returns a failure naming the missing table.
                        if (lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(tb_datosgenerales.ToLower())) != null)
                        {
                            typeDB.TB_Capas = tb_capas;
                            typeDB.TB_DatosGenerales = tb_datosgenerales;
                            typeDB.Capas = true;
                            sheet = lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(tb_datosgenerales.ToLower()));
                            lstColumns = OpenXMLTools.GetColumnsOpenXML((WorksheetPart)workbookPart.GetPartById(sheet.Id), workbookPart);
                            repeat_Fields = lstColumns.GroupBy(info => info.Value).Where(g => (g.Count()>1)).Select(g=>g.Key).ToList();
                            if(repeat_Fields.Count>0)
                            {
                               return new GenericResponse()
                               {
                                   Success = false,
                                   Mensaje =string.Format("Existen campos duplicados ({0}) en la tabla {1}.",string.Join(",",repeat_Fields),typeDB.TB_DatosGenerales)
                               };
                            }
                            typeDB.TB_Capas = tb_capas;
                            typeDB.TB_DatosGenerales = tb_datosgenerales;
                            typeDB.Capas = true;
                            typeDB.TotalDatosGenerales = total;
                            sheet = lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(tb_capas.ToLower()));
                            lstColumns = OpenXMLTools.GetColumnsOpenXML((WorksheetPart)workbookPart.GetPartById(sheet.Id), workbookPart);
                            repeat_Fields = lstColumns.GroupBy(info => info.Value).Where(g => (g.Count()>1)).Select(g=>g.Key).ToList();
                            if(repeat_Fields.Count>0)
                            {
                               return new GenericResponse()
                               {
                                   Success = false,
                                   Mensaje =string.Format("Existen campos duplicados ({0}) en la tabla {1}.",string.Join(",",repeat_Fields),typeDB.TB_Capas)
                               };
                            }
                            typeDB.TotalCapas = total;
                        }
                        else
                        {
                            typeDB.Capas = false;
                            return new GenericResponse()
                            {
                                Success = false,
                                Mensaje = "No existe la tabla " + tb_datosgenerales + ". El archivo es de cúmulos."
                            };
                        }
                        // The cúmulos sheet itself is checked last, after general data and capas.
                        // Its columns stay in lstColumns because the RAMO test below needs them.
                        sheet = lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(tb_cumulos.ToLower()));
                        lstColumns = OpenXMLTools.GetColumnsOpenXML((WorksheetPart)workbookPart.GetPartById(sheet.Id), workbookPart);
                        repeat_Fields = lstColumns.GroupBy(info => info.Value).Where(g => (g.Count()>1)).Select(g=>g.Key).ToList();
                        if(repeat_Fields.Count>0)
                        {
                            return new GenericResponse()
                            {
                                Success = false,
                                Mensaje =string.Format("Existen campos duplicados ({0}) en la tabla {1}.",string.Join(",",repeat_Fields),typeDB.TB_Incisos)
                            };
                        }
                        // As in the database path, the cúmulos sheet must have a RAMO column. The
                        // header test here uses substring matching, so any header that contains
                        // "RAMO" passes. A failure returns just "RAMO" as the message, naming the
                        // missing column.
                        if (lstColumns.FirstOrDefault(i => i.Value.Contains("RAMO")) == null)
                        {
                            return new GenericResponse()
                            {
                                Success = false,
                                Mensaje = "RAMO"
                            };
                        }
                        return new GenericResponse()
                        {
                            Success = true,
                            RawData = typeDB
                        };
                    }
                    else if (lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(tb_incisos.ToLower())) != null)
                    {
                        int total = 0;
                        var sheet = lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(tb_incisos.ToLower()));
                        // The header list is kept because the CLASE_SISMO, TIPO_CONSTRUCCION and
                        // RAMO tests below all read it.
                        List<ColumnInfo_OPENXML> lstColumns = OpenXMLTools.GetColumnsOpenXML((WorksheetPart)workbookPart.GetPartById(sheet.Id), workbookPart);
                        List<string> repeat_Fields = lstColumns.GroupBy(info => info.Value).Where(g => (g.Count()>1)).Select(g=>g.Key).ToList();;
                        if(repeat_Fields.Count>0)
                        {
                            return new GenericResponse()
                            {
                                Success = false,
                                Mensaje =string.Format("Existen campos duplicados ({0}) en la tabla {1}.",string.Join(",",repeat_Fields),tb_incisos)
                            };
                        }
                        // A CLASE_SISMO column without TIPO_CONSTRUCCION marks an earthquake-only
                        // portfolio. Any TIPO_CONSTRUCCION column marks an updated (ACTUALIZADA)
                        // portfolio, which must also have RAMO. A sheet with neither column is
                        // rejected.
                        if (lstColumns.FirstOrDefault(i => i.Value.Contains("CLASE_SISMO")) != null&&lstColumns.FirstOrDefault(i => i.Value.Contains("TIPO_CONSTRUCCION"))==null)
                        {
                            typeDB.Ramo = RAMO.SISMO;
                            typeDB.TipoCartera = TIPO_CARTERA.REGULATORIA;
                        }
                        else if (lstColumns.FirstOrDefault(i => i.Value.Contains("TIPO_CONSTRUCCION")) != null)
                        {
                            // An ACTUALIZADA sheet without a header containing RAMO fails with
                            // "RAMO" as the whole message.
                            if (lstColumns.FirstOrDefault(i => i.Value.Contains("RAMO")) == null)
                            {
                                return new GenericResponse()
                                {
                                    Success = false,
                                    Mensaje = "RAMO"
                                };
                            }
                            // No RAMO value counts are taken on this path, so Ramo is not set for
                            // ACTUALIZADA here.
                            typeDB.TipoCartera = TIPO_CARTERA.ACTUALIZADA;
                        }
                        else
                        {
                            return new GenericResponse()
                            {
                                Success = false,
                                Mensaje = "No existe el campo CLASE_SISMO o TIPO_CONSTRUCCION"
                            };
                        }
                        // The table name is set only after the column rules pass, so failure
                        // responses never carry it.
                        typeDB.TB_Incisos = tb_incisos;
                        typeDB.TotalIncisos = total;
                        // General data is optional for incisos. Its absence only sets Capas to
                        // false.
                        if (lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(tb_datosgenerales.ToLower())) != null)
                        {
                            typeDB.TB_DatosGenerales = tb_datosgenerales;
                            sheet = lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(tb_datosgenerales.ToLower()));
                            lstColumns = OpenXMLTools.GetColumnsOpenXML((WorksheetPart)workbookPart.GetPartById(sheet.Id), workbookPart);
                            repeat_Fields = lstColumns.GroupBy(info => info.Value).Where(g => (g.Count()>1)).Select(g=>g.Key).ToList();
                            if(repeat_Fields.Count>0)
                            {
                               return new GenericResponse()
                               {
                                   Success = false,
                                   Mensaje =string.Format("Existen campos duplicados ({0}) en la tabla {1}.",string.Join(",",repeat_Fields),typeDB.TB_DatosGenerales)
                               };
                            }
                            typeDB.TB_Capas = tb_capas;
                            typeDB.Capas = true;
                            typeDB.TotalDatosGenerales = total;
                            sheet = lstSheet.FirstOrDefault(i => i.Name.Value.ToLower().Equals(tb_capas.ToLower()));
                            lstColumns = OpenXMLTools.GetColumnsOpenXML((WorksheetPart)workbookPart.GetPartById(sheet.Id), workbookPart);
                            repeat_Fields = lstColumns.GroupBy(info => info.Value).Where(g => (g.Count()>1)).Select(g=>g.Key).ToList();
                            if(repeat_Fields.Count>0)
                            {
                               return new GenericResponse()
                               {
                                   Success = false,
                                   Mensaje =string.Format("Existen campos duplicados ({0}) en la tabla {1}.",string.Join(",",repeat_Fields),typeDB.TB_Capas)
                               };
                            }
                            typeDB.TotalCapas = total;
                        }
                        else
                        {
                            typeDB.Capas = false;
                        }
                        return new GenericResponse()
                        {
                            Success = true,
                            RawData = typeDB
                        };
                    }
                    // Reached when none of the four known sheet names is present.
                    return new GenericResponse()
                    {
                        Success = false,
                        Mensaje = "No existen tablas válidas para realizar la importación."
                    };
                }
            }
            catch (Exception error)
            {
                // The exception is logged, and the caller gets a fixed message that names the
                // OpenXML process.
                logger.LogError(error, "Proceso de revisión de access.");

                return new GenericResponse()
                {
                    Success = false,
                    Mensaje = "Revisar el proceso de OpenXML"
                };
            }
        }

        /// <summary>
        /// Table names for the current file format, set by the entry point that is running. They
        /// stay empty strings until then.
        /// </summary>
        string hidro_incisos_regulatoria = "";
        string hidro_datosgenerales_regulatoria = "";
        string tb_capas = "";
        string tb_datosgenerales = "";
        string tb_incisos = "";
        string tb_cumulos = "";
        string tb_rnv = "";

        /// <summary>
        /// Lists the file's table names. SQLite is delegated to SqliteTools.GetSchema. For OLE DB,
        /// the fourth restriction (TABLE_TYPE) is "TABLE", which leaves out views and system
        /// tables, and Excel worksheets come back with their "$" suffix.
        /// </summary>
        List<string> GetTables(DbConnection connection,TypeImportDB typeDB)
        {
            if (typeDB.TypeFile==TYPE_FILE.SQLITE)
            {
                return SqliteTools.GetSchema(connection as SqliteConnection);
            }
            else if(typeDB.TypeFile==TYPE_FILE.ACCESS||typeDB.TypeFile==TYPE_FILE.EXCEL)
            {
                   DataTable dTable = (connection as OleDbConnection).GetOleDbSchemaTable(OleDbSchemaGuid.Tables, new object[] { null, null, null, "TABLE" });
                   List<string> tables = new List<string>();
                   foreach(DataRow row in dTable.Rows)
                   {
                       string name = row["Table_Name"].ToString();
                       tables.Add(name);
                   }
                   return tables;
            }
            else
            {
                // Any other TypeFile throws. The entry point's catch turns this into a failure
                // response.
                throw new NotSupportedException();
            }
        }
        /// <summary>
        /// Gives the column names of one table. For OLE DB the restriction array fixes only the
        /// table name, leaving catalog and schema open.
        /// </summary>
        List<string> GetColumns(DbConnection connection,string tableName,TypeImportDB typeDB)
        {
            if (typeDB.TypeFile==TYPE_FILE.SQLITE)
            {
                return SqliteTools.GetColumns(connection as SqliteConnection,tableName);
            }
            else if(typeDB.TypeFile==TYPE_FILE.ACCESS||typeDB.TypeFile==TYPE_FILE.EXCEL)
            {
                DataTable dTable = (connection as OleDbConnection).GetOleDbSchemaTable(OleDbSchemaGuid.Columns, new object[] { null, null, tableName});
                // The COLUMN_NAME ordinal is looked up once, and each schema row is then read by
                // index.
                int fieldIndex = dTable.Columns["COLUMN_NAME"].Ordinal;

                // Names come back exactly as stored, so the callers' List.Contains tests are
                // case-sensitive. For example, "ramo" does not satisfy Contains("RAMO").
                return dTable.Rows.Cast<DataRow>().Select(r => r.ItemArray[fieldIndex].ToString()).ToList();
            }
            else
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Builds a provider-specific command on the open connection, so the same query text runs
        /// on SQLite or OLE DB.
        /// </summary>
        DbCommand GetCommand(string query,DbConnection connection,TypeImportDB typeDB)
        {
            if (typeDB.TypeFile==TYPE_FILE.SQLITE)
            {
                return new SqliteCommand(query, connection as SqliteConnection);
            }
            else if(typeDB.TypeFile==TYPE_FILE.ACCESS||typeDB.TypeFile==TYPE_FILE.EXCEL)
            {
                return new OleDbCommand(query, connection as OleDbConnection);
            }
            else
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Opens the connection and classifies the file by the first known table it finds. It fills
        /// the given typeDB with names, counts and Ramo and returns it as RawData on success.
        /// Table-name fields must already be set.
        /// </summary>
        GenericResponse ProcesaDbConnection(DbConnection connection,TypeImportDB typeDB)
        {
                String query = "";
                // The connection must be open before any schema or count call. The caller creates
                // it unopened.
                connection.Open();
                var tables = GetTables(connection,typeDB);
                // Table names are compared after ToLower on both sides, so the file's casing does
                // not matter.
                if (tables.FirstOrDefault(i => (i.ToLower().Equals(tb_rnv.ToLower()))) != null)
                {
                    typeDB.TipoCartera = TIPO_CARTERA.RNV;
                    typeDB.TB_Incisos = tb_rnv;
                    typeDB.Ramo = RAMO.NA;
                    // For Excel, only rows whose NUM_POLIZA is not an empty string are counted. A
                    // NULL compared with <> is not true in SQL, so null cells are left out too.
                    // Other formats count every row. Brackets quote the "$" sheet name.
                    query=string.Format((typeDB.TypeFile==TYPE_FILE.EXCEL?@"SELECT Count(*) as Total FROM [{0}] WHERE [NUM_POLIZA]<>''":@"SELECT Count(*) as Total FROM {0}"), tb_rnv);
                    using(var reader=GetCommand(query,connection,typeDB).ExecuteReader())
                    {
                        // With no row read, TotalIncisos keeps its earlier value.
                        if (reader.Read())
                        {
                            typeDB.TotalIncisos = reader.GetInt32(0);
                        }
                    }
                    connection.Dispose();
                    return new GenericResponse()
                    {
                        Success = true,
                        RawData = typeDB
                    };
                }
                else if (tables.FirstOrDefault(i => (i.ToLower().Equals(hidro_incisos_regulatoria.ToLower()))) != null)
                {
                    typeDB.TipoCartera = TIPO_CARTERA.REGULATORIA;
                    typeDB.TB_Incisos = hidro_incisos_regulatoria;
                    typeDB.Ramo = RAMO.HIDRO;
                    // Both formats count only rows whose NUM_POLIZA is neither null nor empty.
                    // Only the table-name quoting differs.
                    query=string.Format((typeDB.TypeFile==TYPE_FILE.EXCEL?@"SELECT Count(*) as Total FROM [{0}]  WHERE [NUM_POLIZA] Is Not Null AND [NUM_POLIZA]<>''":@"SELECT Count(*) as Total FROM {0}  WHERE NUM_POLIZA Is Not Null AND NUM_POLIZA<>''"), hidro_incisos_regulatoria);
                    using(var reader=GetCommand(query,connection,typeDB).ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            typeDB.TotalIncisos = reader.GetInt32(0);
                        }
                    }
                    // When the general-data table for this portfolio exists, Capas is set and both
                    // it and the capas table are counted. Otherwise Capas is false and the result
                    // still succeeds.
                    if (tables.FirstOrDefault(i => (i.ToLower().Equals(hidro_datosgenerales_regulatoria.ToLower()))) != null)
                    { 
                            typeDB.TB_Capas=tb_capas;
                            typeDB.TB_DatosGenerales=hidro_datosgenerales_regulatoria;
                            typeDB.Capas=true;
                            query=string.Format((typeDB.TypeFile==TYPE_FILE.EXCEL?@"SELECT Count(*) as Total FROM [{0}]":@"SELECT Count(*) as Total FROM {0}"), hidro_datosgenerales_regulatoria);
                            using(var reader=GetCommand(query,connection,typeDB).ExecuteReader())
                            {
                                if (reader.Read())
                                {
                                    typeDB.TotalDatosGenerales = reader.GetInt32(0);
                                }
                            }
                            query=string.Format((typeDB.TypeFile==TYPE_FILE.EXCEL?@"SELECT Count(*) as Total FROM [{0}]":@"SELECT Count(*) as Total FROM {0}"), tb_capas);
                            using(var reader=GetCommand(query,connection,typeDB).ExecuteReader())
                            {
                                if (reader.Read())
                                {
                                    typeDB.TotalCapas = reader.GetInt32(0);
                                }
                            }
                    }
                    else
                    {
                        typeDB.Capas=false;
                    }
                    connection.Dispose();
                    return new GenericResponse()
                    {
                        Success = true,
                        RawData = typeDB
                    };
                }
                else if (tables.FirstOrDefault(i => (i.ToLower().Equals(tb_cumulos.ToLower()))) != null)
                {
                    // Cúmulos files are accepted only when the CUMULOS setting is on. Otherwise a
                    // localized failure is returned before any count.
                    if(!ConfigManager.GetConfig().CUMULOS)                        
                    {
                        return new GenericResponse()
                        {
                            Success = false,
                            Mensaje = CultureHelper.GetValue("Tipo de cartera no soportada.")
                        };
                    }
                    typeDB.TipoCartera = TIPO_CARTERA.CUMULOS;
                    typeDB.TB_Incisos = tb_cumulos;
                    // For cúmulos the general-data table is required, and its absence is a
                    // failure.
                    if (tables.FirstOrDefault(i => (i.ToLower().Equals(tb_datosgenerales.ToLower()))) != null)
                    {
                        typeDB.TB_Capas=tb_capas;
                        typeDB.TB_DatosGenerales=tb_datosgenerales;
                        typeDB.Capas=true;
                        // The Excel filter for cúmulos general data uses the NumeroPoliza column,
                        // not NUM_POLIZA.
                        query=string.Format((typeDB.TypeFile==TYPE_FILE.EXCEL?@"SELECT Count(*) as Total FROM [{0}] WHERE [NumeroPoliza]<>''":@"SELECT Count(*) as Total FROM {0}"), tb_datosgenerales);
                        using(var reader=GetCommand(query,connection,typeDB).ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                typeDB.TotalDatosGenerales = reader.GetInt32(0);
                            }
                        }
                        query=string.Format((typeDB.TypeFile==TYPE_FILE.EXCEL?@"SELECT Count(*) as Total FROM [{0}]":@"SELECT Count(*) as Total FROM {0}"), tb_capas);
                        using(var reader=GetCommand(query,connection,typeDB).ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                typeDB.TotalCapas = reader.GetInt32(0);
                            }
                        }
                    }
                    else
                    {
                        typeDB.Capas=false;
                        return new GenericResponse()
                        {
                            Success = false,
                            Mensaje = "No existe la tabla " + tb_datosgenerales + ". El archivo es de cúmulos."
                        };
                    }
                    // RAMO must be an exact, case-sensitive column name here. The OpenXML path
                    // accepts any header that contains RAMO.
                    var lstColumns = GetColumns(connection,tb_cumulos,typeDB);
                    if(!lstColumns.Contains("RAMO"))
                    {
                        connection.Dispose();
                        return new GenericResponse()
                        {
                            Success = false,
                            Mensaje = "RAMO"
                        };
                    }

                    int hidroTotal=0;
                    int sismoTotal = 0; 
                    // Maps each RAMO value to its record count. Keys are compared
                    // case-sensitively, so a value "hidro" would not count toward HIDRO.
                    Dictionary<string,int> dctRamo=new Dictionary<string, int>();
                    // Gives one row per distinct RAMO value with its record count. Only the values
                    // HIDRO and SISMO affect the result, and any other value is ignored, as is the
                    // null group that blank rows give.
                    query=string.Format((typeDB.TypeFile==TYPE_FILE.EXCEL?@"SELECT RAMO,Count(*) as Total FROM [{0}] Group By RAMO":@"SELECT RAMO,Count(*) as Total FROM {0} Group By RAMO"), tb_cumulos);
                    using(var reader=GetCommand(query,connection,typeDB).ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            // GROUP BY gives each value once, so Add meets no duplicate key. Null
                            // groups are skipped.
                            if (!reader.IsDBNull(0))
                                dctRamo.Add(reader.GetString(0),reader.GetInt32(1));
                        }
                    }
                    // A value that has no group gets a count of 0 instead of failing the lookup.
                    hidroTotal = dctRamo.ContainsKey("HIDRO") ? dctRamo["HIDRO"] : 0;
                    sismoTotal = dctRamo.ContainsKey("SISMO") ? dctRamo["SISMO"] : 0;
                    // The line of business comes from which values have records. For example,
                    // HIDRO 120 and SISMO 35 give AMBOS. HIDRO 120 and SISMO 0 give HIDRO.
                    // Neither value gives NULL.
                    if(hidroTotal>0&&sismoTotal>0)
                    {
                        typeDB.Ramo=RAMO.AMBOS;
                    }
                    else if(hidroTotal>0)
                    {
                        typeDB.Ramo=RAMO.HIDRO;
                    }
                    else if(sismoTotal>0)
                    {
                        typeDB.Ramo=RAMO.SISMO;
                    }
                    else
                    {
                        typeDB.Ramo=RAMO.NA;
                    }
                    connection.Dispose();
                    return new GenericResponse()
                    {
                        Success = true,
                        RawData = typeDB
                    };
                }
                else if (tables.FirstOrDefault(i => (i.ToLower().Equals(tb_incisos.ToLower()))) != null)
                {
                    // The column names, not the row values, decide the portfolio type for incisos.
                    var lstColumns = GetColumns(connection,tb_incisos,typeDB);
                    // Earthquake-only tables have CLASE_SISMO and no TIPO_CONSTRUCCION. Any
                    // TIPO_CONSTRUCCION column makes it an updated (ACTUALIZADA) portfolio, even when
                    // CLASE_SISMO is there as well.
                    if (lstColumns.Contains("CLASE_SISMO") && !lstColumns.Contains("TIPO_CONSTRUCCION"))
                    {
                        typeDB.Ramo = RAMO.SISMO;
                        typeDB.TipoCartera = TIPO_CARTERA.REGULATORIA;
                    }
                    else if (lstColumns.Contains("TIPO_CONSTRUCCION"))
                    {

                        // An ACTUALIZADA table must also have a RAMO column, matched exactly.
                        // Otherwise the connection is closed and "RAMO" is returned.
                        if (!lstColumns.Contains("RAMO"))
                        {
                            connection.Dispose();
                            return new GenericResponse()
                            {
                                Success = false,
                                Mensaje = "RAMO"
                            };
                        }
                        // The type is set to ACTUALIZADA before the configuration check. Either way, a
                        // disabled ACTUALIZADA type returns a failure without the RAMO counts.
                        typeDB.TipoCartera = TIPO_CARTERA.ACTUALIZADA;
                        // When the ACTUALIZADAS setting is off, a localized failure is returned
                        // after the type is set.
                        if (!ConfigManager.GetConfig().ACTUALIZADAS)
                        {
                            return new GenericResponse()
                            {
                                Success = false,
                                Mensaje = CultureHelper.GetValue("Tipo de cartera no soportada.")
                            };
                        }
                        int hidroTotal=0;
                        int sismoTotal = 0; 
                        Dictionary<string,int> dctRamo=new Dictionary<string, int>();
                        // Unlike the cúmulos grouping, rows without a NUM_POLIZA are left out
                        // before grouping, so blank rows do not add to the HIDRO or SISMO counts.
                        query=string.Format((typeDB.TypeFile==TYPE_FILE.EXCEL?@"SELECT RAMO,Count(*) as Total FROM [{0}]  WHERE [NUM_POLIZA] Is Not Null AND [NUM_POLIZA]<>'' Group By RAMO":@"SELECT RAMO,Count(*) as Total FROM {0}  WHERE NUM_POLIZA Is Not Null AND NUM_POLIZA<>'' Group By RAMO"), tb_incisos);
                        using(var reader=GetCommand(query,connection,typeDB).ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                if (!reader.IsDBNull(0))
                                    dctRamo.Add(reader.GetString(0),reader.GetInt32(1));
                            }
                        }
                        hidroTotal = dctRamo.ContainsKey("HIDRO") ? dctRamo["HIDRO"] : 0;
                        sismoTotal = dctRamo.ContainsKey("SISMO") ? dctRamo["SISMO"] : 0;
                        // This uses the same rule as for cúmulos. Both lines present gives
                        // AMBOS, one line gives that line, and neither gives NA.
                        if(hidroTotal>0&&sismoTotal>0)
                        {
                            typeDB.Ramo=RAMO.AMBOS;
                        }
                        else if(hidroTotal>0)
                        {
                            typeDB.Ramo=RAMO.HIDRO;
                        }
                        else if(sismoTotal>0)
                        {
                            typeDB.Ramo=RAMO.SISMO;
                        }
                        else
                        {
                            typeDB.Ramo=RAMO.NA;
                        }

                    }
                    else
                    {
                        // A table with neither CLASE_SISMO nor TIPO_CONSTRUCCION is rejected after
                        // the connection is closed.
                        connection.Dispose();
                        return new GenericResponse()
                        {
                            Success = false,
                            Mensaje = "No existe el campo CLASE_SISMO o TIPO_CONSTRUCCION"
                        };
                    }
                    // Runs for both SISMO and ACTUALIZADA incisos. The count uses no NUM_POLIZA
                    // filter, so it can be higher than the RAMO sums. For example, 10 rows with 2
                    // blank policies give TotalIncisos 10 and RAMO counts summing to at most 8.
                    typeDB.TB_Incisos = tb_incisos;
                    query=string.Format((typeDB.TypeFile==TYPE_FILE.EXCEL?@"SELECT Count(*) as Total FROM [{0}]":@"SELECT Count(*) as Total FROM {0}"), tb_incisos);
                    using(var reader=GetCommand(query,connection,typeDB).ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            typeDB.TotalIncisos = reader.GetInt32(0);
                        }
                    }
                    // General data is optional for incisos. When present, both it and the capas
                    // table are counted with no row filter.
                    if (tables.FirstOrDefault(i => (i.ToLower().Equals(tb_datosgenerales.ToLower()))) != null)
                    {
                            typeDB.TB_Capas=tb_capas;
                            typeDB.TB_DatosGenerales=tb_datosgenerales;
                            typeDB.Capas=true;
                            query=string.Format((typeDB.TypeFile==TYPE_FILE.EXCEL?@"SELECT Count(*) as Total FROM [{0}]":@"SELECT Count(*) as Total FROM {0}"), tb_datosgenerales);
                            using(var reader=GetCommand(query,connection,typeDB).ExecuteReader())
                            {
                                if (reader.Read())
                                {
                                    typeDB.TotalDatosGenerales = reader.GetInt32(0);
                                }
                            }
                            query=string.Format((typeDB.TypeFile==TYPE_FILE.EXCEL?@"SELECT Count(*) as Total FROM [{0}]":@"SELECT Count(*) as Total FROM {0}"), tb_capas);
                            using(var reader=GetCommand(query,connection,typeDB).ExecuteReader())
                            {
                                if (reader.Read())
                                {
                                    typeDB.TotalCapas = reader.GetInt32(0);
                                }
                            }
                    }
                    else
                    {
                        typeDB.Capas=false;
                    }
                    connection.Dispose();
                    return new GenericResponse()
                    {
                        Success = true,
                        RawData = typeDB
                    };
                }
                // No known table name was found, so the connection is closed and a localized
                // message looked up by key is returned.
                connection.Dispose();
                return new GenericResponse()
                {
                    Success = false,
                    Mensaje = CultureHelper.GetValue("ERROR_NO_TABLES_FOUND")
                };
        }

        public void ProcesaInforamcion()
        {
        }
    }
}
