/*
 * Streams policy data into an Excel workbook through the Open XML SDK. It writes a TB_CUMULOS
 * sheet with one row per inciso and, when the workbook is colectiva, TB_DATOSGENERALES and
 * TB_CAPAS sheets with contract and layer rows. ConfiguraDataBase must run first: it creates the
 * workbook part and opens a forward-only writer for each sheet, leaving its Worksheet and
 * SheetData elements open. Each Write method builds a row in the shared info and colu lists
 * through addInfoToList and emits it with WriteRow, writing a header row from colu the first time
 * that sheet gets data. Close must run last: it ends the open sheets and writes the workbook
 * element that names them and links them to their parts.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

using NorroRo.Core.CoreCommon;
using NorroRo.Database.Models.Entity;
using System.Data.Common;
using Microsoft.Data.Sqlite;
using System.Data;
using NorroRo.Database.Models;
using NorroRo.Common;

namespace NorroRo.Core.OpenXML
{
    /// <summary>
    /// One instance serves one SpreadsheetDocument from ConfiguraDataBase to Close, keeping a
    /// writer, part, header flag and next row number per sheet. Calls must not overlap, since every
    /// Write method reuses the info and colu fields.
    /// </summary>
    public class WriterCumulo : IWriterData
    {
        #region 
        private readonly Microsoft.Extensions.Logging.ILogger logger;

        private readonly WriterXlsx writerXlsx;
        /// <summary>
        /// Set by ConfiguraDataBase. It decides whether the TB_DATOSGENERALES and TB_CAPAS writers
        /// exist, and whether Close ends them and lists their sheets.
        /// </summary>
        bool Colectiva = false;
        private OpenXmlWriter writer_TBIncisos;
        private OpenXmlWriter writer_TBDatosGenerales;
        private OpenXmlWriter writer_TBCapas;
        /// <summary>
        /// Each header flag starts true and is cleared after that sheet's column-name row is
        /// written, so the header appears once, at row 1 of that sheet.
        /// </summary>
        private bool writeHeader_TBIncisos = true;
        private bool writeHeader_TBDatosGenerales = true;
        private bool writeHeader_TBCapas = true;
        private WorksheetPart workSheetPartTB_Incisos;
        private WorksheetPart workSheetPartTB_DatosGenerales;
        private WorksheetPart workSheetPartTB_Capas;
        private SpreadsheetDocument document;
        /// <summary>
        /// Next 1-based row index per sheet. The header takes row 1, so the first data row is 2.
        /// WriteRow uses it in the row and cell references, and it must rise by one after every row
        /// because a streaming writer cannot go back.
        /// </summary>
        private int rowNum_Capas = 1;
        private int rowNum_Generales = 1;
        private int rowNum_Inciso = 1;
        /// <summary>
        /// Scratch lists shared by all Write methods: colu gets the column names and info the
        /// values at the same positions. They stay null until a Write method assigns new lists,
        /// which must happen before addInfoToList.
        /// </summary>
        List<string> info;
        List<string> colu;
        #endregion 

        /// <summary>
        /// Only stores the dependencies; no sheet can be written until ConfiguraDataBase has run.
        /// </summary>
        public WriterCumulo(Microsoft.Extensions.Logging.ILogger _logger, WriterXlsx writerXlsx)
        {
            logger = _logger;
            this.writerXlsx = writerXlsx;
        }
        #region Funciones para excel openxml
        /// <summary>
        /// Must run once, before any Write call. Each writer gets Worksheet and SheetData start
        /// elements that stay open until Close ends them. With colectiva false, only the TB_CUMULOS
        /// writer exists, so WriteTB_Capas and both WriteTB_DatosGenerales overloads need colectiva
        /// true.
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
        /// Converts a 1-based column index to letters in base 26 with no zero digit. Subtracting 1
        /// maps the digits 1..26 to A..Z. For example, 1 gives A, 26 gives modulo 25, so Z, and
        /// then dividend 0. For 28, modulo 27%26=1 gives B and dividend (28-1)/26=1 gives A, so the
        /// result is "AB". An index of 0 or less returns an empty string.
        /// </summary>
        private static string GetColumnName(int columnIndex)
        {
            int dividend = columnIndex;
            string columnName = String.Empty;
            while (dividend > 0)
            {
                var modulo = (dividend - 1) % 26;
                columnName = Convert.ToChar(65 + modulo) + columnName;
                dividend = (dividend - modulo) / 26;
            }
            return columnName;
        }

        /// <summary>
        /// Writes one Row element whose r attribute is rowNum. Cells go in list order, so item i
        /// lands in column GetColumnName(i+1); for example, item 0 of row 3 becomes cell A3.
        /// </summary>
        private void WriteRow(OpenXmlWriter writer, int rowNum, List<string> rowItems)
        {
            var attributes = new List<OpenXmlAttribute>();
            attributes.Add(new OpenXmlAttribute("r", null, rowNum.ToString()));
            writer.WriteStartElement(new Row(), attributes);

            for (int i = 0; i < rowItems.Count; i++)
            {
                attributes = new List<OpenXmlAttribute>();
                // The t attribute "str" types each cell as a string, so every value, numbers
                // included, is stored as text.
                attributes.Add(new OpenXmlAttribute("t", null, "str"));
                attributes.Add(new OpenXmlAttribute("r", "", $"{GetColumnName(i + 1)}{rowNum}"));
                writer.WriteStartElement(new Cell(), attributes);
                // Null or empty items become a single space so that every position still gets a
                // cell with a value. For example, the blank RETENCION of an AGRUPADA base layer is
                // written as " ".
                writer.WriteElement(new CellValue(string.IsNullOrEmpty(rowItems[i]) ? " " : rowItems[i]));
                writer.WriteEndElement();
            }

            writer.WriteEndElement();
        }

        /// <summary>
        /// The value is formatted by string interpolation, which uses the current culture for
        /// numbers. Enums render as their names, such as RAMO.SISMO, unless cast to int as TIPO is,
        /// and a null value becomes an empty string.
        /// </summary>
        private void addInfoToList(string key, object value)
        {
            colu.Add(key);
            info.Add($"{value}");
        }

        /// <summary>
        /// Writes the layers of one policy to TB_CAPAS, one row per layer, or two per layer when
        /// the policy covers both branches. The header row uses the colu of the first row ever
        /// written, so every branch must add the same five columns in the same order.
        /// </summary>
        public void WriteTB_Capas(TB_Poliza poliza,
            ICollection<TB_Capa> capas)
        {
            // Sorting by LimiteMaximo ascending decides the numbering: the layer with the lowest
            // limit gets index 0 and, for AGRUPADA, becomes the base layer. ToList builds a new
            // list, so the caller's collection is left as it was.
            capas = capas.OrderBy(i => i.LimiteMaximo).ToList();
            // For AMBOS, each layer becomes an _S row followed by an _H row with identical values.
            // A two-layer policy therefore writes, in order: layer 0 _S, layer 0 _H, layer 1 _S,
            // layer 1 _H.
            if (poliza.Ramo == RAMO.AMBOS)
            {
                for (int cont = 0; cont < capas.Count; cont++)
                {
                    // The AGRUPADA base layer writes only its limit, with RETENCION and COASEGURO
                    // blank, and is labelled Capa 0.
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && cont == 0)
                    {
                        info = new List<string>();
                        colu = new List<string>();
                        //seccion
                        addInfoToList("ID_CONTRATO", poliza.NumPoliza + "_S");
                        addInfoToList("NUMEROCAPA", "Capa " + cont.ToString());
                        addInfoToList("RETENCION", "");
                        addInfoToList("LIMITEMAXIMO", capas.ElementAt(cont).LimiteMaximo.Value);
                        addInfoToList("COASEGURO", "");
                        // This header check repeats at every write site. Only the first row
                        // written to the sheet, across all calls and policies, finds the flag
                        // true.
                        if (writeHeader_TBCapas)
                        {
                            writeHeader_TBCapas = false;
                            //Write first column names
                            WriteRow(writer_TBCapas, rowNum_Capas, colu);
                            rowNum_Capas++;
                        }
                        //Write Values
                        WriteRow(writer_TBCapas, rowNum_Capas, info);
                        rowNum_Capas++;

                        info = new List<string>();
                        colu = new List<string>();
                        // HINCAPIE
                        addInfoToList("ID_CONTRATO", poliza.NumPoliza + "_H");
                        addInfoToList("NUMEROCAPA", "Capa " + cont.ToString());
                        addInfoToList("RETENCION", "");
                        addInfoToList("LIMITEMAXIMO", capas.ElementAt(cont).LimiteMaximo.Value);
                        addInfoToList("COASEGURO", "");
                        if (writeHeader_TBCapas)
                        {
                            writeHeader_TBCapas = false;
                            //Write first column names
                            WriteRow(writer_TBCapas, rowNum_Capas, colu);
                            rowNum_Capas++;
                        }
                        //Write Values
                        WriteRow(writer_TBCapas, rowNum_Capas, info);
                        rowNum_Capas++;
                    }
                    else
                    {
                        info = new List<string>();
                        colu = new List<string>();
                        //seccion
                        addInfoToList("ID_CONTRATO", poliza.NumPoliza + "_S");
                        // SEMIAGRUPADA numbers its layers from 1. Every other type numbers them
                        // from 0, which matches XL, where layer 0 is the base layer written above.
                        addInfoToList("NUMEROCAPA", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? cont + 1 : cont));
                        // Retencion and LimiteMaximo are read with .Value, so any layer that
                        // reaches this point must have both set, and Coaseguro as well for
                        // AGRUPADA.
                        addInfoToList("RETENCION", capas.ElementAt(cont).Retencion.Value);
                        addInfoToList("LIMITEMAXIMO", capas.ElementAt(cont).LimiteMaximo.Value);
                        // Only AGRUPADA carries a per-layer COASEGURO; other types leave the
                        // column blank, which WriteRow turns into a space.
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                            addInfoToList("COASEGURO", capas.ElementAt(cont).Coaseguro.Value);
                        else
                            addInfoToList("COASEGURO", "");
                        if (writeHeader_TBCapas)
                        {
                            writeHeader_TBCapas = false;
                            //Write first column names
                            WriteRow(writer_TBCapas, rowNum_Capas, colu);
                            rowNum_Capas++;
                        }
                        //Write Values
                        WriteRow(writer_TBCapas, rowNum_Capas, info);
                        rowNum_Capas++;

                        info = new List<string>();
                        colu = new List<string>();
                        // HINCAPIE
                        addInfoToList("ID_CONTRATO", poliza.NumPoliza + "_H");
                        addInfoToList("NUMEROCAPA", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? cont + 1 : cont));
                        addInfoToList("RETENCION", capas.ElementAt(cont).Retencion.Value);
                        addInfoToList("LIMITEMAXIMO", capas.ElementAt(cont).LimiteMaximo.Value);
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                            addInfoToList("COASEGURO", capas.ElementAt(cont).Coaseguro.Value);
                        else
                            addInfoToList("COASEGURO", "");
                        if (writeHeader_TBCapas)
                        {
                            writeHeader_TBCapas = false;
                            //Write first column names
                            WriteRow(writer_TBCapas, rowNum_Capas, colu);
                            rowNum_Capas++;
                        }
                        //Write Values
                        WriteRow(writer_TBCapas, rowNum_Capas, info);
                        rowNum_Capas++;
                    }
                }
            }
            else
            {
                // Single-branch policies write one row per layer with NumPoliza unsuffixed,
                // numbered by the same rules. For example, AGRUPADA with three layers gives Capa 0
                // (base), Capa 1 and Capa 2, and SEMIAGRUPADA with two gives Capa 1 and Capa 2.
                for (int cont = 0; cont < capas.Count; cont++)
                {
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && cont == 0)
                    {
                        info = new List<string>();
                        colu = new List<string>();
                        addInfoToList("ID_CONTRATO", poliza.NumPoliza);
                        addInfoToList("NUMEROCAPA", "Capa " + cont.ToString());
                        addInfoToList("RETENCION", "");
                        addInfoToList("LIMITEMAXIMO", capas.ElementAt(cont).LimiteMaximo.Value);
                        addInfoToList("COASEGURO", "");
                        if (writeHeader_TBCapas)
                        {
                            writeHeader_TBCapas = false;
                            //Write first column names
                            WriteRow(writer_TBCapas, rowNum_Capas, colu);
                            rowNum_Capas++;
                        }
                        //Write Values
                        WriteRow(writer_TBCapas, rowNum_Capas, info);
                        rowNum_Capas++;
                    }
                    else
                    {
                        info = new List<string>();
                        colu = new List<string>();
                        addInfoToList("ID_CONTRATO", poliza.NumPoliza);
                        addInfoToList("NUMEROCAPA", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? cont + 1 : cont));
                        addInfoToList("RETENCION", capas.ElementAt(cont).Retencion.Value);
                        addInfoToList("LIMITEMAXIMO", capas.ElementAt(cont).LimiteMaximo.Value);
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                            addInfoToList("COASEGURO", capas.ElementAt(cont).Coaseguro.Value);
                        else
                            addInfoToList("COASEGURO", "");
                        if (writeHeader_TBCapas)
                        {
                            writeHeader_TBCapas = false;
                            //Write first column names
                            WriteRow(writer_TBCapas, rowNum_Capas, colu);
                            rowNum_Capas++;
                        }
                        //Write Values
                        WriteRow(writer_TBCapas, rowNum_Capas, info);
                        rowNum_Capas++;
                    }
                }
            }
        }

        /// <summary>
        /// Writes the contract rows of a policy to TB_DATOSGENERALES. TIPO holds the integer of
        /// TipoPoliza, the two dates use the pattern yyyy-MM-ddTHH:mm:ss with no time zone, and
        /// RAMO holds the enum name.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza)
        {
            info = new List<string>();
            colu = new List<string>();

            // An earthquake policy becomes two contracts with the same dates and type: "_S" under
            // SISMO and "_H" under HIDRO. Their ID_CONTRATO values must match
            // the suffixes used in WriteTB_Capas.
            if (poliza.Ramo == RAMO.AMBOS)
            {
                addInfoToList("ID_CONTRATO", poliza.NumPoliza + "_S");
                addInfoToList("TIPO", (int)poliza.TipoPoliza);
                addInfoToList("FECHAINICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("FECHAFIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("RAMO", RAMO.SISMO);
                if (writeHeader_TBDatosGenerales)
                {
                    writeHeader_TBDatosGenerales = false;
                    //Write first column names
                    WriteRow(writer_TBDatosGenerales, rowNum_Generales, colu);
                    rowNum_Generales++;
                }
                //Write Values
                WriteRow(writer_TBDatosGenerales, rowNum_Generales, info);
                rowNum_Generales++;

                info = new List<string>();
                colu = new List<string>();

                addInfoToList("ID_CONTRATO", poliza.NumPoliza + "_H");
                addInfoToList("TIPO", (int)poliza.TipoPoliza);
                addInfoToList("FECHAINICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("FECHAFIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("RAMO", RAMO.HIDRO);
                if (writeHeader_TBDatosGenerales)
                {
                    writeHeader_TBDatosGenerales = false;
                    //Write first column names
                    WriteRow(writer_TBDatosGenerales, rowNum_Generales, colu);
                    rowNum_Generales++;
                }
                //Write Values
                WriteRow(writer_TBDatosGenerales, rowNum_Generales, info);
                rowNum_Generales++;

            }
            else
            {
                // Any other branch writes one row with NumPoliza unsuffixed and poliza.Ramo as its
                // RAMO value.
                addInfoToList("ID_CONTRATO", poliza.NumPoliza);
                addInfoToList("TIPO", (int)poliza.TipoPoliza);
                addInfoToList("FECHAINICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("FECHAFIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                addInfoToList("RAMO", poliza.Ramo);
                if (writeHeader_TBDatosGenerales)
                {
                    writeHeader_TBDatosGenerales = false;
                    //Write first column names
                    WriteRow(writer_TBDatosGenerales, rowNum_Generales, colu);
                    rowNum_Generales++;
                }
                //Write Values
                WriteRow(writer_TBDatosGenerales, rowNum_Generales, info);
                rowNum_Generales++;
            }
        }

        /// <summary>
        /// Same five columns, but RAMO comes from the argument and ID_CONTRATO is always NumPoliza
        /// without a suffix, so the caller picks the branch. It shares the header flag and row
        /// counter with the other overload, so rows from both land on one sheet in call order.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo)
        {
            info = new List<string>();
            colu = new List<string>();

            addInfoToList("ID_CONTRATO", poliza.NumPoliza);
            addInfoToList("TIPO", (int)poliza.TipoPoliza);
            addInfoToList("FECHAINICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("FECHAFIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("RAMO", ramo);
            if (writeHeader_TBDatosGenerales)
            {
                writeHeader_TBDatosGenerales = false;
                //Write first column names
                WriteRow(writer_TBDatosGenerales, rowNum_Generales, colu);
                rowNum_Generales++;
            }
            //Write Values
            WriteRow(writer_TBDatosGenerales, rowNum_Generales, info);
            rowNum_Generales++;
        }

        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza)
        {
            info = new List<string>();
            colu = new List<string>();

            // These twelve calls fix the TB_CUMULOS column order, A to L. ID_CONTRATO comes from
            // the numPoliza argument rather than poliza.NumPoliza, so the caller chooses which
            // contract id the row carries.
            addInfoToList("ID_CONTRATO", numPoliza);
            addInfoToList("IDENTIFICADOR", inciso.IDENTIFICADOR);
            addInfoToList("CLAVE_PAIS", inciso.CLAVE_PAIS);
            addInfoToList("RAMO", inciso.RAMO);
            // GIRO and NUM_CUMULO take their values from TIPO_CONSTRUCCION and TIPO_INMUEBLE_AMIS;
            // the sheet exposes these under the column names shown.
            addInfoToList("GIRO", inciso.TIPO_CONSTRUCCION);
            addInfoToList("NUM_CUMULO", inciso.TIPO_INMUEBLE_AMIS);
            addInfoToList("INM_VALOR_ASEGURABLE", inciso.INM_VALOR_ASEGURABLE);
            addInfoToList("CONT_VALOR_ASEGURABLE", inciso.CONT_VALOR_ASEGURABLE);
            addInfoToList("CONSEC_VALOR_ASEGURABLE", inciso.CONSEC_VALOR_ASEGURABLE);
            addInfoToList("CONVENIO_VALOR_ASEGURABLE", inciso.CONVENIO_VALOR_ASEGURABLE);
            addInfoToList("DEDUCIBLE", inciso.COMB_DEDUCIBLE);
            addInfoToList("COASEGURO", inciso.COMB_COASEGURO);

            // TB_CUMULOS exists in every configuration, so this method works whether colectiva is
            // true or false.
            if (writeHeader_TBIncisos)
            {
                writeHeader_TBIncisos = false;
                //Write first column names
                WriteRow(writer_TBIncisos, rowNum_Inciso, colu);
                rowNum_Inciso++;
            }
            //Write Values
            WriteRow(writer_TBIncisos, rowNum_Inciso, info);
            rowNum_Inciso++;
        }

        /// <summary>
        /// Must run once, after the last Write call. Each sheet writer gets two end elements,
        /// closing SheetData and then Worksheet, before it is closed. The SpreadsheetDocument
        /// itself is neither saved nor disposed here; its owner does that.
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
            // The workbook element lists the sheets in the order they are written, which is the
            // tab order, so TB_CUMULOS comes first.
            var workbookWriter = OpenXmlWriter.Create(document.WorkbookPart);
            workbookWriter.WriteStartElement(new Workbook());
            workbookWriter.WriteStartElement(new Sheets());
            // SheetId values must be unique within the workbook. With colectiva they are
            // TB_DATOSGENERALES 1, TB_CAPAS 2 and TB_CUMULOS 3; without it, TB_CUMULOS alone takes
            // 1. Id links each entry to its worksheet part through GetIdOfPart.
            workbookWriter.WriteElement(new Sheet()
            {
                Name = "TB_CUMULOS",
                SheetId = Colectiva ? 3U : 1U,
                Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_Incisos)
            });

            if (Colectiva)
            {
                workbookWriter.WriteElement(new Sheet()
                {
                    Name = "TB_DATOSGENERALES",
                    SheetId = 1U,
                    Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_DatosGenerales)
                });
                workbookWriter.WriteElement(new Sheet()
                {
                    Name = "TB_CAPAS",
                    SheetId = 2U,
                    Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_Capas)
                });
            }

            // Ends Sheets and then Workbook; closing the writer completes the workbook part.
            workbookWriter.WriteEndElement();
            workbookWriter.WriteEndElement();
            workbookWriter.Close();
        }
        #endregion

        #region Funciones Hereadadas de IWriterData, no se usan por cqambios de arquitectura
        /// <summary>
        /// The explicit IWriterData members that take a DbConnection throw NotSupportedException.
        /// Callers must use the public methods, which write to the SpreadsheetDocument given to
        /// ConfiguraDataBase.
        /// </summary>
        void IWriterData.ConfiguraDataBase(bool colectiva)
        {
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

        void IWriterData.WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// The body is empty, so calling this writes nothing and changes no state.
        /// </summary>
        public void ConfigureAdditionalFields(DbConnection dbConnection)
        {
        }
        #endregion
    }
}
