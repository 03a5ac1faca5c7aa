/*
 * Reads header names and single-column values from an Excel worksheet with the Open XML SDK and
 * returns them as ColumnInfo_OPENXML entries. Each cell is resolved by its type: shared-string
 * cells look up their item in the workbook's shared string table, date cells are reformatted as
 * "yyyy-MM-dd HH:mm:ss", and other cells keep their raw text. Headers can be read by streaming the
 * worksheet part with an OpenXmlReader, optionally also counting the data rows, or from the first
 * Row of an already loaded SheetData. GetCellOpenXML skips that header row and collects one
 * position from every later row. Two small helpers turn a cell reference into its letters and
 * letters into a one-based column number.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System.Text.RegularExpressions;

namespace NorroRo.Input
{
    public class OpenXMLTools
    {
        /// <summary>
        /// Walks every Row of the loaded SheetData and returns one entry per data row whose cell at
        /// colIndex has a DataType. Untyped cells add nothing, so the list can be shorter than the
        /// number of rows. Every entry gets RowIndex 0 and carries the cell's DataType.
        /// </summary>
        public static List<ColumnInfo_OPENXML> GetCellOpenXML(SheetData sheetdata, WorkbookPart workbookPart, int colIndex, string nameColumn, string filterValue = "")
        {
            List<ColumnInfo_OPENXML> celdas = new List<ColumnInfo_OPENXML>();

            // The first Row met is taken as the header and passed over; the flag drops after it,
            // so every later row is read.
            bool cabecera = true;
            foreach (Row r in sheetdata.Elements<Row>())
            {
                if (cabecera) { cabecera = false; }
                else {

                    // Picks the cell by its position among the Cell elements written in the row,
                    // counted from zero, not by its cell reference.
                    Cell c = r.Descendants<Cell>().ElementAt(colIndex);
                
                    if (c.DataType != null && c.DataType == CellValues.SharedString)
                    {
                        // A shared-string cell stores a zero-based index into the table. For
                        // example, text "3" selects the fourth SharedStringItem.
                        if (int.TryParse(c.InnerText, out int id)) //texto
                        {
                            // The workbook must have a SharedStringTablePart here, and the index
                            // must be inside the table for ElementAt to succeed.
                            SharedStringItem ssi = workbookPart.SharedStringTablePart.SharedStringTable.Elements<SharedStringItem>().ElementAt(id);
                            if (ssi.Text != null)
                            {
                                celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = id, Value = ssi.InnerText, DataType = c.DataType });
                            }
                            else if (ssi.InnerText != null)
                            {
                                celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = id, Value = ssi.InnerText, DataType = c.DataType });
                            }
                            else if (ssi.InnerXml != null)
                            {
                                celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = id, Value = ssi.InnerXml, DataType = c.DataType });
                            }
                        }
                    }
                    else if (c.DataType != null && c.DataType == CellValues.Date)
                    {
                        // If the value cannot be parsed, dt keeps DateTime's default value, and
                        // that default is what gets formatted and stored.
                        DateTime dt;
                        c.CellValue.TryGetDateTime(out dt);
                        celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = 0, Value = dt.ToString("yyyy-MM-dd HH:mm:ss"), DataType = c.DataType });
                    }
                    else if (c.DataType != null)
                    {
                        // Other typed cells store the CellValue text, or the cell's inner text
                        // when no CellValue child exists.
                        celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = 0, Value = c.CellValue == null ? c.InnerText : c.CellValue.Text, DataType = c.DataType });
                    }
                
                }
            }
            return celdas;
        }

        /// <summary>
        /// Streams the worksheet instead of loading it and stops at the end of the first row. Each
        /// header cell becomes one entry whose ColIndex is its position in that row.
        /// </summary>
        public static List<ColumnInfo_OPENXML> GetColumnsOpenXML(WorksheetPart worksheetPart, WorkbookPart workbookPart)
        {
            List<ColumnInfo_OPENXML> celdas = new List<ColumnInfo_OPENXML>();

            // The false argument makes the reader skip miscellaneous nodes such as comments and
            // whitespace, so only elements come through.
            OpenXmlReader reader = OpenXmlReader.Create(worksheetPart, false);
            int colIndex = 0;
            while(reader.Read())
            {
                if (reader.ElementType == typeof(Cell))
                {
                    // Only the current Cell is loaded into a DOM object, which keeps memory low on
                    // large sheets.
                    Cell c = (Cell)reader.LoadCurrentElement();
                    if (c.DataType != null && c.DataType == CellValues.SharedString)
                    {
                        if (int.TryParse(c.InnerText, out int id)) //texto
                        {
                            SharedStringItem ssi = workbookPart.SharedStringTablePart.SharedStringTable.Elements<SharedStringItem>().ElementAt(id);
                            if (ssi.Text != null)
                            {
                                celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = id, Value = ssi.InnerText, ColIndex = colIndex});
                            }
                            else if (ssi.InnerText != null)
                            {
                                celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = id, Value = ssi.InnerText, ColIndex = colIndex });
                            }
                            else if (ssi.InnerXml != null)
                            {
                                celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = id, Value = ssi.InnerXml, ColIndex = colIndex});
                            }
                        }
                    }                    
                    else if (c.DataType != null && c.DataType == CellValues.Date)
                    {
                        DateTime dt;
                        c.CellValue.TryGetDateTime(out dt);
                        celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = 0, Value = dt.ToString("yyyy-MM-dd HH:mm:ss"), ColIndex = colIndex });
                    }                    
                    else
                    {
                        // Any other header cell, a number (untyped) among them, is taken by its
                        // text, so there is one entry per header cell, as ExcelToSqlite inserts.
                        celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = 0, Value = c.InnerText, ColIndex = colIndex });
                    }
                    // Advances once per Cell element, so ColIndex is the cell's zero-based
                    // position among the cells written in the header row.
                    colIndex++;

                }
                // The first Row end element marks the end of the header. Breaking here leaves the
                // rest of the sheet unread.
                if(reader.ElementType == typeof(Row) && reader.IsEndElement)
                {
                    break;
                }
            }

            return celdas;
        }

        /// <summary>
        /// Calcula la cantidad total de registros y obtiene el conjunto de columnas
        /// </summary>
        public static List<ColumnInfo_OPENXML> GetColumnsOpenXML(WorksheetPart worksheetPart, WorkbookPart workbookPart, out int totalRegistros)
        {
            List<ColumnInfo_OPENXML> celdas = new List<ColumnInfo_OPENXML>();

            OpenXmlReader reader = OpenXmlReader.Create(worksheetPart, false);
            int colIndex = 0;
            // i counts Row start elements seen after the header row has closed. For example, a
            // header plus three data rows gives four Row starts, and only the last three are
            // counted, so totalRegistros is 3.
            int i = 0;
            bool cabecera = true;
            while (reader.Read())
            {
                if (reader.ElementType == typeof(Row))
                {
                    if (reader.IsStartElement && !cabecera) { i++; }
                }
                // Cells are read only while still inside the first row. After that the loop keeps
                // running only to count rows to the end of the sheet.
                if (cabecera)
                {
                    if (reader.ElementType == typeof(Cell))
                    {
                        Cell c = (Cell)reader.LoadCurrentElement();
                        if (c.DataType != null && c.DataType == CellValues.SharedString)
                        {
                            if (int.TryParse(c.InnerText, out int id)) //texto
                            {
                                SharedStringItem ssi = workbookPart.SharedStringTablePart.SharedStringTable.Elements<SharedStringItem>().ElementAt(id);
                                if (ssi.Text != null)
                                {
                                    celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = id, Value = ssi.InnerText, ColIndex = colIndex });
                                }
                                else if (ssi.InnerText != null)
                                {
                                    celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = id, Value = ssi.InnerText, ColIndex = colIndex });
                                }
                                else if (ssi.InnerXml != null)
                                {
                                    celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = id, Value = ssi.InnerXml, ColIndex = colIndex });
                                }
                            }
                        }
                        else if (c.DataType != null && c.DataType == CellValues.Date)
                        {
                            DateTime dt;
                            c.CellValue.TryGetDateTime(out dt);
                            celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = 0, Value = dt.ToString("yyyy-MM-dd HH:mm:ss"), ColIndex = colIndex });
                        }
                        else if (c.DataType != null)
                        {
                            celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = 0, Value = c.InnerText, ColIndex = colIndex });
                        }
                        // Advances even for cells that add no entry, because an untyped header
                        // cell is skipped. The ColIndex values therefore keep the real position
                        // and can have gaps.
                        colIndex++;
                    }
                }
                // Closing the first row ends header reading. Later row ends have no further
                // effect.
                if (reader.ElementType == typeof(Row) && reader.IsEndElement)
                {
                    cabecera = false;
                }                
            }
            totalRegistros = i;
            return celdas;
        }

        /// <summary>
        /// Reads the header from the first Row of a SheetData that is already in memory. The rules
        /// match the streaming header reader, including leaving out untyped cells while still
        /// counting their position.
        /// </summary>
        public static List<ColumnInfo_OPENXML> GetColumnsOpenXML(SheetData sheetdata, WorkbookPart workbookPart)
        {
            // ElementAt throws when the sheet has no rows at all.
            Row r = sheetdata.Elements<Row>().ElementAt(0); //obtenemos la primera fila que corresponde a la cabecera
            List<ColumnInfo_OPENXML> celdas = new List<ColumnInfo_OPENXML>();

            int i = 0;
            foreach (Cell c in r)
            {
                if (c.DataType != null && c.DataType == CellValues.SharedString)
                {
                    if(int.TryParse(c.InnerText, out int id)) //texto
                    {
                        SharedStringItem ssi = workbookPart.SharedStringTablePart.SharedStringTable.Elements<SharedStringItem>().ElementAt(id);
                        if (ssi.Text != null)                        
                        {
                            celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = id, Value = ssi.InnerText, ColIndex = i });
                        }
                        else if (ssi.InnerText != null)
                        {
                            celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = id, Value = ssi.InnerText, ColIndex = i });
                        }
                        else if (ssi.InnerXml != null)
                        {
                            celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = id, Value = ssi.InnerXml, ColIndex = i});
                        }
                    }                    
                }
                else if (c.DataType != null && c.DataType == CellValues.Date)
                {
                    DateTime dt;
                    c.CellValue.TryGetDateTime(out dt);
                    celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = 0, Value = dt.ToString("yyyy-MM-dd HH:mm:ss"), ColIndex = i });
                }
                else if (c.DataType != null)
                {
                    celdas.Add(new ColumnInfo_OPENXML { RowIndex = 0, SharedStringItemId = 0, Value = c.InnerText, ColIndex = i });
                }
                // Counts every child of the row, so ColIndex stays the cell's position even when
                // the cell added no entry.
                i += 1;
            }
            return celdas;
        }

        /// <summary>
        /// Reads the letters as a base-26 number in which A is 1 and Z is 26, working from the
        /// rightmost letter. For example, "AB" gives 2·1 + 1·26 = 28. An empty string gives 0, and
        /// the letters are expected to be uppercase A–Z.
        /// </summary>
        public static int? GetColumnIndexFromName(string columnName)
        {
            int number = 0;
            int pow = 1;
            for (int i = (columnName.Length - 1); i >= 0; i--)
            {
                number += (columnName[i] - 'A' + 1) * pow;
                pow *= 26;
            }

            return number;
        }

        public static string GetColumnName(string cellReference)
        {
            // Returns the first run of letters in the reference, for example "AB12" gives "AB".
            // When no letter is present, Match.Value is an empty string.
            Regex regex = new Regex("[A-Za-z]+");
            Match match = regex.Match(cellReference);

            return match.Value;
        }
    }

    /// <summary>
    /// Holds a cell value together with a style index of the Open XML UInt32Value type and a flag
    /// marking it as a date-time.
    /// </summary>
    public class ExcelCellWithType
    {
        public string Value { get; set; }
        public UInt32Value ExcelCellFormat { get; set; }
        public bool IsDateTimeType { get; set; }

    }
    /// <summary>
    /// One cell read by the methods above. Every method here sets RowIndex to 0. SharedStringItemId
    /// is the shared string index for shared-string cells and 0 otherwise.
    /// </summary>
    public class ColumnInfo_OPENXML
    {
        public int SharedStringItemId { get; set; }
        public string Value { get; set; }
        public int RowIndex { get; set; }
        /// <summary>
        /// Zero-based position of the cell in its row. It is set by the header readers and left at
        /// 0 by GetCellOpenXML.
        /// </summary>
        public int ColIndex { get; set; }
        /// <summary>
        /// Filled only by GetCellOpenXML. The header readers leave it null.
        /// </summary>
        public EnumValue<CellValues> DataType { get; set; }
    }
}
