/*
 * Streams the monitoring report into an Excel workbook with the Open XML SDK, writing sheet XML
 * directly through OpenXmlWriter. CreateFile creates the package over a MemoryStream. Each Agrega
 * method adds a worksheet part, opens a writer, starts Worksheet and SheetData and writes rows,
 * leaving those elements open and setting an isWriting flag. CloseFile ends every flagged sheet,
 * writes the workbook part with one Sheet entry per flagged sheet, and saves the package into the
 * stream that Save returns. The calls must run in order: CreateFile, any Agrega methods,
 * CloseFile, then Save.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Common.ViewsModels;
using NorroRo.Locale;
using System;
using System.Collections.Generic;
using System.IO;


namespace NorroRo.PDF.Excel
{
    public class ReportesOpenXML :IReportesMonitoreo
    {
        private readonly ILogger _logger;
        ConfigReporte config;
        /// <summary>
        /// Package over ms. It is created in CreateFile and disposed in CloseFile, so it cannot be
        /// written to after closing.
        /// </summary>
        SpreadsheetDocument document;
        /// <summary>
        /// One writer per sheet. Each stays open from its Agrega call until CloseFile, which writes
        /// the pending end tags.
        /// </summary>
        OpenXmlWriter writer_DatosGenerales;
        OpenXmlWriter writer_DatosUbicacion;
        OpenXmlWriter writer_DatosZonas;
        WorksheetPart workSheetPartDatosGenerales;
        WorksheetPart workSheetPartDatosUbicacion;
        WorksheetPart workSheetPartDatosZonas;
        /// <summary>
        /// Parallel scratch lists filled by addInfoToList: colu holds header labels and info holds
        /// the cell texts for the same columns. Both are rebuilt for every row.
        /// </summary>
        List<string> info;
        List<string> colu;
        MemoryStream ms;

        bool writeHeader_DatosGenerales = true;
        /// <summary>
        /// When true, the sheet writes its header row before the first data row, then clears the
        /// flag so the header appears once.
        /// </summary>
        bool writeHeader_DatosUbicacion = true;
        bool writeHeader_DatosZonas = true;

        /// <summary>
        /// Set once an Agrega method has opened a writer. CloseFile ends and registers only flagged
        /// sheets, so a sheet that was never requested stays out of the workbook.
        /// </summary>
        bool isWriting_DatosGenerales = false;
        bool isWriting_DatosUbicacion = false;
        bool isWriting_DatosZonas = false;

        /// <summary>
        /// Post-incremented for each registered sheet, giving ids 1, 2, 3 in registration order. If
        /// only Zonas is written, its id is 1.
        /// </summary>
        UInt32Value SheetId = 1;

        /// <summary>
        /// Next 1-based row number per sheet, used in the r attributes of rows and cells.
        /// </summary>
        int rowNum_DatosGenerales = 1;
        int rowNum_DatosUbicacion = 1;
        int rowNum_DatosZonas = 1;

        public ReportesOpenXML(ILogger _logger, ConfigReporte config_reporte)
        {
            this._logger = _logger;
            config = config_reporte;
        }

        public void CreateFile()
        {
            // Backing stream for the whole package; Save hands out this same instance.
            ms = new MemoryStream();
            document = SpreadsheetDocument.Create(ms, SpreadsheetDocumentType.Workbook);
            // The workbook part starts empty. Its Workbook and Sheets content is written only in
            // CloseFile, once it is known which sheets exist.
            document.AddWorkbookPart();
        }

        public void AgregaDatosGenerales(EvaluacionViewModel evaluacionView)
        {
            workSheetPartDatosGenerales = document.WorkbookPart.AddNewPart<WorksheetPart>();
            writer_DatosGenerales = OpenXmlWriter.Create(workSheetPartDatosGenerales);
            // The Worksheet and SheetData start tags stay open until CloseFile writes their end
            // tags.
            writer_DatosGenerales.WriteStartElement(new Worksheet());
            writer_DatosGenerales.WriteStartElement(new SheetData());
            info = new List<string>();
            colu = new List<string>();
            // Each call pairs a label with a value. This block yields the header row DESCRIPCION /
            // total values / retained values and the data row Peligro / Ramo / empty.
            addInfoToList(CultureHelper.GetValue("DESCRIPCION"), CultureHelper.GetValue("Peligro" ));
            addInfoToList(string.Format(CultureHelper.GetValue("Valores_Total_Escenario"), CultureHelper.GetValue(CultureHelper.GetCurrentUICulture().TextInfo.ToTitleCase(evaluacionView.Moneda.ToString().ToLower()))), CultureHelper.GetValue(evaluacionView.ResumenResultadosEscenario.Ramo.ToString()));
            addInfoToList(string.Format(CultureHelper.GetValue("Valores_Retenidos_Escenario"), CultureHelper.GetValue(CultureHelper.GetCurrentUICulture().TextInfo.ToTitleCase(evaluacionView.Moneda.ToString().ToLower()))), "");
            writeHeader_DatosGenerales = false;
            // Row 1 is the header from colu and row 2 is the peril row from info. The rows after
            // this write only info, so their colu labels are never used.
            WriteRow(writer_DatosGenerales, rowNum_DatosGenerales, colu);
            rowNum_DatosGenerales++;
            WriteRow(writer_DatosGenerales, rowNum_DatosGenerales, info);
            rowNum_DatosGenerales++;
            info = new List<string>();
            colu = new List<string>();
            // Row 3 holds the scenario name label and Identificador. The third cell is empty and
            // is later written as a single space.
            addInfoToList("", CultureHelper.GetValue("Nombre_Escenario"));
            addInfoToList("", evaluacionView.Identificador);
            addInfoToList("", "");
            WriteRow(writer_DatosGenerales, rowNum_DatosGenerales, info);
            rowNum_DatosGenerales++;
            info = new List<string>();
            colu = new List<string>();
            // Rows 4 and 5 carry the scenario's total and retained figures as currency text from
            // CurrencyHelper.
            addInfoToList("", CultureHelper.GetValue("Valor_Asegurable"));
            addInfoToList("", CurrencyHelper.FormatCurrency(evaluacionView.ResumenResultadosEscenario.ResumenResultados.Escenario.ValorAsegurableC, evaluacionView.Moneda, 0));
            addInfoToList("", CurrencyHelper.FormatCurrency(evaluacionView.ResumenResultadosEscenario.ResumenResultados.Escenario.ValorRetenidoC, evaluacionView.Moneda, 0));
            WriteRow(writer_DatosGenerales, rowNum_DatosGenerales, info);
            rowNum_DatosGenerales++;
            info = new List<string>();
            colu = new List<string>();
            addInfoToList("", CultureHelper.GetValue("Perdida_Esperada"));
            addInfoToList("", CurrencyHelper.FormatCurrency(evaluacionView.ResumenResultadosEscenario.ResumenResultados.Escenario.PerdidaTotalC, evaluacionView.Moneda, 0));
            addInfoToList("", CurrencyHelper.FormatCurrency(evaluacionView.ResumenResultadosEscenario.ResumenResultados.Escenario.PerdidaRetenidaC, evaluacionView.Moneda, 0));
            WriteRow(writer_DatosGenerales, rowNum_DatosGenerales, info);
            rowNum_DatosGenerales++;
            isWriting_DatosGenerales = true;
        }

        public void AgregaDatosUbicacion(List<AnalisisRegistroViewModel> resultados)
        {
            workSheetPartDatosUbicacion = document.WorkbookPart.AddNewPart<WorksheetPart>();
            writer_DatosUbicacion = OpenXmlWriter.Create(workSheetPartDatosUbicacion);
            writer_DatosUbicacion.WriteStartElement(new Worksheet());
            writer_DatosUbicacion.WriteStartElement(new SheetData());
            // One row per result. With an empty list no header row is written, yet the sheet is
            // still registered in CloseFile with an empty SheetData.
            foreach (var r in resultados)
            {
                info = new List<string>();
                colu = new List<string>();                
                addInfoToList("Registro", r.A);
                addInfoToList("Póliza", r.B);
                // Every field after the first two goes through CurrencyHelper.FormatCurrency, so
                // those cells hold formatted text, not numbers.
                addInfoToList("Zona Agrupación", CurrencyHelper.FormatCurrency(r.Z, 0));
                addInfoToList("Valor Asegurable", CurrencyHelper.FormatCurrency(r.E, 0));
                addInfoToList("Valor Retenido", CurrencyHelper.FormatCurrency(r.G, 0));
                addInfoToList("Pérdida Esperada Total", CurrencyHelper.FormatCurrency(r.P, 0));
                addInfoToList("Pérdida Esperada Retenida", CurrencyHelper.FormatCurrency(r.Q, 0));
                // The header comes from the first element's colu labels, which are the same for
                // every element.
                if (writeHeader_DatosUbicacion)
                {
                    writeHeader_DatosUbicacion = false;
                    WriteRow(writer_DatosUbicacion, rowNum_DatosUbicacion, colu);
                    rowNum_DatosUbicacion++;
                }
                WriteRow(writer_DatosUbicacion, rowNum_DatosUbicacion, info);
                rowNum_DatosUbicacion++;
            }
            isWriting_DatosUbicacion = true;
        }

        public void AgregaDatosZonas(List<ZonaAgrupacion> zonas)
        {
            workSheetPartDatosZonas = document.WorkbookPart.AddNewPart<WorksheetPart>();
            writer_DatosZonas = OpenXmlWriter.Create(workSheetPartDatosZonas);
            writer_DatosZonas.WriteStartElement(new Worksheet());
            writer_DatosZonas.WriteStartElement(new SheetData());
            foreach (var z in zonas)
            {
                info = new List<string>();
                colu = new List<string>();                
                // Same pattern as the location sheet, with eight columns and the header written
                // once before the first zone.
                addInfoToList("No. Registros", z.TotalRegistros);
                addInfoToList("Zona de Agrupación", z.ZAGR);
                addInfoToList("Valor Asegurable", CurrencyHelper.FormatCurrency(z.Asegurable, 0));
                addInfoToList("Valor Asegurado", CurrencyHelper.FormatCurrency(z.Asegurada, 0));
                addInfoToList("Valor Retenido", CurrencyHelper.FormatCurrency(z.Retenida, 0));
                addInfoToList("Pérdida Esperada Total", CurrencyHelper.FormatCurrency(z.PMAX_T, 0));
                addInfoToList("Pérdida Esperada Retenida", CurrencyHelper.FormatCurrency(z.PMAX_R, 0));
                addInfoToList("Ground Up", CurrencyHelper.FormatCurrency(z.GroundUp, 0));
                if (writeHeader_DatosZonas)
                {
                    writeHeader_DatosZonas = false;
                    WriteRow(writer_DatosZonas, rowNum_DatosZonas, colu);
                    rowNum_DatosZonas++;
                }
                WriteRow(writer_DatosZonas, rowNum_DatosZonas, info);
                rowNum_DatosZonas++;
            }
            isWriting_DatosZonas = true;
        }

        public void CloseFile()
        {
            // The two end tags close SheetData, then Worksheet, and Close finishes the part.
            // Unflagged sheets have no open writer.
            if (isWriting_DatosGenerales)
            {
                writer_DatosGenerales.WriteEndElement();
                writer_DatosGenerales.WriteEndElement();
                writer_DatosGenerales.Close();
            }
            if (isWriting_DatosUbicacion)
            {
                writer_DatosUbicacion.WriteEndElement();
                writer_DatosUbicacion.WriteEndElement();
                writer_DatosUbicacion.Close();
            }
            if (isWriting_DatosZonas)
            {
                writer_DatosZonas.WriteEndElement();
                writer_DatosZonas.WriteEndElement();
                writer_DatosZonas.Close();
            }
            // Sheets are listed only now, after every worksheet part exists, because each Sheet
            // entry needs the relationship id of its part.
            var writer2 = OpenXmlWriter.Create(document.WorkbookPart);
            writer2.WriteStartElement(new Workbook());
            writer2.WriteStartElement(new Sheets());
            // Sheets are listed in this fixed order whatever order the Agrega methods ran in, and
            // this order sets the order of the tabs.
            if (isWriting_DatosGenerales)
            {
                writer2.WriteElement(new Sheet()
                {
                    Name = "Resultados_Generales",
                    SheetId = SheetId++,
                    Id = document.WorkbookPart.GetIdOfPart(workSheetPartDatosGenerales)
                });
                
            }
            if (isWriting_DatosUbicacion)
            {
                writer2.WriteElement(new Sheet()
                {
                    Name = "Resultados_Ubicacion",
                    SheetId = SheetId++,
                    Id = document.WorkbookPart.GetIdOfPart(workSheetPartDatosUbicacion)
                });
            }
            if (isWriting_DatosZonas)
            {
                writer2.WriteElement(new Sheet()
                {
                    Name = "Resultados_Zonas",
                    SheetId = SheetId++,
                    Id = document.WorkbookPart.GetIdOfPart(workSheetPartDatosZonas)
                });
            }
            writer2.WriteEndElement();
            writer2.WriteEndElement();
            writer2.Close();
            // Saving flushes the package into ms; disposing the document finishes the package but
            // leaves ms open.
            document.Save();
            document.Dispose();
        }
        public Stream Save()
        {
            // Returns ms as CloseFile left it; call this only after CloseFile, since the package
            // is saved into ms there.
            try
            {
                return ms;
            }
            catch(Exception ex)
            {
                _logger.LogError(ex, "ReportesXSLX - Save");
            }
            return null;
        }
        /// <summary>
        /// Converts a 1-based column index to letters in bijective base 26: 1→A, 26→Z. For 28, the
        /// modulo (27%26=1) gives B, the dividend becomes (28-1)/26=1, then modulo 0 gives A, so
        /// the result is AB. Zero or a negative index yields an empty string.
        /// </summary>
        private static string GetColumnName(int columnIndex)
        {
            int dividend = columnIndex;
            string columnName = String.Empty;
            int modulo;

            while (dividend > 0)
            {
                modulo = (dividend - 1) % 26;
                columnName = Convert.ToChar('A' + modulo).ToString() + columnName;
                dividend = (dividend - modulo) / 26;
            }

            return columnName;
        }
        private void WriteRow(OpenXmlWriter writer, int rowNum, List<string> rowItems)
        {
            // start and end row
            List<OpenXmlAttribute> Attributesrow = new List<OpenXmlAttribute>();
            // r is the 1-based row index, and the cell references below reuse it, so rowNum must
            // match the row's position in the sheet.
            Attributesrow.Add(new OpenXmlAttribute("r", null, rowNum.ToString()));
            writer.WriteStartElement(new Row(), Attributesrow);

            for (int i = 0; i < rowItems.Count; i++)
            {
                List<OpenXmlAttribute> AttributesCell = new List<OpenXmlAttribute>();
                // t=str stores the text directly in the cell instead of in a shared string table.
                AttributesCell.Add(new OpenXmlAttribute("t", null, "str"));
                // Builds a reference such as B3 from the column letters of i+1 and the row number.
                AttributesCell.Add(new OpenXmlAttribute("r", "", String.Format("{0}{1}", GetColumnName(i + 1), rowNum)));
                writer.WriteStartElement(new Cell(), AttributesCell);
                // Null or empty values are written as a single space.
                writer.WriteElement(new CellValue(string.IsNullOrEmpty(rowItems[i]) ? " " : rowItems[i]));
                writer.WriteEndElement(); // end cell
            }
            writer.WriteEndElement(); // end row
        }
        /// <summary>
        /// Appends the label and the value's text at the same index of colu and info. A null value
        /// formats as an empty string, which WriteRow then writes as a space.
        /// </summary>
        private void addInfoToList(string key, object value)
        {
            colu.Add(key);
            info.Add(String.Format("{0}", value));
        }
    }
}
