/*
 * Converts an OpenXML spreadsheet into a SQLite database file whose tables are named by a
 * TypeImportDB and filled from the worksheets with the same names. Convert opens the workbook
 * read-only and collects its sheets. BuildDatabase then creates one all-Text table per matching
 * sheet from its header row and stores the connection string in a field that InsertDatabase
 * reuses, so the two must run in that order. InsertDatabase streams each sheet through InsertPage,
 * which turns cells into strings and writes rows in batched transactions held in a shared field.
 * Any failure is logged and surfaces as a null result from Convert.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace NorroRo.Input.Convert
{
    public class ExcelToSqlite
    {
        private readonly ILogger _logger;
        /// <summary>
        /// Connection string for the output file. BuildDatabase sets it and InsertDatabase reads
        /// it; it stays null until BuildDatabase has run.
        /// </summary>
        private string Connection;
        /// <summary>
        /// Transaction currently open for InsertPage. BeginTransaction replaces it and InsertRow
        /// attaches every insert to it, so inserts may only run between BeginTransaction and
        /// CommitTransaction.
        /// </summary>
        private SqliteTransaction transaction;

        private List<string> C_Incisos = new List<string>();
        private List<string> C_DG = new List<string>();
        private List<string> C_Capas = new List<string>();

        /// <summary>
        /// Number format ids treated as dates or times. InsertPage only checks whether an id is
        /// present; the format strings themselves are never applied, since matching cells are
        /// always written with the fixed pattern yyyy-MM-dd HH:mm:ss.
        /// </summary>
        private readonly Dictionary<uint, string> DateFormatDictionary = new Dictionary<uint, string>()
        {
          { 14, "dd/MM/yyyy" },
          { 15, "d-MMM-yy" },
          { 16, "d-MMM" },
          { 17, "MMM-yy" },
          { 18, "h:mm AM/PM" },
          { 19, "h:mm:ss AM/PM" },
          { 20, "h:mm" },
          { 21, "h:mm:ss" },
          { 22, "M/d/yy h:mm" },
          { 30, "M/d/yy" },
          { 34, "yyyy-MM-dd" },
          { 45, "mm:ss" },
          { 46, "[h]:mm:ss" },
          { 47, "mmss.0" },
          { 51, "MM-dd" },
          { 52, "yyyy-MM-dd" },
          { 53, "yyyy-MM-dd" },
          { 55, "yyyy-MM-dd" },
          { 56, "yyyy-MM-dd" },
          { 58, "MM-dd" },
          { 165, "M/d/yy" },
          { 166, "dd MMMM yyyy" },
          { 167, "dd/MM/yyyy" },
          { 168, "dd/MM/yy" },
          { 169, "d.M.yy" },
          { 170, "yyyy-MM-dd" },
          { 171, "dd MMMM yyyy" },
          { 172, "d MMMM yyyy" },
          { 173, "M/d" },
          { 174, "M/d/yy" },
          { 175,  "MM/dd/yy" },
          { 176, "d-MMM" },
          { 177, "d-MMM-yy" },
          { 178, "dd-MMM-yy" },
          { 179, "MMM-yy" },
          { 180, "MMMM-yy" },
          { 181, "MMMM d, yyyy" },
          { 182, "M/d/yy hh:mm t" },
          { 183, "M/d/y HH:mm" },
          { 184, "MMM" },
          { 185, "MMM-dd" },
          { 186, "M/d/yyyy" },
          { 187, "d-MMM-yyyy" },
        };

        public ExcelToSqlite(ILogger logger)
        {
            _logger = logger;
        }

        /// <summary>
        /// Returns the path of the SQLite file written, or null when the type is not EXCEL, a step
        /// reports failure, or anything throws. Tables are created for all matching sheets before
        /// any row is inserted.
        /// </summary>
        public string Convert(string pathFile, TypeImportDB typeDB, string outPath = "")
        {
            try
            {
                // Only EXCEL (a workbook, as ProcesaOpenXML reports it) is accepted. The exception is
                // caught below, so the caller sees null.
                if (typeDB.TypeFile != TYPE_FILE.EXCEL) throw new ArgumentException(string.Format("El tipo de archivo {0} no es soportado por esta clase", typeDB.TypeFile), typeDB.TypeFile.ToString());

                // With no outPath a new temporary file is used; SQLite treats the empty file it
                // creates as a new database.
                var outFile = string.IsNullOrEmpty(outPath) ? Path.GetTempFileName() : outPath;

                using (SpreadsheetDocument document = SpreadsheetDocument.Open(pathFile, false))
                {
                    List<Sheet> esquemaTablas = new List<Sheet>();

                    var workbookPart = document.WorkbookPart;


                    // Sheets are kept in workbook order, but they are only matched by name later,
                    // so this order does not decide which table is filled first.
                    foreach (OpenXmlElement e in workbookPart.Workbook.GetFirstChild<Sheets>())
                    {
                        var x = (Sheet)e;
                        esquemaTablas.Add(x);
                    }

                    // Creates the tables and sets Connection, which InsertDatabase needs, so this
                    // step must come first.
                    var createDatabase = BuildDatabase(esquemaTablas, outFile, typeDB, workbookPart);

                    if (!createDatabase)
                        return null;

                    var insertData = InsertDatabase(esquemaTablas, outFile, typeDB, workbookPart);
                    if (!insertData)
                        return null;
                }

                return outFile;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(Convert));
                return null;
            }
        }

        /// <summary>
        /// Fills the tables BuildDatabase created over one connection, in the order incisos, datos
        /// generales, capas. A sheet whose name is absent from the workbook is skipped without
        /// error, just as it was when tables were built. Returns false after logging any exception,
        /// and rows from batches already committed stay in the file.
        /// </summary>
        private bool InsertDatabase(List<Sheet> esquemaTablas, string outFile, TypeImportDB typeDB, WorkbookPart workbookPart)
        {
            try
            {
                using (SqliteConnection sqliteConnection = new SqliteConnection(Connection))
                {
                    sqliteConnection.Open();

                    // Sheet names are compared case-insensitively, so a sheet named ABC matches a
                    // configured name abc.
                    if (esquemaTablas.FirstOrDefault(i => i.Name.Value.ToLower().Equals(typeDB.TB_Incisos.ToLower())) != null)
                    {
                        var pincisos = esquemaTablas.FirstOrDefault(i => i.Name.Value.ToLower().Equals(typeDB.TB_Incisos.ToLower()));
                        var incisosReader = OpenXmlReader.Create((WorksheetPart)workbookPart.GetPartById(pincisos.Id));
                        InsertPage(incisosReader, typeDB.TB_Incisos, sqliteConnection, workbookPart, typeDB.TotalIncisos);
                    }

                    // The datos generales and capas sheets are only considered when
                    // TB_DatosGenerales is set; an empty value also skips capas.
                    if (!string.IsNullOrEmpty(typeDB.TB_DatosGenerales))
                    {
                        if (esquemaTablas.FirstOrDefault(i => i.Name.Value.ToLower().Equals(typeDB.TB_DatosGenerales.ToLower())) != null)
                        {
                            var pdatosGenerales = esquemaTablas.FirstOrDefault(i => i.Name.Value.ToLower().Equals(typeDB.TB_DatosGenerales.ToLower()));
                            var datosGeneralesReader = OpenXmlReader.Create((WorksheetPart)workbookPart.GetPartById(pdatosGenerales.Id));
                            InsertPage(datosGeneralesReader, typeDB.TB_DatosGenerales, sqliteConnection, workbookPart, typeDB.TotalDatosGenerales);
                        }

                        if (esquemaTablas.FirstOrDefault(i => i.Name.Value.ToLower().Equals(typeDB.TB_Capas.ToLower())) != null)
                        {
                            var pcapas = esquemaTablas.FirstOrDefault(i => i.Name.Value.ToLower().Equals(typeDB.TB_Capas.ToLower()));
                            var capasReader = OpenXmlReader.Create((WorksheetPart)workbookPart.GetPartById(pcapas.Id));
                            InsertPage(capasReader, typeDB.TB_Capas, sqliteConnection, workbookPart, typeDB.TotalCapas);
                        }

                    }
                }
                return true;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(InsertDatabase));
                return false;
            }
        }


        /// <summary>
        /// Streams one worksheet row by row. The first row element is taken as the header: its
        /// cells are only counted, and each must be non-empty. Every later row is collected as a
        /// list of strings, one per column position, and handed to InsertRow when the row ends.
        /// Rows are committed in batches, and a sheet with only a header opens no transaction.
        /// </summary>
        private void InsertPage(OpenXmlReader reader, string table, SqliteConnection sqliteConnection, WorkbookPart workbookPart, int totalRows)
        {
            // Since numRows starts at 1 and a commit happens when it reaches MaxRows, each batch
            // holds MaxRows - 1 rows: 99,999 inserts, then a commit, then a new transaction at the
            // next row.
            const int MaxRows = 100000;
            int numRows = 1;
            bool isFirst = true;
            List<string> fields = new List<string>();
            SharedStringItem item = null;
            // Header cell count. InsertRow pads or trims every data row to this width.
            int NumColumnasCabecera = 0;
            int numColumnasFila = 0;
            // Tracks whether the shared transaction still needs committing after the last row.
            bool hasOpenTransaction = false;
            // Mientras haya filas que procesar
            while (reader.Read())
            {
                // Si empieza una nueva fila
                if (reader.ElementType == typeof(Row) && reader.IsStartElement)
                {
                    // Omitimos las celdas si estamos en la primera fila de cabeceras
                    if (isFirst) { continue; }
                    // Counts the column positions filled so far in this row, including padding for
                    // skipped cells.
                    numColumnasFila = 0;
                    // Comienza una nueva transacción
                    if (numRows == 1)
                    {
                        // A transaction opens on the first data row of each batch, that is,
                        // whenever numRows has been reset to 1.
                        BeginTransaction(sqliteConnection);
                        hasOpenTransaction = true;
                    }
                    // Vaciamos la lista de valores
                    fields = new List<string>();
                }
                if (reader.ElementType == typeof(Cell) && reader.IsStartElement)
                {
                    // While in the header row, cells are validated and counted only; no value is
                    // stored.
                    if (isFirst)
                    {
                        // Cargamos la celda
                        var cHeader = (Cell)reader.LoadCurrentElement();
                        // No se soportan columnas vacías en la cabecera.
                        if (string.IsNullOrEmpty((cHeader).InnerXml))
                        {
                            throw new Exception(String.Format("Revise la celda {0}. No se pueden procesar archivos sin cabeceras definidas.", cHeader.CellReference));
                        }
                        NumColumnasCabecera++;
                        // Es una cabecera, pasamos a la siguiente celda.
                        continue;
                    }
                    // Cargamos la celda
                    var cell = (Cell)reader.LoadCurrentElement();
                    // Averiguamos en qué columna se encuentra la celda.
                    var referenceCell = (int)OpenXMLTools.GetColumnIndexFromName(OpenXMLTools.GetColumnName(cell.CellReference));
                    // Puede haber columnas vacías, así que rellenamos las posiciones anteriores de la fila
                    referenceCell--;
                    // Cells absent from the XML leave gaps. After the decrement, referenceCell is
                    // how many values should precede this cell, so empty strings are added until
                    // the count matches; with one value stored and referenceCell at 3, two empty
                    // strings are added.
                    if (numColumnasFila < referenceCell)
                    {
                        while (numColumnasFila < referenceCell)
                        {
                            addInfoToList(fields, "");
                            numColumnasFila++;
                        }
                    }
                    // Only styled cells can be recognised as dates, through the number format of
                    // their cell format.
                    if (cell.StyleIndex != null)
                    {
                        // The trimmed value is used only on the date path below; the other
                        // branches read the cell text again.
                        var value = cell.CellValue == null ? cell.InnerText : cell.CellValue.Text;
                        if (value == null)
                        {
                            value = string.Empty;
                        }
                        value = value.Trim();
                        ExcelCellWithType excelCellWithType = new ExcelCellWithType();

                        // StyleIndex is a position in the stylesheet's CellFormats list.
                        if (workbookPart.WorkbookStylesPart.Stylesheet.CellFormats.ChildElements[int.Parse(cell.StyleIndex.InnerText)] is CellFormat cellFormat)
                        {
                            // Almacenamos el tipo de Excel.
                            excelCellWithType.ExcelCellFormat = cellFormat.NumberFormatId;
                            // Comprobamos el tipo de formato que se espera.
                            string dateTimeFormat = GetDateTimeFormat(cellFormat.NumberFormatId);
                            if (!string.IsNullOrEmpty(dateTimeFormat))
                            {
                                excelCellWithType.IsDateTimeType = true;
                                // Only numeric cells (no data type, or Number) that have text are
                                // converted; a date-formatted shared string falls through to the
                                // string handling.
                                if (!string.IsNullOrEmpty(value) && (cell.DataType == null || cell.DataType == CellValues.Number))
                                {
                                    // Comprobamos que es una celda numérica
                                    if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out double result))
                                    {
                                        // The number is an OLE Automation date: the integer part
                                        // counts days and the fraction is the time of day, so a
                                        // fraction of .5 yields 12:00:00. Because continue skips
                                        // the shared numColumnasFila increment, the increment is
                                        // done here.
                                        value = DateTime.FromOADate(result).ToString("yyyy-MM-dd HH:mm:ss");
                                        addInfoToList(fields, value);
                                        numColumnasFila++;
                                        continue;
                                    }
                                }
                            }
                        }
                    }
                    // Si es del tipo string (incluido en el cache de XLSX), cogemos el valor
                    if (cell.DataType != null)
                    {
                        // A shared string cell holds an index into the workbook's shared string
                        // table rather than the text itself.
                        if (cell.DataType == CellValues.SharedString)
                        {
                            int currentCellIndex;
                            if (int.TryParse(cell.InnerText, out currentCellIndex))
                            {
                                // The index selects the item by position in the table. Its text is
                                // taken from InnerText, or from InnerXml as a last resort.
                                item = workbookPart.SharedStringTablePart.SharedStringTable.Elements<SharedStringItem>().ElementAt(currentCellIndex);
                                if (item.Text != null)
                                {
                                    addInfoToList(fields, item.InnerText);
                                }
                                else if (item.InnerText != null)
                                {
                                    addInfoToList(fields, item.InnerText);
                                }
                                else if (item.InnerXml != null)
                                {
                                    addInfoToList(fields, item.InnerXml);
                                }
                            }
                        }
                        else if (cell.DataType == CellValues.Date)
                        {
                            // A Date cell is read with DateTime.TryParse first, then with the
                            // CellValue's own conversion, and written in the same pattern as
                            // numeric dates.
                            DateTime d = DateTime.Now;
                            if (DateTime.TryParse(cell.CellValue.InnerText, out d))
                            {
                                addInfoToList(fields, d.ToString("yyyy-MM-dd HH:mm:ss"));
                            }
                            else
                            {
                                DateTime date;
                                cell.CellValue.TryGetDateTime(out date);
                                addInfoToList(fields, date.ToString("yyyy-MM-dd HH:mm:ss"));
                            }
                        }
                        else
                        {
                            // Any other data type is stored as the cell's raw inner text.
                            addInfoToList(fields, cell.InnerText);
                        }
                    }
                    else
                    {
                        addInfoToList(fields, cell.InnerText);
                    }
                    // Every stored cell advances the position by one, which keeps the padding
                    // above aligned.
                    numColumnasFila++;
                }
                // Si termina una fila
                if (reader.ElementType == typeof(Row) && reader.IsEndElement)
                {
                    // Si es la primera fila, es la de cabeceras y no se inserta
                    if (isFirst)
                    {
                        // The end of the header row switches to data mode; NumColumnasCabecera
                        // does not change after this point.
                        isFirst = false;
                        continue;
                    }
                    // Guardamos los datos en el fichero
                    InsertRow(sqliteConnection, table, fields, NumColumnasCabecera);
                    // InsertRow has already written the row into the open transaction, and
                    // counting it here drives the batch commit.
                    numRows++;
                    // Si pasamos del máximo de filas hacemos commit
                    if (numRows == MaxRows)
                    {
                        // Committing and resetting numRows to 1 makes the next row start a fresh
                        // transaction.
                        CommitTransaction();
                        hasOpenTransaction = false;
                        numRows = 1;
                    }
                }
            }
            // Commits the last, partial batch. This is skipped when the sheet had no data rows or
            // the row count ended exactly on a batch boundary.
            if (hasOpenTransaction)
            {
                CommitTransaction();
            }
        }
        /// <summary>
        /// Returns the mapped format for a number format id, or an empty string when the id is not
        /// treated as a date.
        /// </summary>
        private string GetDateTimeFormat(UInt32Value numberFormatId)
        {
            if (!DateFormatDictionary.ContainsKey(numberFormatId))
            {
                return string.Empty;
            }

            return DateFormatDictionary[numberFormatId];
        }
        /// <summary>
        /// Stores any value as its string form through interpolation, so null becomes an empty
        /// string.
        /// </summary>
        private void addInfoToList(List<string> info, object value)
        {
            info.Add($"{value}");
        }
        /// <summary>
        /// Inserts one row positionally into tableName, matching columns by order. The row is first
        /// fitted to the header width: with 4 headers, 2 values get two empty strings appended, and
        /// 6 values keep only the first 4. Values are bound as $p0, $p1 and so on, inside the
        /// shared transaction.
        /// </summary>
        private void InsertRow(SqliteConnection sqliteConnection, string tableName, List<string> fields, int numColumns)
        {
            if (fields.Count() < numColumns)
            {
                var diff = numColumns - fields.Count();
                for (int i = 1; i <= diff; i++)
                {
                    addInfoToList(fields, "");
                }
            }
            else if (fields.Count() > numColumns)
            {
                fields = fields.Take(numColumns).ToList();
            }
            // The statement lists only placeholders, such as values($p0,$p1) for two fields, so
            // column names are not needed.
            var c = new SqliteCommand($"insert into {tableName} values({string.Join(",", fields.Select((f, n) => $"$p{n}"))})", sqliteConnection, transaction);
            for (int n = 0; n < fields.Count; n++)
            {
                c.Parameters.AddWithValue($"$p{n}", fields[n]);
            }
            c.ExecuteNonQuery();
            c.Dispose();
        }
        #region SQLITE CONVERT


        /// <summary>
        /// Creates one table per configured sheet found in the workbook, with every column typed
        /// Text and named from the sheet's header values. Sets Connection for later use by
        /// InsertDatabase. A header with an empty value throws, and like any other exception it is
        /// logged and turned into false.
        /// </summary>
        private bool BuildDatabase(List<Sheet> esquemaTablas, string outFile, TypeImportDB typeDB, WorkbookPart workbookPart)
        {
            try
            {
                Connection = $"Data Source={outFile}";

                using (SqliteConnection sqliteConnection = new SqliteConnection(Connection))
                {
                    sqliteConnection.Open();

                    if (esquemaTablas.FirstOrDefault(i => i.Name.Value.ToLower().Equals(typeDB.TB_Incisos.ToLower())) != null)
                    {
                        var pincisos = esquemaTablas.FirstOrDefault(i => i.Name.Value.ToLower().Equals(typeDB.TB_Incisos.ToLower()));

                        var headersI = OpenXMLTools.GetColumnsOpenXML((WorksheetPart)workbookPart.GetPartById(pincisos.Id), workbookPart);

                        if (headersI.FirstOrDefault(i => string.IsNullOrEmpty(i.Value)) != null)
                        {
                            throw new Exception("Existen columnas vacías en el archivo.");
                        }

                        // Header text becomes a double-quoted identifier with embedded quotes
                        // doubled, so a header a"b yields "a""b" Text.
                        List<string> coldefinitions = headersI.Select(i => $"\"{i.Value.Replace("\"", "\"\"")}\" Text").ToList();

                        WriteTable(typeDB.TB_Incisos, coldefinitions, sqliteConnection);
                    }

                    // As in InsertDatabase, capas is only created when TB_DatosGenerales is set.
                    if (!string.IsNullOrEmpty(typeDB.TB_DatosGenerales))
                    {
                        if (esquemaTablas.FirstOrDefault(i => i.Name.Value.ToLower().Equals(typeDB.TB_DatosGenerales.ToLower())) != null)
                        {
                            var pdatosGenerales = esquemaTablas.FirstOrDefault(i => i.Name.Value.ToLower().Equals(typeDB.TB_DatosGenerales.ToLower()));

                            var headersDG = OpenXMLTools.GetColumnsOpenXML((WorksheetPart)workbookPart.GetPartById(pdatosGenerales.Id), workbookPart);

                            if (headersDG.FirstOrDefault(i => string.IsNullOrEmpty(i.Value)) != null)
                            {
                                throw new Exception("Existen columnas vacías en el archivo.");
                            }

                            List<string> coldefinitions = headersDG.Select(i => $"\"{i.Value.Replace("\"", "\"\"")}\" Text").ToList();

                            WriteTable(typeDB.TB_DatosGenerales, coldefinitions, sqliteConnection);
                        }

                        if (esquemaTablas.FirstOrDefault(i => i.Name.Value.ToLower().Equals(typeDB.TB_Capas.ToLower())) != null)
                        {
                            var pcapas = esquemaTablas.FirstOrDefault(i => i.Name.Value.ToLower().Equals(typeDB.TB_Capas.ToLower()));
                            var headersC = OpenXMLTools.GetColumnsOpenXML((WorksheetPart)workbookPart.GetPartById(pcapas.Id), workbookPart);

                            if (headersC.FirstOrDefault(i => string.IsNullOrEmpty(i.Value)) != null)
                            {
                                throw new Exception("Existen columnas vacías en el archivo.");
                            }

                            List<string> coldefinitions = headersC.Select(i => $"\"{i.Value.Replace("\"", "\"\"")}\" Text").ToList();

                            WriteTable(typeDB.TB_Capas, coldefinitions, sqliteConnection);
                        }
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(BuildDatabase));
                return false;
            }
        }

        /// <summary>
        /// Runs CREATE TABLE outside any transaction, so each table exists as soon as this returns.
        /// </summary>
        private void WriteTable(string table, List<string> fields, SqliteConnection sqliteConnection)
        {
            var c = new SqliteCommand($"CREATE TABLE {table} ({string.Join(",", fields)})", sqliteConnection);
            c.ExecuteNonQuery();
            c.Dispose();
        }
        /// <summary>
        /// Stores the new transaction in the shared field used by InsertRow and CommitTransaction.
        /// </summary>
        private void BeginTransaction(SqliteConnection sqliteConnection)
        {
            transaction = sqliteConnection.BeginTransaction();
        }
        /// <summary>
        /// Commits the stored transaction, so BeginTransaction must have run first.
        /// </summary>
        private void CommitTransaction()
        {
            transaction.Commit();
        }
        private void WriteTable(string queryTable, SqliteConnection sqliteConnection)
        {
            var c = new SqliteCommand(queryTable, sqliteConnection);
            c.ExecuteNonQuery();
            c.Dispose();
        }
        private void WriteRow(string query, SqliteConnection sqliteConnection)
        {
            var c = new SqliteCommand(query, sqliteConnection, transaction);
            c.ExecuteNonQuery();
            c.Dispose();
        }
        private void CloseWriter(SqliteConnection sqliteConnection)
        {
            try
            {
                sqliteConnection.Dispose();
                sqliteConnection = null;
            }
            catch (Exception e)
            {
                _logger.LogError(nameof(CloseWriter), e);
                sqliteConnection = null;
            }
        }

        #endregion

    }
}
