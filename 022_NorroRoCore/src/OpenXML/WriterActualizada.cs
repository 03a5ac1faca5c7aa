/*
 * Streams policy data into an Excel workbook through forward-only OpenXmlWriter instances, one per
 * worksheet. ConfiguraDataBase must run first: it adds the workbook part and opens the Worksheet
 * and SheetData elements for TB_Incisos, and for TB_DatosGenerales and TB_Capas too when the
 * export is collective. Each Write method refills the shared colu (header) and info (value) lists
 * through addInfoToList, writes the header row on the sheet's first row, then the value row, and
 * advances that sheet's row counter. Close must run last: it closes the open elements and then
 * writes the workbook part that lists the sheets.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Wordprocessing;
using NorroRo.Common;
using NorroRo.Config;
using NorroRo.Core.CoreCommon;
using NorroRo.Database.Models.Entity;
using System.Data.Common;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Linq;


namespace NorroRo.Core.OpenXML
{
    public class WriterActualizada : IWriterData
    {
        public WriterActualizada(ILogger _logger, WriterXlsx writerXlsx)
        {
            logger = _logger;
            this.writerXlsx = writerXlsx;
        }

        private readonly ILogger logger;
        private readonly WriterXlsx writerXlsx;
        /// <summary>
        /// Each writer is created in ConfiguraDataBase and left with Worksheet and SheetData open
        /// until Close; the two collective writers stay null when colectiva is false.
        /// </summary>
        private OpenXmlWriter writer_TBIncisos;
        private OpenXmlWriter writer_TBDatosGenerales;
        private OpenXmlWriter writer_TBCapas;
        /// <summary>
        /// Scratch lists rebuilt for every row: colu holds column names and info the matching
        /// values, index for index.
        /// </summary>
        private List<string> info;
        private List<string> colu;
        /// <summary>
        /// Set by ConfiguraDataBase; Close reads it to decide whether the two collective sheets
        /// exist and which SheetId each sheet gets.
        /// </summary>
        private bool Colectiva = false;

        /// <summary>
        /// Each flag starts true and is cleared by the first write to its sheet, so the header row
        /// is taken from the columns of that first row only.
        /// </summary>
        private bool writeHeader_TBIncisos = true;
        private bool writeHeader_TBDatosGenerales = true;
        private bool writeHeader_TBCapas = true;

        private WorksheetPart workSheetPartTB_Incisos;

        private WorksheetPart workSheetPartTB_DatosGenerales;

        private WorksheetPart workSheetPartTB_Capas;

        private SpreadsheetDocument document;

        /// <summary>
        /// Next row number for each sheet, starting at 1 because spreadsheet row references are
        /// 1-based; each header or value row written advances it by one.
        /// </summary>
        private int rowNum_Capas = 1;
        private int rowNum_Generales = 1;
        private int rowNum_Inciso = 1;



        /// <summary>
        /// Must be called once, before any Write method. OpenXmlWriter.Create writes the part's
        /// content as a stream, so each sheet gets two start elements here whose ends are written
        /// in Close. Calling WriteTB_DatosGenerales or WriteTB_Capas after colectiva was false
        /// leaves their writer null.
        /// </summary>
        public void ConfiguraDataBase(bool colectiva, SpreadsheetDocument document)
        {

            this.Colectiva = colectiva;
            this.document = document;
            // The workbook part is added now so worksheet parts can hang from it; its own XML is
            // written only in Close, once every sheet part exists.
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
        /// Turns a 1-based column index into spreadsheet letters in base 26 with no zero digit.
        /// Example: 28 gives modulo 1 ("B") and dividend (28-1)/26 = 1, then modulo 0 ("A"), so
        /// "AB". For 26, modulo 25 gives "Z" and dividend (26-25)/26 = 0, so "Z". Zero or a
        /// negative index gives an empty string.
        /// </summary>
        private static string GetColumnName(int columnIndex)
        {
            int dividend = columnIndex;
            string columnName = String.Empty;
            while (dividend > 0)
            {
                int modulo = (dividend - 1) % 26;
                columnName = Convert.ToChar(65 + modulo).ToString() + columnName;
                dividend = (dividend - modulo) / 26;
            }
            return columnName;
        }


        /// <summary>
        /// Writes one row whose cells run from column A in list order, so rowItems[2] on row 5
        /// lands in C5. The cell type is "str" and the text goes in the cell's own value, with no
        /// shared string table.
        /// </summary>
        private void WriteRow(OpenXmlWriter writer, int rowNum, List<string> rowItems)
        {
            // create the row element with its attributes
            List<OpenXmlAttribute> oxa = new List<OpenXmlAttribute>();
            oxa.Add(new OpenXmlAttribute("r", null, rowNum.ToString()));
            writer.WriteStartElement(new Row(), oxa);

            // write the cells within the row
            for (int i = 0; i < rowItems.Count; i++)
            {
                // A fresh attribute list is needed for each cell, because the row's list already
                // holds the row's "r" attribute.
                oxa = new List<OpenXmlAttribute>();
                // add data type attribute - in this case inline string
                oxa.Add(new OpenXmlAttribute("t", null, "str"));

                // add the cell reference attribute
                oxa.Add(new OpenXmlAttribute("r", "",
                  $"{GetColumnName(i + 1)}{rowNum}"));

                // write the cell start element with the type and reference attributes
                writer.WriteStartElement(new Cell(), oxa);
                // write the cell value
                writer.WriteElement(new CellValue(string.IsNullOrEmpty(rowItems[i]) ? " " : rowItems[i]));
                // write the end cell element
                writer.WriteEndElement();
            }


            // write the end row element
            writer.WriteEndElement();
        }

        /// <summary>
        /// Writes the layer rows of one policy to TB_Capas. The layers are copied into a new list
        /// sorted by LimiteMaximo ascending, so the caller's collection keeps its order and layer
        /// numbers follow the limits. A mixed (AMBOS) policy gets two rows per layer, suffixed "_S"
        /// and "_H"; any other Ramo gets one row under the plain number.
        /// </summary>
        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas)
        {


            // LimiteMaximo is read later with .Value, so every layer needs it set or the write
            // throws InvalidOperationException.
            capas = capas.OrderBy(i => i.LimiteMaximo).ToList();
            if (poliza.Ramo == RAMO.AMBOS)
            {
                for (int i = 0; i < capas.Count; i++)
                {
                    // In an AGRUPADA policy the lowest layer is written as "Capa 0" with only the
                    // policy number and limit, and every other column is empty.
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0)
                    {
                        info = new List<string>();
                        colu = new List<string>();
                        addInfoToList("NumeroPoliza", poliza.NumPoliza + "_S");
                        addInfoToList("NumeroCapa", "Capa " + i);
                        addInfoToList("Retencion", "");
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        addInfoToList("Coaseguro", "");
                        addInfoToList("CP", "");
                        addInfoToList("X1", "");
                        addInfoToList("X2", "");
                        addInfoToList("FAC", "");

                        // Only the first row written to TB_Capas in the whole export emits the
                        // header; the flag keeps every later call from repeating it.
                        if (writeHeader_TBCapas) { writeHeader_TBCapas = false; WriteRow(writer_TBCapas, rowNum_Capas, colu); rowNum_Capas++; }
                        WriteRow(writer_TBCapas, rowNum_Capas, info);
                        rowNum_Capas++;
                        info = new List<string>();
                        colu = new List<string>();
                        addInfoToList("NumeroPoliza", poliza.NumPoliza + "_H");
                        addInfoToList("NumeroCapa", "Capa " + i);
                        addInfoToList("Retencion", "");
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        addInfoToList("Coaseguro", "");
                        addInfoToList("CP", "");
                        addInfoToList("X1", "");
                        addInfoToList("X2", "");
                        addInfoToList("FAC", "");
                        if (writeHeader_TBCapas) { writeHeader_TBCapas = false; WriteRow(writer_TBCapas, rowNum_Capas, colu); rowNum_Capas++; }
                        WriteRow(writer_TBCapas, rowNum_Capas, info);
                        rowNum_Capas++;

                    }
                    else
                    {
                        info = new List<string>();
                        colu = new List<string>();

                        addInfoToList("NumeroPoliza", poliza.NumPoliza + "_S");
                        // SEMIAGRUPADA layers are numbered from 1, other types by their index.
                        // Three layers of a SEMIAGRUPADA policy give Capa 1, 2, 3, while an
                        // AGRUPADA policy gives Capa 0, 1, 2.
                        addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i));
                        // Retencion is read with .Value, so any layer reaching this branch must
                        // have it set.
                        addInfoToList("Retencion", capas.ElementAt(i).Retencion.Value);
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        // Coaseguro is filled only for AGRUPADA policies, and then read with
                        // .Value, so it must be set there.
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                            addInfoToList("Coaseguro", capas.ElementAt(i).Coaseguro.Value);
                        else
                            addInfoToList("Coaseguro", "");
                        // CP, X1, X2 and FAC are optional: a null value becomes an empty cell.
                        addInfoToList("CP", capas.ElementAt(i).CP.HasValue ? capas.ElementAt(i).CP.Value : "");
                        addInfoToList("X1", capas.ElementAt(i).X1.HasValue ? capas.ElementAt(i).X1.Value : "");
                        addInfoToList("X2", capas.ElementAt(i).X2.HasValue ? capas.ElementAt(i).X2.Value : "");
                        addInfoToList("FAC", capas.ElementAt(i).FAC.HasValue ? capas.ElementAt(i).FAC.Value : "");


                        if (writeHeader_TBCapas) { writeHeader_TBCapas = false; WriteRow(writer_TBCapas, rowNum_Capas, colu); rowNum_Capas++; }
                        WriteRow(writer_TBCapas, rowNum_Capas, info);
                        rowNum_Capas++;
                        info = new List<string>();
                        colu = new List<string>();
                        // The "_H" row repeats the "_S" row's values, so both halves of a mixed
                        // policy share the same layer figures.
                        addInfoToList("NumeroPoliza", poliza.NumPoliza + "_H");
                        addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i));
                        addInfoToList("Retencion", capas.ElementAt(i).Retencion.Value);
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                            addInfoToList("Coaseguro", capas.ElementAt(i).Coaseguro.Value);
                        else
                            addInfoToList("Coaseguro", "");
                        addInfoToList("CP", capas.ElementAt(i).CP.HasValue ? capas.ElementAt(i).CP.Value : "");
                        addInfoToList("X1", capas.ElementAt(i).X1.HasValue ? capas.ElementAt(i).X1.Value : "");
                        addInfoToList("X2", capas.ElementAt(i).X2.HasValue ? capas.ElementAt(i).X2.Value : "");
                        addInfoToList("FAC", capas.ElementAt(i).FAC.HasValue ? capas.ElementAt(i).FAC.Value : "");

                        if (writeHeader_TBCapas) { writeHeader_TBCapas = false; WriteRow(writer_TBCapas, rowNum_Capas, colu); rowNum_Capas++; }
                        WriteRow(writer_TBCapas, rowNum_Capas, info);
                        rowNum_Capas++;

                    }
                }
            }
            else
            {
                for (int i = 0; i < capas.Count; i++)
                {
                    // Same layer rules as the mixed branch, written once under the unsuffixed
                    // policy number.
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0)
                    {
                        info = new List<string>();
                        colu = new List<string>();

                        addInfoToList("NumeroPoliza", poliza.NumPoliza);
                        addInfoToList("NumeroCapa", "Capa " + i);
                        addInfoToList("Retencion", "");
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        addInfoToList("Coaseguro", "");
                        addInfoToList("CP", "");
                        addInfoToList("X1", "");
                        addInfoToList("X2", "");
                        addInfoToList("FAC", "");

                        if (writeHeader_TBCapas) { writeHeader_TBCapas = false; WriteRow(writer_TBCapas, rowNum_Capas, colu); rowNum_Capas++; }
                        WriteRow(writer_TBCapas, rowNum_Capas, info);
                        rowNum_Capas++;
                    }
                    else
                    {
                        info = new List<string>();
                        colu = new List<string>();
                        addInfoToList("NumeroPoliza", poliza.NumPoliza);
                        addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i));
                        addInfoToList("Retencion", capas.ElementAt(i).Retencion.Value);
                        addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                            addInfoToList("Coaseguro", capas.ElementAt(i).Coaseguro.Value);
                        else
                            addInfoToList("Coaseguro", "");
                        addInfoToList("CP", capas.ElementAt(i).CP.HasValue ? capas.ElementAt(i).CP.Value : "");
                        addInfoToList("X1", capas.ElementAt(i).X1.HasValue ? capas.ElementAt(i).X1.Value : "");
                        addInfoToList("X2", capas.ElementAt(i).X2.HasValue ? capas.ElementAt(i).X2.Value : "");
                        addInfoToList("FAC", capas.ElementAt(i).FAC.HasValue ? capas.ElementAt(i).FAC.Value : "");


                        if (writeHeader_TBCapas) { writeHeader_TBCapas = false; WriteRow(writer_TBCapas, rowNum_Capas, colu); rowNum_Capas++; }
                        WriteRow(writer_TBCapas, rowNum_Capas, info);
                        rowNum_Capas++;
                    }
                }

            }
        }

        /// <summary>
        /// A mixed policy is split into two rows: "_S" with Ramo SISMO and "_H" with Ramo
        /// HIDRO. Any other Ramo produces one row under the plain policy number.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza)
        {
            // The lists are started before the Ramo check because both branches fill them.
            info = new List<string>();
            colu = new List<string>();
            if (poliza.Ramo == RAMO.AMBOS)
            {

                addInfoToList("NumeroPoliza", poliza.NumPoliza + "_S");
                // TipoPoliza is cast to int so its numeric code is written; Ramo below goes
                // through string interpolation without a cast.
                addInfoToList("TipoPoliza", (int)poliza.TipoPoliza);
                // The dates use a fixed pattern with a literal "T", so the text layout does not
                // depend on the current culture.
                addInfoToList("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("Ramo", RAMO.SISMO);
                // writer_TBDatosGenerales exists only when ConfiguraDataBase was given colectiva
                // true.
                if (writeHeader_TBDatosGenerales) { writeHeader_TBDatosGenerales = false; WriteRow(writer_TBDatosGenerales, rowNum_Generales, colu); rowNum_Generales++; }
                WriteRow(writer_TBDatosGenerales, rowNum_Generales, info);
                rowNum_Generales++;

                info = new List<string>();
                colu = new List<string>();

                addInfoToList("NumeroPoliza", poliza.NumPoliza + "_H");
                addInfoToList("TipoPoliza", (int)poliza.TipoPoliza);
                addInfoToList("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("Ramo", RAMO.HIDRO);
                if (writeHeader_TBDatosGenerales) { writeHeader_TBDatosGenerales = false; WriteRow(writer_TBDatosGenerales, rowNum_Generales, colu); rowNum_Generales++; }
                WriteRow(writer_TBDatosGenerales, rowNum_Generales, info);
                rowNum_Generales++;
            }
            else
            {

                addInfoToList("NumeroPoliza", poliza.NumPoliza);
                addInfoToList("TipoPoliza", (int)poliza.TipoPoliza);
                addInfoToList("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("Ramo", poliza.Ramo);
                if (writeHeader_TBDatosGenerales) { writeHeader_TBDatosGenerales = false; WriteRow(writer_TBDatosGenerales, rowNum_Generales, colu); rowNum_Generales++; }
                WriteRow(writer_TBDatosGenerales, rowNum_Generales, info);
                rowNum_Generales++;
            }

        }

        /// <summary>
        /// Writes a single general-data row for a branch chosen by the caller. The policy number
        /// gets no suffix, whatever the policy's own Ramo is.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo)
        {
            info = new List<string>();
            colu = new List<string>();
            addInfoToList("NumeroPoliza", poliza.NumPoliza);
            addInfoToList("TipoPoliza", (int)poliza.TipoPoliza);
            addInfoToList("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("Ramo", ramo);
            if (writeHeader_TBDatosGenerales) { writeHeader_TBDatosGenerales = false; WriteRow(writer_TBDatosGenerales, rowNum_Generales, colu); rowNum_Generales++; }
            WriteRow(writer_TBDatosGenerales, rowNum_Generales, info);
            rowNum_Generales++;

        }


        /// <summary>
        /// Appends a column name and its value together, keeping colu and info the same length and
        /// order. The value is formatted by string interpolation, so null becomes an empty string
        /// and numbers use the current culture's format.
        /// </summary>
        private void addInfoToList(string key, object value)
        {
            colu.Add(key);
            info.Add($"{value}");
        }

        /// <summary>
        /// Writes one insured item to TB_Incisos. The record number and policy number come from the
        /// caller, not from poliza. Which columns appear depends on the item's RAMO and the
        /// configuration, while the header is written only from the first item. An empty value is
        /// written as a blank cell, not skipped, so later columns stay in place within a row.
        /// </summary>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza)
        {

            info = new List<string>();
            colu = new List<string>();
            addInfoToList("NUM_REGISTRO", numReg);
            addInfoToList("NUM_POLIZA", numPoliza);

            addInfoToList("RAMO", inciso.RAMO);
            addInfoToList("IDENTIFICADOR", inciso.IDENTIFICADOR);
            // Only INDEPENDIENTE policies carry dates on each item; other types leave both columns
            // blank.
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                addInfoToList("FECHA_INICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("FECHA_FIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            }
            else
            {
                addInfoToList("FECHA_INICIO", "");
                addInfoToList("FECHA_FIN", "");

            }
            addInfoToList("INM_VALOR_ASEGURABLE", inciso.INM_VALOR_ASEGURABLE);
            addInfoToList("CONT_VALOR_ASEGURABLE", inciso.CONT_VALOR_ASEGURABLE);
            addInfoToList("CONSEC_VALOR_ASEGURABLE", inciso.CONSEC_VALOR_ASEGURABLE);
            addInfoToList("CONVENIO_VALOR_ASEGURABLE", inciso.CONVENIO_VALOR_ASEGURABLE);

            // PORCENTAJE_RETENCION is blank when it is null.
            if (inciso.PORCENTAJE_RETENCION.HasValue)
                addInfoToList("PORCENTAJE_RETENCION", inciso.PORCENTAJE_RETENCION.GetValueOrDefault());
            else
                addInfoToList("PORCENTAJE_RETENCION", "");

            // TIPO_PRIMER_RIESGO is written as given when present, otherwise blank.
            if (inciso.TIPO_PRIMER_RIESGO != null)
                addInfoToList("TIPO_PRIMER_RIESGO", inciso.TIPO_PRIMER_RIESGO ?? "0000");
            else
                addInfoToList("TIPO_PRIMER_RIESGO", "");

            // COMB_LIMITE_MAXIMO has no zero fallback: when it is null the cell is blank.
            if (inciso.COMB_LIMITE_MAXIMO.HasValue)
                addInfoToList("COMB_LIMITE_MAXIMO", inciso.COMB_LIMITE_MAXIMO.GetValueOrDefault());
            else
                addInfoToList("COMB_LIMITE_MAXIMO", "");

            // A missing limit becomes 0 unless TIPO_PRIMER_RIESGO is exactly "0000", in which case
            // the cell is blank. A null TIPO_PRIMER_RIESGO is not equal to "0000", so it also
            // gives 0. The same rule covers every INM, CONT, CONSEC and CONVENIO limit, deductible
            // and coinsurance below.
            if (inciso.INM_LIMITE_MAXIMO.HasValue)
                addInfoToList("INM_LIMITE_MAXIMO", inciso.INM_LIMITE_MAXIMO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("INM_LIMITE_MAXIMO", 0);
            else
                addInfoToList("INM_LIMITE_MAXIMO", "");

            if (inciso.CONT_LIMITE_MAXIMO.HasValue)
                addInfoToList("CONT_LIMITE_MAXIMO", inciso.CONT_LIMITE_MAXIMO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONT_LIMITE_MAXIMO", 0);
            else
                addInfoToList("CONT_LIMITE_MAXIMO", "");

            if (inciso.CONSEC_LIMITE_MAXIMO.HasValue)
                addInfoToList("CONSEC_LIMITE_MAXIMO", inciso.CONSEC_LIMITE_MAXIMO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONSEC_LIMITE_MAXIMO", 0);
            else
                addInfoToList("CONSEC_LIMITE_MAXIMO", "");
            if (inciso.CONVENIO_LIMITE_MAXIMO.HasValue)
                addInfoToList("CONVENIO_LIMITE_MAXIMO", inciso.CONVENIO_LIMITE_MAXIMO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONVENIO_LIMITE_MAXIMO", 0);
            else
                addInfoToList("CONVENIO_LIMITE_MAXIMO", "");

            // COMB_DEDUCIBLE, like the other COMB column, is blank when null and never falls back
            // to 0.
            if (inciso.COMB_DEDUCIBLE.HasValue)
                addInfoToList("COMB_DEDUCIBLE", inciso.COMB_DEDUCIBLE.Value);
            else
                addInfoToList("COMB_DEDUCIBLE", "");

            if (inciso.INM_DEDUCIBLE.HasValue)
                addInfoToList("INM_DEDUCIBLE", inciso.INM_DEDUCIBLE.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("INM_DEDUCIBLE", 0);
            else
                addInfoToList("INM_DEDUCIBLE", "");


            if (inciso.CONT_DEDUCIBLE.HasValue)
                addInfoToList("CONT_DEDUCIBLE", inciso.CONT_DEDUCIBLE.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONT_DEDUCIBLE", 0);
            else
                addInfoToList("CONT_DEDUCIBLE", "");
            if (inciso.CONSEC_DEDUCIBLE.HasValue)
                addInfoToList("CONSEC_DEDUCIBLE", inciso.CONSEC_DEDUCIBLE.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONSEC_DEDUCIBLE", 0);
            else
                addInfoToList("CONSEC_DEDUCIBLE", "");
            if (inciso.CONVENIO_DEDUCIBLE.HasValue)
                addInfoToList("CONVENIO_DEDUCIBLE", inciso.CONVENIO_DEDUCIBLE.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONVENIO_DEDUCIBLE", 0);
            else
                addInfoToList("CONVENIO_DEDUCIBLE", "");


            // COMB_COASEGURO is blank when null, with no zero fallback.
            if (inciso.COMB_COASEGURO.HasValue)
                addInfoToList("COMB_COASEGURO", inciso.COMB_COASEGURO.Value);
            else
                addInfoToList("COMB_COASEGURO", "");

            if (inciso.INM_COASEGURO.HasValue)
                addInfoToList("INM_COASEGURO", inciso.INM_COASEGURO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("INM_COASEGURO", 0);
            else
                addInfoToList("INM_COASEGURO", "");


            if (inciso.CONT_COASEGURO.HasValue)
                addInfoToList("CONT_COASEGURO", inciso.CONT_COASEGURO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONT_COASEGURO", 0);
            else
                addInfoToList("CONT_COASEGURO", "");
            if (inciso.CONSEC_COASEGURO.HasValue)
                addInfoToList("CONSEC_COASEGURO", inciso.CONSEC_COASEGURO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONSEC_COASEGURO", 0);
            else
                addInfoToList("CONSEC_COASEGURO", "");
            if (inciso.CONVENIO_COASEGURO.HasValue)
                addInfoToList("CONVENIO_COASEGURO", inciso.CONVENIO_COASEGURO.GetValueOrDefault());
            else if (inciso.TIPO_PRIMER_RIESGO != "0000")
                addInfoToList("CONVENIO_COASEGURO", 0);
            else
                addInfoToList("CONVENIO_COASEGURO", "");


            // CLAVE_PAIS is written as given; the location code and the coordinates are blank when
            // null.
            addInfoToList("CLAVE_PAIS", inciso.CLAVE_PAIS);
            if (inciso.CODIGO_LOCALIZACION.HasValue)
                addInfoToList("CODIGO_LOCALIZACION", inciso.CODIGO_LOCALIZACION.Value);
            else
                addInfoToList("CODIGO_LOCALIZACION", "");
            if (inciso.LONGITUD.HasValue)
                addInfoToList("LONGITUD", inciso.LONGITUD.Value);
            else
                addInfoToList("LONGITUD", "");
            if (inciso.LATITUD.HasValue)
                addInfoToList("LATITUD", inciso.LATITUD.Value);
            else
                addInfoToList("LATITUD", "");

            // For items in HIDRO or AMBOS these three columns always appear. For other
            // branches they appear only when the ASEGURADORA region is configured, and then they
            // are empty.
            if (inciso.RAMO == RAMO.HIDRO || inciso.RAMO == RAMO.AMBOS)
            {
                if (inciso.PRIMERA_LINEA_MAR.HasValue)
                    addInfoToList("PRIMERA_LINEA_MAR", inciso.PRIMERA_LINEA_MAR.Value);
                else
                    addInfoToList("PRIMERA_LINEA_MAR", "");

                if (inciso.PRIMERA_LINEA_LAGO.HasValue)
                    addInfoToList("PRIMERA_LINEA_LAGO", inciso.PRIMERA_LINEA_LAGO.Value);
                else
                    addInfoToList("PRIMERA_LINEA_LAGO", "");

                if (inciso.SOBREELEVACION_DESPLANTE.HasValue)
                    addInfoToList("SOBREELEVACION_DESPLANTE", inciso.SOBREELEVACION_DESPLANTE.Value);
                else
                    addInfoToList("SOBREELEVACION_DESPLANTE", "");
            }
            else
            {
                // REGION from the configuration is read as a collection of int codes and tested
                // for the ASEGURADORA code.
                if (ConfigManager.GetConfig().REGION.Contains((int)TipoUsoRegion.ASEGURADORA))
                {
                    addInfoToList("PRIMERA_LINEA_MAR", "");
                    addInfoToList("PRIMERA_LINEA_LAGO", "");
                    addInfoToList("SOBREELEVACION_DESPLANTE", "");
                }
            }
            // NUM_PISOS and USO_INMUEBLE are blank when null.
            if (inciso.NUM_PISOS.HasValue)
                addInfoToList("NUM_PISOS", inciso.NUM_PISOS.Value);
            else
                addInfoToList("NUM_PISOS", "");

            // TIPO_CONSTRUCCION is written as given, with no null check.
            addInfoToList("TIPO_CONSTRUCCION", inciso.TIPO_CONSTRUCCION);

            if (inciso.USO_INMUEBLE.HasValue)
                addInfoToList("USO_INMUEBLE", inciso.USO_INMUEBLE.Value);
            else
                addInfoToList("USO_INMUEBLE", "");

            addInfoToList("IRRE_PLANTA", inciso.IRRE_PLANTA.HasValue ? inciso.IRRE_PLANTA.Value : "");


            //Datos para Inciso Patrimonial Industrial
            if (inciso.RAMO == RAMO.HIDRO || inciso.RAMO == RAMO.AMBOS || ConfigManager.GetConfig().REGION.Contains((int)TipoUsoRegion.ASEGURADORA))
            {
                addInfoToList("PISO", inciso.PISO.HasValue ? inciso.PISO.Value : "");
                addInfoToList("TIPO_CUBIERTA", inciso.TIPO_CUBIERTA.HasValue ? inciso.TIPO_CUBIERTA.Value : "");
                addInfoToList("FORMA_CUBIERTA", inciso.FORMA_CUBIERTA.HasValue ? inciso.FORMA_CUBIERTA.Value : "");
                // For OBJETOS_CERCA and AZOTEA, a stored 3 is written as an empty cell, the same
                // as null.
                addInfoToList("OBJETOS_CERCA", inciso.OBJETOS_CERCA.HasValue && inciso.OBJETOS_CERCA.Value != 3 ? inciso.OBJETOS_CERCA.Value : "");
                addInfoToList("AZOTEA", inciso.AZOTEA.HasValue && inciso.AZOTEA.Value != 3 ? inciso.AZOTEA.Value : "");
                addInfoToList("TAMAÑO_CRISTAL", inciso.TAMANIO_CRISTAL.HasValue ? inciso.TAMANIO_CRISTAL.Value : "");
                addInfoToList("TIPO_VENTANAS", inciso.TIPO_VENTANAS.HasValue ? inciso.TIPO_VENTANAS.Value : "");
                addInfoToList("TIPO_DOMOS", inciso.TIPO_DOMOS.HasValue ? inciso.TIPO_DOMOS.Value : "");
                addInfoToList("SOPORTE_VENTANA", inciso.SOPORTE_VENTANA.HasValue ? inciso.SOPORTE_VENTANA.Value : "");
                addInfoToList("PORCENTAJE_CRISTAL_FACHADAS", inciso.PORCENTAJE_CRISTAL_FACHADAS.HasValue ? inciso.PORCENTAJE_CRISTAL_FACHADAS.Value : "");
                addInfoToList("PORCENTAJE_DOMOS", inciso.PORCENTAJE_DOMOS.HasValue ? inciso.PORCENTAJE_DOMOS.Value : "");
                addInfoToList("FACHADA", inciso.FACHADA.HasValue ? inciso.FACHADA.Value : "");
                addInfoToList("MUROS_CONTENCION", inciso.MUROS_CONTENCION.HasValue ? inciso.MUROS_CONTENCION.Value : "");
            }


            //Datos para Inciso Hogar
            if (inciso.RAMO == RAMO.SISMO || inciso.RAMO == RAMO.AMBOS || ConfigManager.GetConfig().REGION.Contains((int)TipoUsoRegion.ASEGURADORA))
            {
                addInfoToList("AÑO_CONSTRUCCION", inciso.ANIO_CONSTRUCCION.HasValue ? inciso.ANIO_CONSTRUCCION.Value : "");
                // COLUMNAS_CORTAS, SOBREPESO, ESQUINA, HUNDIMIENTOS, DANIOS_PREVIOS, FUE_REPARADO
                // and FUE_REFORZADO write a stored 3 as a blank cell; GOLPETEO and IRRE_ELEVACION
                // write every value they hold.
                addInfoToList("COLUMNAS_CORTAS", inciso.COLUMNAS_CORTAS.HasValue && inciso.COLUMNAS_CORTAS.Value != 3 ? inciso.COLUMNAS_CORTAS.Value : "");
                addInfoToList("SOBREPESO", inciso.SOBREPESO.HasValue && inciso.SOBREPESO.Value != 3 ? inciso.SOBREPESO.Value : "");
                addInfoToList("GOLPETEO", inciso.GOLPETEO.HasValue ? inciso.GOLPETEO.Value : "");
                addInfoToList("ESQUINA", inciso.ESQUINA.HasValue && inciso.ESQUINA.Value != 3 ? inciso.ESQUINA.Value : "");
                addInfoToList("IRRE_ELEVACION", inciso.IRRE_ELEVACION.HasValue ? inciso.IRRE_ELEVACION.Value : "");
                addInfoToList("HUNDIMIENTOS", inciso.HUNDIMIENTOS.HasValue && inciso.HUNDIMIENTOS.Value != 3 ? inciso.HUNDIMIENTOS.Value : "");
                addInfoToList("DAÑOS_PREVIOS", inciso.DANIOS_PREVIOS.HasValue && inciso.DANIOS_PREVIOS.Value != 3 ? inciso.DANIOS_PREVIOS.Value : "");
                addInfoToList("FUE_REPARADO", inciso.FUE_REPARADO.HasValue && inciso.FUE_REPARADO.Value != 3 ? inciso.FUE_REPARADO.Value : "");
                addInfoToList("FUE_REFORZADO", inciso.FUE_REFORZADO.HasValue && inciso.FUE_REFORZADO.Value != 3 ? inciso.FUE_REFORZADO.Value : "");
                addInfoToList("AÑO_REFUERZO", inciso.ANIO_REFUERZO.HasValue ? inciso.ANIO_REFUERZO.Value : "");
            }
            // The ESPECIALES setting adds eight more columns at the end of every row, whatever the
            // policy type.
            if (ConfigManager.GetConfig().ESPECIALES)
            {
                //Datos específicos para cargar archivos de Especiales tanto por Colectiva como Individual
                addInfoToList("OCUPANTES", inciso.OCUPANTES.HasValue ? inciso.OCUPANTES.Value : "");
                addInfoToList("RESERVA", inciso.RESERVA.HasValue ? inciso.RESERVA.Value : "");
                addInfoToList("CP", inciso.CP.HasValue ? inciso.CP.Value : "");
                addInfoToList("X1", inciso.X1.HasValue ? inciso.X1.Value : "");
                addInfoToList("X2", inciso.X2.HasValue ? inciso.X2.Value : "");
                addInfoToList("FAC", inciso.FAC.HasValue ? inciso.FAC.Value : "");
                addInfoToList("DANO_CONSECUENCIAL", inciso.DANO_CONSECUENCIAL.HasValue ? inciso.DANO_CONSECUENCIAL.Value : "");
                // DISASTER_CASH is written as text: 0 gives "Falso", any other value gives
                // "Verdadero", and null gives a blank cell.
                addInfoToList("DISASTER_CASH", inciso.DISASTER_CASH.HasValue ? inciso.DISASTER_CASH.Value == 0 ? "Falso" : "Verdadero" : "");
            }

            if (writeHeader_TBIncisos) { writeHeader_TBIncisos = false; WriteRow(writer_TBIncisos, rowNum_Inciso, colu); rowNum_Inciso++; }
            WriteRow(writer_TBIncisos, rowNum_Inciso, info);
            rowNum_Inciso++;
        }

        /// <summary>
        /// Must be called once, after the last row. Each sheet writer gets two end elements, one
        /// for SheetData and one for Worksheet, matching the two starts in ConfiguraDataBase. Only
        /// then is the workbook part written, because it needs the relationship id of every sheet
        /// part. The SpreadsheetDocument itself is not saved or disposed here.
        /// </summary>
        public void Close()
        {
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


            // A fresh writer fills the workbook part created in ConfiguraDataBase with the
            // Workbook and Sheets elements.
            OpenXmlWriter writer = OpenXmlWriter.Create(document.WorkbookPart);
            writer.WriteStartElement(new Workbook());
            writer.WriteStartElement(new Sheets());

            // TB_Incisos is listed first in the workbook, but in a collective export its SheetId
            // is 3, after TB_DatosGenerales (1) and TB_Capas (2); in an individual export it is 1.
            writer.WriteElement(new Sheet()
            {
                Name = "TB_Incisos",
                SheetId = Colectiva ? (UInt32)3 : (UInt32)1,
                Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_Incisos)
            });

            if (Colectiva)
            {
                writer.WriteElement(new Sheet()
                {
                    Name = "TB_DatosGenerales",
                    SheetId = (UInt32)1,
                    Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_DatosGenerales)
                });
                writer.WriteElement(new Sheet()
                {
                    Name = "TB_Capas",
                    SheetId = (UInt32)2,
                    Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_Capas)
                });
            }
            // These two end elements close Sheets and then Workbook.
            writer.WriteEndElement();
            writer.WriteEndElement();
            writer.Close();

        }

        /// <summary>
        /// Required by IWriterData; this writer takes no extra fields from the connection and does
        /// nothing here.
        /// </summary>
        public void ConfigureAdditionalFields(DbConnection dbConnection)
        {
        }
    
        // The overloads this format does not write.
        void IWriterData.WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, DbConnection dbConnection)
        {
            // Every DbConnection overload of the interface throws NotSupportedException, so
            // callers must use the public overloads without a connection.
            throw new NotSupportedException();
        }

        void IWriterData.WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        void IWriterData.WriteTB_DatosGenerales(TB_Poliza poliza, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        void IWriterData.WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// The interface's ConfiguraDataBase without a document throws; this writer needs the
        /// overload that takes a SpreadsheetDocument.
        /// </summary>
        void IWriterData.ConfiguraDataBase(bool colectiva)
        {
            throw new NotSupportedException();
        }
    }
}
