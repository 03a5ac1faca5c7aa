/*
 * Streams policy, layer and item data from TB_Poliza, TB_Capa and TB_Inciso entities into an xlsx
 * workbook, one row of text cells at a time, through forward-only OpenXmlWriter instances.
 * ConfiguraDataBase must run first: it creates the workbook part and opens the TB_Incisos sheet,
 * plus TB_DatosGenerales and TB_Capas when the output is collective. Each public Write method
 * fills the shared info and colu lists through addInfoToList, writes colu as a header row the
 * first time its sheet receives data, then writes info through WriteRow and advances that sheet's
 * row counter. Close must run last: it ends every open sheet and only then writes the workbook
 * part that lists the sheets.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Core.CoreCommon;
using NorroRo.Database.Models.Entity;
using Cell = DocumentFormat.OpenXml.Spreadsheet.Cell;
using Row = DocumentFormat.OpenXml.Spreadsheet.Row;

namespace NorroRo.Core.OpenXML
{
    public class WriterRegulatoriaSismo : IWriterData
    {
        
        
        private readonly ILogger logger;

       private readonly WriterXlsx writerXlsx;
        /// <summary>
        /// One forward-only writer per sheet. The TB_DatosGenerales and TB_Capas writers stay null
        /// unless ConfiguraDataBase was called with colectiva true, so WriteTB_DatosGenerales and
        /// WriteTB_Capas need that setup.
        /// </summary>
        private OpenXmlWriter writer_TBIncisos;
        private OpenXmlWriter writer_TBDatosGenerales;
        private OpenXmlWriter writer_TBCapas;

        /// <summary>
        /// The parts are kept so that Close can look up their relationship ids when it builds the
        /// workbook's sheet list.
        /// </summary>
        private WorksheetPart workSheetPartTB_Incisos;
        private WorksheetPart workSheetPartTB_DatosGenerales;
        private WorksheetPart workSheetPartTB_Capas;



        /// <summary>
        /// Held only so that Close can write the workbook part. Close does not save or dispose the
        /// document.
        /// </summary>
        private SpreadsheetDocument document;
        /// <summary>
        /// Scratch lists for the row being built: info holds cell values and colu the matching
        /// column names at the same index. Every Write method replaces them and then reads them, so
        /// calls on one instance must not overlap.
        /// </summary>
        private List<string> info;
        private List<string> colu;
        /// <summary>
        /// Set by ConfiguraDataBase. Close reads it to decide which writers to end and which sheets
        /// to list.
        /// </summary>
        private bool Colectiva = false;

        /// <summary>
        /// Each flag starts true and is cleared after its sheet's header row is written. This holds
        /// across calls, so only the first row written to a sheet gets a header before it.
        /// </summary>
        private bool writeHeader_TBIncisos = true;
        private bool writeHeader_TBDatosGenerales = true;
        private bool writeHeader_TBCapas = true;

        /// <summary>
        /// The 1-based Excel row number that the next row of each sheet will carry. It goes up once
        /// for the header and once for each data row.
        /// </summary>
        private int rowNum_Capas = 1;
        private int rowNum_Generales = 1;
        private int rowNum_Inciso = 1;
        public WriterRegulatoriaSismo(ILogger _logger,WriterXlsx writerXlsx)
        {
            logger = _logger;
            this.writerXlsx = writerXlsx;
        }

        /// <summary>
        /// Must be called before any Write method. It opens the root elements that WriteRow nests
        /// rows inside. The workbook part gets its content only in Close, once every sheet part
        /// exists.
        /// </summary>
        public void ConfiguraDataBase(bool colectiva,SpreadsheetDocument document)
        {
            Colectiva = colectiva;
            this.document = document;
            this.document.AddWorkbookPart();
            workSheetPartTB_Incisos = this.document.WorkbookPart.AddNewPart<WorksheetPart>();
            this.writer_TBIncisos = OpenXmlWriter.Create(workSheetPartTB_Incisos);
            // Worksheet and SheetData are opened here and left open while rows stream in. Close
            // ends them in reverse order.
            writer_TBIncisos.WriteStartElement(new Worksheet());
            writer_TBIncisos.WriteStartElement(new SheetData());
            // TB_DatosGenerales and TB_Capas exist only for collective output. Otherwise their
            // parts and writers remain null.
            if (colectiva)
            {
                workSheetPartTB_DatosGenerales = this.document.WorkbookPart.AddNewPart<WorksheetPart>();
                this.writer_TBDatosGenerales = OpenXmlWriter.Create(workSheetPartTB_DatosGenerales);
                writer_TBDatosGenerales.WriteStartElement(new Worksheet());
                writer_TBDatosGenerales.WriteStartElement(new SheetData());

                workSheetPartTB_Capas = this.document.WorkbookPart.AddNewPart<WorksheetPart>();
                this.writer_TBCapas = OpenXmlWriter.Create(workSheetPartTB_Capas);
                writer_TBCapas.WriteStartElement(new Worksheet());
                writer_TBCapas.WriteStartElement(new SheetData());
            }
            
           
        }
        
    

        

        /// <summary>
        /// Turns a 1-based column index into its Excel letters, using base 26 with no zero digit. A
        /// value of 0 or less gives an empty string.
        /// </summary>
        private static  string GetColumnName(int columnIndex)
        {
            int dividend = columnIndex;
            var columnName = string.Empty;

            while (dividend > 0)
            {
                // The -1 shifts to 0-based, so 26 maps to "Z" rather than carrying. For 28: modulo
                // 1 gives 'B', and dividend (28-1)/26 = 1 then gives 'A', so the result is "AB".
                // For 26: modulo 25 gives 'Z', and (26-25)/26 = 0 ends the loop.
                var modulo = (dividend - 1) % 26;
                columnName = Convert.ToChar(65 + modulo).ToString() + columnName;
                dividend = ((dividend - modulo) / 26);
            }
            return columnName;
        }

        /// <summary>
        /// Writes one complete row element into the given sheet writer. It has one text cell per
        /// list item, in list order from column A. The caller must pass the rowNum that matches the
        /// sheet's counter.
        /// </summary>
        private void WriteRow(OpenXmlWriter writer,int rowNum, List<string> rowItems)
        {
            List<OpenXmlAttribute> oxa = new List<OpenXmlAttribute>();
            // The explicit "r" reference gives the row its number. The row numbers come from the
            // per-sheet counters.
            oxa.Add(new OpenXmlAttribute("r", null, string.Format("{0}", rowNum)));
            writer.WriteStartElement(new Row(), oxa);
            for (int i = 0; i < rowItems.Count; i++)
            {
                oxa = new List<OpenXmlAttribute>();
                // Every cell is typed "str", so numbers and dates arrive in the sheet as text,
                // exactly as string.Format produced them.
                oxa.Add(new OpenXmlAttribute("t", null, "str"));
                // The cell reference joins the column letters with the row number. The third item
                // of row 5 becomes "C5".
                oxa.Add(new OpenXmlAttribute("r", "", string.Format("{0}{1}", GetColumnName(i + 1), rowNum)));
                writer.WriteStartElement(new Cell(), oxa);
                // Empty or null values are written as a single space, so a blank field still
                // produces a cell with a value.
                writer.WriteElement(new CellValue(string.IsNullOrEmpty(rowItems[i]) ? " " : rowItems[i]));

                writer.WriteEndElement();
            }

            writer.WriteEndElement();
        }


        /// <summary>
        /// Writes one row per layer, or two per layer for the combined Ramo, suffixed "_S" and "_H"
        /// with identical layer data. Layers are sorted by LimiteMaximo ascending first, so the
        /// "Capa" numbers follow limit order, not input order. LimiteMaximo, Retencion and, for
        /// AGRUPADA, Coaseguro are read with .Value, which throws InvalidOperationException on null.
        /// A null capas throws; an empty one writes nothing, not even the header.
        /// </summary>
        public void WriteTB_Capas(TB_Poliza poliza,System.Collections.Generic.ICollection<TB_Capa> capas)
        {
            
                // Reassigning the parameter leaves the caller's collection unchanged. ToList makes
                // ElementAt an indexed lookup. A null LimiteMaximo sorts first and then throws at
                // .Value.
                capas = capas.OrderBy(i => i.LimiteMaximo).ToList();
                // For the combined Ramo, each layer is written twice in a row, first with the "_S"
                // suffix and then with "_H". Both rows have the same column order, so the shared
                // header fits both.
                if (poliza.Ramo == RAMO.AMBOS)
                {
                    for (int j = 0; j < capas.Count; j++)
                    {
                        // In an AGRUPADA policy the lowest layer is written as "Capa 0" with blank
                        // Retencion and Coaseguro. Only its limit is reported, and its own
                        // Retencion and Coaseguro are never read.
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && j == 0)
                        {
                            info = new List<string>();
                            colu = new List<string>();
                            addInfoToList("NumeroPoliza", poliza.NumPoliza + "_S");
                            addInfoToList("NumeroCapa", "Capa " + j);
                            addInfoToList("Retencion", "");
                            addInfoToList("LimiteMaximo", capas.ElementAt(j).LimiteMaximo.Value);
                            addInfoToList("Coaseguro", "");
                            // This check sits inside each row block because the flag is per
                            // instance, not per call. Whichever block writes first emits the
                            // header from its own colu, and every block uses the same five names
                            // in the same order.
                            if (writeHeader_TBCapas)
                            {

                                writeHeader_TBCapas = false;


                                WriteRow(writer_TBCapas, rowNum_Capas, colu);
                                rowNum_Capas++;
                            }

                            WriteRow(writer_TBCapas, rowNum_Capas, info);
                            rowNum_Capas++;

                            info = new List<string>();
                            colu = new List<string>();
                            addInfoToList("NumeroPoliza", poliza.NumPoliza + "_H");
                            addInfoToList("NumeroCapa", "Capa " + j);
                            addInfoToList("Retencion", "");
                            addInfoToList("LimiteMaximo", capas.ElementAt(j).LimiteMaximo.Value);
                            addInfoToList("Coaseguro", "");
                            if (writeHeader_TBCapas)
                            {

                                writeHeader_TBCapas = false;


                                WriteRow(writer_TBCapas, rowNum_Capas, colu);
                                rowNum_Capas++;
                            }

                            WriteRow(writer_TBCapas, rowNum_Capas, info);
                            rowNum_Capas++;
                        }
                        else
                        {
                            info = new List<string>();
                            colu = new List<string>();
                            addInfoToList("NumeroPoliza", poliza.NumPoliza + "_S");
                            // SEMIAGRUPADA numbers layers from 1, other types from 0. Three
                            // layers give "Capa 1..3" under SEMIAGRUPADA and "Capa 0..2" under
                            // AGRUPADA.
                            addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? j + 1 : j));
                            // Retencion is read with .Value here, so a null Retencion throws on
                            // any layer except an AGRUPADA layer 0.
                            addInfoToList("Retencion", capas.ElementAt(j).Retencion.Value);
                            addInfoToList("LimiteMaximo", capas.ElementAt(j).LimiteMaximo.Value);
                            // Coinsurance is reported only for AGRUPADA layers; other types leave
                            // the column blank.
                            if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                                addInfoToList("Coaseguro", capas.ElementAt(j).Coaseguro.Value);
                            else
                                addInfoToList("Coaseguro", "");
                            if (writeHeader_TBCapas)
                            {

                                writeHeader_TBCapas = false;


                                WriteRow(writer_TBCapas, rowNum_Capas, colu);
                                rowNum_Capas++;
                            }

                            WriteRow(writer_TBCapas, rowNum_Capas, info);
                            rowNum_Capas++;

                            info = new List<string>();
                            colu = new List<string>();
                            addInfoToList("NumeroPoliza", poliza.NumPoliza + "_H");
                            addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? j + 1 : j));
                            addInfoToList("Retencion", capas.ElementAt(j).Retencion.Value);
                            addInfoToList("LimiteMaximo", capas.ElementAt(j).LimiteMaximo.Value);
                            if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                                addInfoToList("Coaseguro", capas.ElementAt(j).Coaseguro.Value);
                            else
                                addInfoToList("Coaseguro", "");
                            if (writeHeader_TBCapas)
                            {

                                writeHeader_TBCapas = false;


                                WriteRow(writer_TBCapas, rowNum_Capas, colu);
                                rowNum_Capas++;
                            }

                            WriteRow(writer_TBCapas, rowNum_Capas, info);
                            rowNum_Capas++;
                        }

                    }
                }
                else
                {
                    // Any other Ramo writes one row per layer, with NumPoliza unchanged. The
                    // numbering and the AGRUPADA layer-0 rules match the combined branch.
                    for (int j = 0; j < capas.Count; j++)
                    {
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && j == 0)
                        {
                            info = new List<string>();
                            colu = new List<string>();
                            addInfoToList("NumeroPoliza", poliza.NumPoliza);
                            addInfoToList("NumeroCapa", "Capa " + j);
                            addInfoToList("Retencion", "");
                            addInfoToList("LimiteMaximo", capas.ElementAt(j).LimiteMaximo.Value);
                            addInfoToList("Coaseguro", "");
                            if (writeHeader_TBCapas)
                            {

                                writeHeader_TBCapas = false;


                                WriteRow(writer_TBCapas, rowNum_Capas, colu);
                                rowNum_Capas++;
                            }

                            WriteRow(writer_TBCapas, rowNum_Capas, info);
                            rowNum_Capas++;
                        }
                        else
                        {
                            info = new List<string>();
                            colu = new List<string>();
                            addInfoToList("NumeroPoliza", poliza.NumPoliza);
                            addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? j + 1 : j));
                            addInfoToList("Retencion", capas.ElementAt(j).Retencion.Value);
                            addInfoToList("LimiteMaximo", capas.ElementAt(j).LimiteMaximo.Value);
                            if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                                addInfoToList("Coaseguro", capas.ElementAt(j).Coaseguro.Value);
                            else
                                addInfoToList("Coaseguro", "");
                            if (writeHeader_TBCapas)
                            {

                                writeHeader_TBCapas = false;


                                WriteRow(writer_TBCapas, rowNum_Capas, colu);
                                rowNum_Capas++;
                            }

                            WriteRow(writer_TBCapas, rowNum_Capas, info);
                            rowNum_Capas++;
                        }
                    }
                }

                
            
        }

        /// <summary>
        /// Writes one general-data row for a policy, or two for the combined Ramo. It shares its
        /// header flag and row counter with the overload that takes a RAMO.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza)
        {
            
                info = new List<string>();
                colu = new List<string>();
                // The combined Ramo becomes an "_S" row tagged RAMO.SISMO followed by an "_H" row
                // tagged RAMO.HIDRO. This matches the suffixes WriteTB_Capas uses for the same
                // policy.
                if (poliza.Ramo == RAMO.AMBOS)
                {
                    addInfoToList("NumeroPoliza", poliza.NumPoliza + "_S");
                    // The cast writes TipoPoliza as its numeric value. Ramo is written through
                    // string.Format, so it appears as the enum member's name.
                    addInfoToList("TipoPoliza", (int)poliza.TipoPoliza);
                    // The custom pattern gives a fixed-width date and time with a literal 'T'
                    // between them. The same pattern is used in every sheet.
                    addInfoToList("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                    addInfoToList("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                    addInfoToList("Ramo", RAMO.SISMO);
                    if (writeHeader_TBDatosGenerales)
                    {

                        writeHeader_TBDatosGenerales = false;


                        WriteRow(writer_TBDatosGenerales, rowNum_Generales, colu);
                        rowNum_Generales++;
                    }

                    WriteRow(writer_TBDatosGenerales, rowNum_Generales, info);
                    rowNum_Generales++;

                    info = new List<string>();
                    colu = new List<string>();
                    addInfoToList("NumeroPoliza", poliza.NumPoliza + "_H");
                    addInfoToList("TipoPoliza", (int)poliza.TipoPoliza);
                    addInfoToList("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                    addInfoToList("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                    addInfoToList("Ramo", RAMO.HIDRO);
                    if (writeHeader_TBDatosGenerales)
                    {

                        writeHeader_TBDatosGenerales = false;


                        WriteRow(writer_TBDatosGenerales, rowNum_Generales, colu);
                        rowNum_Generales++;
                    }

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
                    if (writeHeader_TBDatosGenerales)
                    {

                        writeHeader_TBDatosGenerales = false;


                        WriteRow(writer_TBDatosGenerales, rowNum_Generales, colu);
                        rowNum_Generales++;
                    }

                    WriteRow(writer_TBDatosGenerales, rowNum_Generales, info);
                    rowNum_Generales++;
                }
               
            
        }

        /// <summary>
        /// Writes a single row for a caller-chosen Ramo, with NumPoliza unchanged and no suffix.
        /// Its column order matches the other overload, so rows from both can share one header in
        /// the same sheet.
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
                if (writeHeader_TBDatosGenerales)
                {

                    writeHeader_TBDatosGenerales = false;


                    WriteRow(writer_TBDatosGenerales, rowNum_Generales, colu);
                    rowNum_Generales++;
                }

                WriteRow(writer_TBDatosGenerales, rowNum_Generales, info);
                rowNum_Generales++;
            
        }



        /// <summary>
        /// Keeps colu and info index-aligned: the key becomes the header text and the value its
        /// cell. string.Format turns a null value into an empty string, which WriteRow then writes
        /// as a space. Numbers are formatted with the current culture.
        /// </summary>
        private void addInfoToList(string key, object value)
        {
            colu.Add(key);
            info.Add(string.Format("{0}", value));
        }
        /// <summary>
        /// Writes one item row. The policy number and the register number come from the caller, and
        /// poliza supplies only the two dates. Only the shared writer for TB_Incisos is used, so it
        /// works for both collective and non-collective output.
        /// </summary>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso,int numReg, string numPoliza)
        {
            
                info = new List<string>();
                colu = new List<string>();
                addInfoToList("NUM_REGISTRO", numReg);
                addInfoToList("NUM_POLIZA", numPoliza);
                addInfoToList("RAMO", inciso.RAMO);
                addInfoToList("IDENTIFICADOR", inciso.IDENTIFICADOR);
                addInfoToList("FECHA_INICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("FECHA_FIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("INM_VALOR_ASEGURABLE", inciso.INM_VALOR_ASEGURABLE);
                addInfoToList("CONT_VALOR_ASEGURABLE", inciso.CONT_VALOR_ASEGURABLE);
                addInfoToList("CONSEC_VALOR_ASEGURABLE", inciso.CONSEC_VALOR_ASEGURABLE);
                addInfoToList("CONVENIO_VALOR_ASEGURABLE", inciso.CONVENIO_VALOR_ASEGURABLE);
                // A null percentage is written as a blank cell, not as zero.
                if (inciso.PORCENTAJE_RETENCION != null)
                    addInfoToList("PORCENTAJE_RETENCION", inciso.PORCENTAJE_RETENCION.GetValueOrDefault());
                else
                    addInfoToList("PORCENTAJE_RETENCION", "");

                // TIPO_PRIMER_RIESGO is written as its value when set and as a blank when null.
                if (inciso.TIPO_PRIMER_RIESGO != null)
                    addInfoToList("TIPO_PRIMER_RIESGO", inciso.TIPO_PRIMER_RIESGO == null ? "0000" : inciso.TIPO_PRIMER_RIESGO);
                else
                    addInfoToList("TIPO_PRIMER_RIESGO", "");

                if (inciso.COMB_LIMITE_MAXIMO != null)
                    addInfoToList("COMB_LIMITE_MAXIMO", inciso.COMB_LIMITE_MAXIMO.GetValueOrDefault());
                else
                    addInfoToList("COMB_LIMITE_MAXIMO", "");

                // Rule for the INM, CONT, CONSEC and CONVENIO limit, deductible and coinsurance
                // columns: a null value is written as 0 unless TIPO_PRIMER_RIESGO is exactly
                // "0000", which leaves the cell blank. A null TIPO_PRIMER_RIESGO is not "0000", so
                // those nulls become 0.
                if (inciso.INM_LIMITE_MAXIMO != null)
                    addInfoToList("INM_LIMITE_MAXIMO", inciso.INM_LIMITE_MAXIMO.GetValueOrDefault());
                else
                    if (inciso.TIPO_PRIMER_RIESGO != "0000")
                        addInfoToList("INM_LIMITE_MAXIMO", 0);
                    else
                        addInfoToList("INM_LIMITE_MAXIMO", "");

                if (inciso.CONT_LIMITE_MAXIMO != null)
                    addInfoToList("CONT_LIMITE_MAXIMO", inciso.CONT_LIMITE_MAXIMO.GetValueOrDefault());
                else
                    if (inciso.TIPO_PRIMER_RIESGO != "0000")
                        addInfoToList("CONT_LIMITE_MAXIMO", 0);
                    else
                        addInfoToList("CONT_LIMITE_MAXIMO", "");


                if (inciso.CONSEC_LIMITE_MAXIMO != null)
                    addInfoToList("CONSEC_LIMITE_MAXIMO", inciso.CONSEC_LIMITE_MAXIMO.GetValueOrDefault());
                else
                    if (inciso.TIPO_PRIMER_RIESGO != "0000")
                        addInfoToList("CONSEC_LIMITE_MAXIMO", 0);
                    else
                        addInfoToList("CONSEC_LIMITE_MAXIMO", "");

                if (inciso.CONVENIO_LIMITE_MAXIMO != null)
                    addInfoToList("CONVENIO_LIMITE_MAXIMO", inciso.CONVENIO_LIMITE_MAXIMO.GetValueOrDefault());
                else
                    if (inciso.TIPO_PRIMER_RIESGO != "0000")
                        addInfoToList("CONVENIO_LIMITE_MAXIMO", 0);
                    else
                        addInfoToList("CONVENIO_LIMITE_MAXIMO", "");

                // The COMB columns have no zero fallback: a null is always blank, whatever
                // TIPO_PRIMER_RIESGO holds.
                if (inciso.COMB_DEDUCIBLE != null)
                    addInfoToList("COMB_DEDUCIBLE", inciso.COMB_DEDUCIBLE.Value);
                else
                    addInfoToList("COMB_DEDUCIBLE", "");

                if (inciso.INM_DEDUCIBLE != null)
                    addInfoToList("INM_DEDUCIBLE", inciso.INM_DEDUCIBLE.GetValueOrDefault());
                else
                    if (inciso.TIPO_PRIMER_RIESGO != "0000")
                        addInfoToList("INM_DEDUCIBLE", 0);
                    else
                        addInfoToList("INM_DEDUCIBLE", "");


                if (inciso.CONT_DEDUCIBLE != null)
                    addInfoToList("CONT_DEDUCIBLE", inciso.CONT_DEDUCIBLE.GetValueOrDefault());
                else
                    if (inciso.TIPO_PRIMER_RIESGO != "0000")
                        addInfoToList("CONT_DEDUCIBLE", 0);
                    else
                        addInfoToList("CONT_DEDUCIBLE", "");

                if (inciso.CONSEC_DEDUCIBLE != null)
                    addInfoToList("CONSEC_DEDUCIBLE", inciso.CONSEC_DEDUCIBLE.GetValueOrDefault());
                else
                    if (inciso.TIPO_PRIMER_RIESGO != "0000")
                        addInfoToList("CONSEC_DEDUCIBLE", 0);
                    else
                        addInfoToList("CONSEC_DEDUCIBLE", "");

                if (inciso.CONVENIO_DEDUCIBLE != null)
                    addInfoToList("CONVENIO_DEDUCIBLE", inciso.CONVENIO_DEDUCIBLE.GetValueOrDefault());
                else
                    if (inciso.TIPO_PRIMER_RIESGO != "0000")
                        addInfoToList("CONVENIO_DEDUCIBLE", 0);
                    else
                        addInfoToList("CONVENIO_DEDUCIBLE", "");


                if (inciso.COMB_COASEGURO != null)
                    addInfoToList("COMB_COASEGURO", inciso.COMB_COASEGURO.Value);
                else
                    addInfoToList("COMB_COASEGURO", "");

                if (inciso.INM_COASEGURO != null)
                    addInfoToList("INM_COASEGURO", inciso.INM_COASEGURO.GetValueOrDefault());
                else
                    if (inciso.TIPO_PRIMER_RIESGO != "0000")
                        addInfoToList("INM_COASEGURO", 0);
                    else
                        addInfoToList("INM_COASEGURO", "");

                if (inciso.CONT_COASEGURO != null)
                    addInfoToList("CONT_COASEGURO", inciso.CONT_COASEGURO.GetValueOrDefault());
                else
                    if (inciso.TIPO_PRIMER_RIESGO != "0000")
                        addInfoToList("CONT_COASEGURO", 0);
                    else
                        addInfoToList("CONT_COASEGURO", "");

                if (inciso.CONSEC_COASEGURO != null)
                    addInfoToList("CONSEC_COASEGURO", inciso.CONSEC_COASEGURO.GetValueOrDefault());
                else
                    if (inciso.TIPO_PRIMER_RIESGO != "0000")
                        addInfoToList("CONSEC_COASEGURO", 0);
                    else
                        addInfoToList("CONSEC_COASEGURO", "");

                if (inciso.CONVENIO_COASEGURO != null)
                    addInfoToList("CONVENIO_COASEGURO", inciso.CONVENIO_COASEGURO.GetValueOrDefault());
                else
                    if (inciso.TIPO_PRIMER_RIESGO != "0000")
                        addInfoToList("CONVENIO_COASEGURO", 0);
                    else
                        addInfoToList("CONVENIO_COASEGURO", "");

                // CLAVE_PAIS is written as it stands. A null becomes an empty string and then a
                // space.
                addInfoToList("CLAVE_PAIS", inciso.CLAVE_PAIS);

                if (inciso.CODIGO_LOCALIZACION.HasValue)
                    addInfoToList("CODIGO_LOCALIZACION", inciso.CODIGO_LOCALIZACION.Value);
                else
                    addInfoToList("CODIGO_LOCALIZACION", "");

                // LONGITUD and LATITUD go through string.Format, so the decimal separator follows
                // the current culture.
                if (inciso.LONGITUD.HasValue)
                    addInfoToList("LONGITUD", inciso.LONGITUD.Value);
                else
                    addInfoToList("LONGITUD", "");

                if (inciso.LATITUD.HasValue)
                    addInfoToList("LATITUD", inciso.LATITUD.Value);
                else
                    addInfoToList("LATITUD", "");
                if (inciso.NUM_PISOS.HasValue)
                    addInfoToList("NUM_PISOS", inciso.NUM_PISOS.Value);
                else
                    addInfoToList("NUM_PISOS", "");

                // The CLASE_SISMO column is filled from the TIPO_CONSTRUCCION property, so the
                // header and the property names differ here.
                addInfoToList("CLASE_SISMO", inciso.TIPO_CONSTRUCCION);

                if (inciso.USO_INMUEBLE != null)
                    addInfoToList("USO_INMUEBLE", inciso.USO_INMUEBLE.Value);
                else
                    addInfoToList("USO_INMUEBLE", "");

                // The (object) cast gives the conditional a common type between the value and the
                // empty string.
                addInfoToList("IRRE_PLANTA", inciso.IRRE_PLANTA != null ? (object)inciso.IRRE_PLANTA.Value : "");

                // The header texts AÑO_CONSTRUCCION, DAÑOS_PREVIOS and AÑO_REFUERZO contain Ñ,
                // although the properties they come from do not.
                addInfoToList("AÑO_CONSTRUCCION",
                    inciso.ANIO_CONSTRUCCION != null ? (object)inciso.ANIO_CONSTRUCCION.Value : "");

                // For COLUMNAS_CORTAS, SOBREPESO, ESQUINA, HUNDIMIENTOS, DAÑOS_PREVIOS,
                // FUE_REPARADO and FUE_REFORZADO, a stored 3 is written as a blank, just like
                // null. Any other value is written as its number.
                addInfoToList("COLUMNAS_CORTAS",
                    inciso.COLUMNAS_CORTAS == null || inciso.COLUMNAS_CORTAS.Value == 3
                        ? ""
                        : (object)inciso.COLUMNAS_CORTAS.Value);

                addInfoToList("SOBREPESO",
                    inciso.SOBREPESO == null || inciso.SOBREPESO.Value == 3 ? "" : (object)inciso.SOBREPESO.Value);


                // GOLPETEO, IRRE_PLANTA and IRRE_ELEVACION have no special case for 3: only null
                // becomes blank.
                addInfoToList("GOLPETEO", inciso.GOLPETEO != null ? (object)inciso.GOLPETEO.Value : "");


                addInfoToList("ESQUINA", inciso.ESQUINA == null || inciso.ESQUINA.Value == 3 ? "" : (object)inciso.ESQUINA.Value);

                addInfoToList("IRRE_ELEVACION", inciso.IRRE_ELEVACION != null ? (object)inciso.IRRE_ELEVACION.Value : "");

                addInfoToList("HUNDIMIENTOS",
                    inciso.HUNDIMIENTOS == null || inciso.HUNDIMIENTOS.Value == 3 ? "" : (object)inciso.HUNDIMIENTOS.Value);

                addInfoToList("DAÑOS_PREVIOS",
                    inciso.DANIOS_PREVIOS == null || inciso.DANIOS_PREVIOS.Value == 3
                        ? ""
                        : (object)inciso.DANIOS_PREVIOS.Value);


                addInfoToList("FUE_REPARADO",
                    inciso.FUE_REPARADO == null || inciso.FUE_REPARADO.Value == 3 ? "" : (object)inciso.FUE_REPARADO.Value);

                addInfoToList("FUE_REFORZADO",
                    inciso.FUE_REFORZADO == null || inciso.FUE_REFORZADO.Value == 3 ? "" : (object)inciso.FUE_REFORZADO.Value);

                addInfoToList("AÑO_REFUERZO", inciso.ANIO_REFUERZO != null ? (object)inciso.ANIO_REFUERZO.Value : "");

                // RESERVA is the one column where null or 3 becomes "0" rather than a blank.
                addInfoToList("RESERVA", inciso.RESERVA == null || inciso.RESERVA.Value == 3 ? "0" : (object)inciso.RESERVA.Value);

                // The header is built from this call's colu. Every call adds the same keys in the
                // same order, so it fits all later rows.
                if (writeHeader_TBIncisos)
                {

                    writeHeader_TBIncisos = false;


                    WriteRow(writer_TBIncisos, rowNum_Inciso, colu);
                    rowNum_Inciso++;
                }

                WriteRow(writer_TBIncisos, rowNum_Inciso, info);
                rowNum_Inciso++;
            
        }


        /// <summary>
        /// Must be the last call. Ending and closing each sheet writer before the workbook part is
        /// written completes each sheet part before it is listed.
        /// </summary>
        public void Close()
        {
            // The first end closes SheetData and the second closes Worksheet, matching the two
            // starts in ConfiguraDataBase.
            writer_TBIncisos.WriteEndElement();
            writer_TBIncisos.WriteEndElement();
            writer_TBIncisos.Close();
            // The extra writers exist only for collective output, so they are ended only under the
            // same flag.
            if (Colectiva)
            {
                writer_TBDatosGenerales.WriteEndElement();
                writer_TBDatosGenerales.WriteEndElement();
                writer_TBDatosGenerales.Close();
                writer_TBCapas.WriteEndElement();
                writer_TBCapas.WriteEndElement();
                writer_TBCapas.Close();
            }


            // Writes the workbook part with a new writer. This happens only here, once every sheet
            // part exists.
            OpenXmlWriter writer_Root = OpenXmlWriter.Create(document.WorkbookPart);
            writer_Root.WriteStartElement(new Workbook());

            writer_Root.WriteStartElement(new Sheets());

            // The order of Sheet entries sets the tab order, so TB_Incisos comes first. It gets
            // SheetId 3 when collective, because the other two sheets take ids 1 and 2, and
            // SheetId 1 otherwise. Id is the relationship id that links the entry to its part.
            writer_Root.WriteElement(new Sheet
            {
                Name = "TB_Incisos",
                SheetId = Colectiva ? (UInt32Value)3u : (UInt32Value)1u,
                Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_Incisos)
            });
            if (Colectiva)
            {
                writer_Root.WriteElement(new Sheet
                {
                    Name = "TB_DatosGenerales",
                    SheetId = (UInt32Value)1u,
                    Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_DatosGenerales)
                });
                writer_Root.WriteElement(new Sheet
                {
                    Name = "TB_Capas",
                    SheetId = (UInt32Value)2u,
                    Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_Capas)
                });
            }

            // These close Sheets and then Workbook, in reverse of how they were opened.
            writer_Root.WriteEndElement();
            writer_Root.WriteEndElement();
            writer_Root.Close();
        }


        /// <summary>
        /// Has no effect for this format, so callers can invoke it without changing any state.
        /// </summary>
        public void ConfigureAdditionalFields(DbConnection dbConnection)
        {
        }
    
        // The overloads this format does not write.
        void IWriterData.WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Each overload that takes a DbConnection throws NotSupportedException. Callers must use
        /// the public overloads without a connection.
        /// </summary>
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
        /// The interface's one-argument setup throws, so setup has to go through
        /// ConfiguraDataBase(bool, SpreadsheetDocument), which also supplies the target document.
        /// </summary>
        void IWriterData.ConfiguraDataBase(bool colectiva)
        {
            throw new NotSupportedException();
        }
    }
}
