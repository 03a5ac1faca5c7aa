using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Core.CoreCommon;
using NorroRo.Database;
using NorroRo.Database.Models.Entity;
using System;
using System.Collections.Generic;
using System.Data.Common;

namespace NorroRo.Core.OpenXML
{
    public class WriterNoValuables : IWriterData
    {
        private readonly Microsoft.Extensions.Logging.ILogger logger;

        private bool Colectiva = false;
        private SpreadsheetDocument document;
        private readonly WriterXlsx writerXlsx;

        private OpenXmlWriter writer_TBIncisos;
        private OpenXmlWriter writer_TBDatosGenerales;
        private OpenXmlWriter writer_TBCapas;

        private bool writeHeader_TBIncisos = true;
        private bool writeHeader_TBDatosGenerales = true;
        private bool writeHeader_TBCapas = true;

        private int rowNum_Capas = 1;
        private int rowNum_Generales = 1;
        private int rowNum_Inciso = 1;

        private WorksheetPart workSheetPartTB_Incisos;
        private WorksheetPart workSheetPartTB_DatosGenerales;
        private WorksheetPart workSheetPartTB_Capas;
        private List<string> info;
        private List<string> colu;

        public WriterNoValuables(Microsoft.Extensions.Logging.ILogger _logger, WriterXlsx writerXlsx)
        {
            logger = _logger;
            this.writerXlsx = writerXlsx;
        }

        /// <summary>
        /// Must be called before any row is written or Close is called, because it creates the
        /// workbook part and opens the worksheet writers. The general data and layers sheets exist
        /// only when colectiva is true.
        /// </summary>
        public void ConfiguraDataBase(bool colectiva, SpreadsheetDocument document)
        {
            Colectiva = colectiva;
            this.document = document;

            document.AddWorkbookPart();
            workSheetPartTB_Incisos = document.WorkbookPart.AddNewPart<WorksheetPart>();
            writer_TBIncisos = OpenXmlWriter.Create(workSheetPartTB_Incisos);
            writer_TBIncisos.WriteStartElement(new Worksheet());
            writer_TBIncisos.WriteStartElement(new SheetData());

            if (colectiva)
            {
                workSheetPartTB_DatosGenerales = document.WorkbookPart.AddNewPart<WorksheetPart>();
                writer_TBDatosGenerales = OpenXmlWriter.Create(workSheetPartTB_DatosGenerales);
                writer_TBDatosGenerales.WriteStartElement(new Worksheet());
                writer_TBDatosGenerales.WriteStartElement(new SheetData());

                workSheetPartTB_Capas = document.WorkbookPart.AddNewPart<WorksheetPart>();
                writer_TBCapas = OpenXmlWriter.Create(workSheetPartTB_Capas);
                writer_TBCapas.WriteStartElement(new Worksheet());
                writer_TBCapas.WriteStartElement(new SheetData());
            }
        }

        /// <summary>
        /// Return column name based on index
        /// </summary>
        private static string GetColumnName(int columnIndex)
        {
            int dividend = columnIndex;
            string columnName = string.Empty;

            while (dividend > 0)
            {
                // Converts a 1-based index to spreadsheet letters: 1 gives "A", 26 gives "Z", 27
                // gives "AA", 28 gives "AB". Zero or a negative index leaves the loop unentered
                // and returns an empty name.
                int modulo = (dividend - 1) % 26;
                columnName = Convert.ToChar(65 + modulo).ToString() + columnName;
                dividend = (dividend - modulo) / 26;
            }
            return columnName;
        }

        /// <summary>
        /// Write a row of values on the worksheet
        /// </summary>
        private void WriteRow(OpenXmlWriter writer, int rowNum, List<string> rowItems)
        {
            //Writing rows and cells
            List<OpenXmlAttribute> oxa = new List<OpenXmlAttribute>();
            oxa.Add(new OpenXmlAttribute("r", null, rowNum.ToString()));
            writer.WriteStartElement(new Row(), oxa);
            //ForEach cell in the row
            for (int i = 0; i < rowItems.Count; i++)
            {
                oxa = new List<OpenXmlAttribute>();
                oxa.Add(new OpenXmlAttribute("t", null, "str"));
                // The cell reference is column letter plus row number, for example the third item
                // on row 5 becomes "C5".
                oxa.Add(new OpenXmlAttribute("r", "", $"{GetColumnName(i + 1)}{rowNum}"));

                writer.WriteStartElement(new Cell(), oxa);
                // Null or empty values are written as a single space, so every column still gets a
                // cell with a value.
                writer.WriteElement(new CellValue(string.IsNullOrEmpty(rowItems[i]) ? " " : rowItems[i]));
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        private void addInfoToList(string key, object value)
        {
            colu.Add(key);
            // The value goes through string.Format, so a null value becomes an empty string.
            info.Add(string.Format("{0}", value));
        }

        public void Close()
        {
            // Two end elements close SheetData and then Worksheet, the reverse of the order in
            // which ConfiguraDataBase opened them.
            writer_TBIncisos.WriteEndElement();
            writer_TBIncisos.WriteEndElement();
            writer_TBIncisos.Close();

            if (Colectiva)
            {
                writer_TBDatosGenerales.WriteEndElement();
                writer_TBDatosGenerales.WriteEndElement();
                writer_TBDatosGenerales.Close();

                writer_TBCapas.WriteEndElement();
                writer_TBCapas.WriteEndElement();
                writer_TBCapas.Close();
            }

            // The workbook part is written only after every worksheet writer is closed, and it
            // looks up each sheet's relationship id from its part.
            OpenXmlWriter writerWorkbook = OpenXmlWriter.Create(document.WorkbookPart);
            writerWorkbook.WriteStartElement(new Workbook());
            writerWorkbook.WriteStartElement(new Sheets());

            // On collective policies the risks sheet carries SheetId 3 while the general data and
            // layers sheets take 1 and 2; it is still written first, so it is the first tab in the
            // workbook.
            writerWorkbook.WriteElement(new Sheet() { Name = "TB_RiesgosNoValuables", SheetId = Colectiva ? 3U : 1U, Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_Incisos) });

            if (Colectiva)
            {
                writerWorkbook.WriteElement(new Sheet() { Name = "TB_DatosGenerales", SheetId = 1U, Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_DatosGenerales) });
                writerWorkbook.WriteElement(new Sheet() { Name = "TB_Capas", SheetId = 2U, Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_Capas) });
            }

            writerWorkbook.WriteEndElement();
            writerWorkbook.WriteEndElement();
            writerWorkbook.Close();
        }

        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza)
        {
            // The lists are rebuilt for every risk; colu collects the header names in the same
            // order as info collects the values.
            info = new List<string>();
            colu = new List<string>();

            addInfoToList("NUM_REGISTRO", numReg);
            addInfoToList("IDENTIFICADOR", inciso.IDENTIFICADOR);
            addInfoToList("NUM_POLIZA", numPoliza);
            // TIPO_RIESGO is filled from NUM_PISOS, DESCRIPCION from USO_INMUEBLE, SUMA_ASEGURADA
            // from INM_VALOR_ASEGURABLE and PRIMA_EMITIDA from CONT_VALOR_ASEGURABLE.
            addInfoToList("TIPO_RIESGO", inciso.NUM_PISOS);
            addInfoToList("DESCRIPCION", inciso.USO_INMUEBLE);
            // Only fleet policies get start and end dates; every other policy type gets empty
            // values, which are written as a space.
            if (poliza.TipoPoliza == TIPO_POLIZA.RNV)
            {
                addInfoToList("FECHA_INICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("FECHA_FIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            }
            else
            {
                addInfoToList("FECHA_INICIO", "");
                addInfoToList("FECHA_FIN", "");
            }
            addInfoToList("SUMA_ASEGURADA", inciso.INM_VALOR_ASEGURABLE);
            addInfoToList("PRIMA_EMITIDA", inciso.CONT_VALOR_ASEGURABLE);
            addInfoToList("FACTOR_RETENCION", inciso.PORCENTAJE_RETENCION);

            // The header row is written once, before the first risk, taking row 1 and pushing the
            // first data row to 2.
            if (writeHeader_TBIncisos)
            {
                writeHeader_TBIncisos = false;
                WriteRow(writer_TBIncisos, rowNum_Inciso, colu);
                rowNum_Inciso++;
            }
            WriteRow(writer_TBIncisos, rowNum_Inciso, info);
            rowNum_Inciso++;
        }

        public void ConfigureAdditionalFields(DbConnection dbConnection)
        {
        }
    }
}
