/*
 * Streams policy data into an .xlsx package as up to three worksheets, using the OpenXML
 * forward-only writer so rows go straight into each part. ConfiguraDataBase must run first: it
 * creates the workbook part and opens the inciso sheet, plus the general-data and layer sheets
 * when colectiva is true. Each WriteTB_* call fills the shared colu and info lists through
 * addInfoToList. The first call per sheet writes a header row from colu, and every call then
 * writes a data row and advances that sheet's row counter. Close ends each open sheet, then writes
 * the workbook part that lists the sheets by relationship id.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Core.CoreCommon;
using NorroRo.Database.Models.Entity;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace NorroRo.Core.OpenXML
{
    /// <summary>
    /// Only the overloads that take a SpreadsheetDocument or no connection do work; the
    /// connection-based and ramo-based interface members throw NotSupportedException.
    /// </summary>
    public class WriterRegulatoriaHidro : IWriterData
    {
        private readonly ILogger logger;
        private readonly WriterXlsx writerXlsx;

        /// <summary>
        /// One writer per worksheet part, each kept open from ConfiguraDataBase until Close ends
        /// its Worksheet and SheetData elements.
        /// </summary>
        private OpenXmlWriter writer_TBIncisos;
        private OpenXmlWriter writer_TBDatosGenerales;
        private OpenXmlWriter writer_TBCapas;

        /// <summary>
        /// Kept so Close can look up each part's relationship id for the workbook's Sheet entries.
        /// </summary>
        private WorksheetPart workSheetPartTB_Incisos;
        private WorksheetPart workSheetPartTB_DatosGenerales;
        private WorksheetPart workSheetPartTB_Capas;

        private SpreadsheetDocument document;

        /// <summary>
        /// Scratch lists rebuilt at the start of every WriteTB_* call; colu becomes the header row
        /// and info the data row, index for index.
        /// </summary>
        private List<string> info;
        private List<string> colu;
        /// <summary>
        /// Set by ConfiguraDataBase; decides whether the general-data and layer sheets exist, and
        /// whether Close ends and lists them.
        /// </summary>
        private bool Colectiva = false;

        /// <summary>
        /// Each flag drops to false after its sheet's header row is written, so the header comes
        /// only from the first call's column names.
        /// </summary>
        private bool writeHeader_TBIncisos = true;
        private bool writeHeader_TBDatosGenerales = true;
        private bool writeHeader_TBCapas = true;

        /// <summary>
        /// Next 1-based row index per sheet, used both for the Row r attribute and in every cell
        /// reference of that row.
        /// </summary>
        private int rowNum_Capas = 1;
        private int rowNum_Generales = 1;
        private int rowNum_Inciso = 1;


        public WriterRegulatoriaHidro(ILogger _logger, WriterXlsx writerXlsx)
        {
            logger = _logger;
            this.writerXlsx = writerXlsx;
        }

        /// <summary>
        /// Must be called once before any write method. With colectiva false the general-data and
        /// layer writers stay null, so WriteTB_DatosGenerales and WriteTB_Capas must not be called.
        /// </summary>
        public void ConfiguraDataBase(bool colectiva, SpreadsheetDocument document)
        {
            Colectiva = colectiva;
            this.document = document;
            // The workbook part has to exist before worksheet parts can be added under it; its
            // Workbook XML is only written in Close.
            document.AddWorkbookPart();

            workSheetPartTB_Incisos = document.WorkbookPart.AddNewPart<WorksheetPart>();
            writer_TBIncisos = OpenXmlWriter.Create(workSheetPartTB_Incisos);
            // Worksheet and SheetData are left open here; rows are streamed inside SheetData, and
            // Close writes the two matching end elements.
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
        /// colu and info grow in step: one header name and one value per call. The cell holds the
        /// value itself; only a call passing isdouble false wraps it in literal double quotes,
        /// which end up inside the cell text. A null value is formatted as an empty string.
        /// </summary>
        void addInfoToList(string key, object value, bool isdouble = true)
        {
            colu.Add(key);

            if (isdouble)
                info.Add(string.Format("{0}", value));
            else
                info.Add(string.Format("\"{0}\"", value));
        }

        /// <summary>
        /// Converts a 1-based column index to spreadsheet letters in bijective base 26, where
        /// subtracting 1 before the modulo makes 26 map to Z instead of rolling over. Example: 28
        /// gives modulo 1 ('B') and dividend 1, then modulo 0 ('A') and dividend 0, so the result
        /// is "AB". Zero or a negative index returns an empty string.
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
        /// Writes one Row element numbered rowNum with one cell per item, left to right from column
        /// A. Every cell is typed "str", so its value is stored as text rather than as a number or
        /// a shared string.
        /// </summary>
        void WriteRow(OpenXmlWriter writer, int rowNum, List<string> rowItems)
        {
            List<OpenXmlAttribute> attributes = new List<OpenXmlAttribute>();
            attributes.Add(new OpenXmlAttribute("r", null, rowNum.ToString()));
            writer.WriteStartElement(new Row(), attributes);

            for (int i = 0; i < rowItems.Count; i++)
            {
                attributes = new List<OpenXmlAttribute>();
                attributes.Add(new OpenXmlAttribute("t", null, "str"));
                // The reference pairs column letters with the row number; for example, the third
                // item of row 5 becomes C5.
                attributes.Add(new OpenXmlAttribute("r", "", $"{GetColumnName(i + 1)}{rowNum}"));

                writer.WriteStartElement(new Cell(), attributes);
                // Null or empty values are written as a single space, so every position still
                // produces a cell with a value.
                writer.WriteElement(new CellValue(string.IsNullOrEmpty(rowItems[i]) ? " " : rowItems[i]));
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        /// <summary>
        /// Requires a colectiva configuration. Layers are sorted by LimiteMaximo ascending and
        /// written one row each. An empty collection writes no row and leaves the header pending
        /// for a later call.
        /// </summary>
        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas)
        {
            // Example: limits 300, 100, 200 become 100, 200, 300. For AGRUPADA the first row is
            // "Capa 0" with blank Retencion and Coaseguro, then "Capa 1" and "Capa 2" carry both
            // values. For SEMIAGRUPADA the rows are "Capa 1" to "Capa 3" with blank Coaseguro, and
            // any other type numbers from "Capa 0".
            capas = capas.OrderBy(i => i.LimiteMaximo).ToList();
            for (int i = 0; i < capas.Count; i++)
            {
                if (poliza.TipoPoliza == Common.TIPO_POLIZA.AGRUPADA && i == 0)
                {
                    info = new List<string>();
                    colu = new List<string>();

                    addInfoToList("NumeroPoliza", poliza.NumPoliza);
                    addInfoToList("NumeroCapa", "Capa " + i.ToString());
                    addInfoToList("Retencion", "");
                    // The null-forgiving operator guards nothing at run time: a layer with no
                    // LimiteMaximo makes .Value throw InvalidOperationException, as does a missing
                    // Retencion, or a missing Coaseguro under AGRUPADA, in the other branch.
                    addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo!.Value);
                    addInfoToList("Coaseguro", "");

                    // Both branches add the same five column names, so whichever layer runs first
                    // produces the same header.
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
                    addInfoToList("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i).ToString());
                    addInfoToList("Retencion", capas.ElementAt(i).Retencion!.Value);
                    addInfoToList("LimiteMaximo", capas.ElementAt(i).LimiteMaximo!.Value);

                    if (poliza.TipoPoliza == Common.TIPO_POLIZA.AGRUPADA)
                        addInfoToList("Coaseguro", capas.ElementAt(i).Coaseguro!.Value);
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

        /// <summary>
        /// Requires a colectiva configuration. Writes one row per policy, with the policy type as
        /// its numeric enum value and both dates in a fixed year-first pattern.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza)
        {
            info = new List<string>();
            colu = new List<string>();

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

        /// <summary>
        /// Writes one row per inciso to the rrc1 sheet. numReg and numPoliza come from the caller
        /// rather than from poliza, so NUM_POLIZA may differ from poliza.NumPoliza.
        /// </summary>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza)
        {
            info = new List<string>();
            colu = new List<string>();

            addInfoToList("NUM_REGISTRO", numReg);
            addInfoToList("NUM_POLIZA", numPoliza);
            addInfoToList("RAMO", inciso.RAMO);
            addInfoToList("IDENTIFICADOR", inciso.IDENTIFICADOR);
            addInfoToList("FECHA_INICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            addInfoToList("FECHA_FIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));

            // The null-forgiving operator only affects compile-time checks; a null value is
            // formatted as an empty string, which WriteRow then writes as a single space.
            addInfoToList("INM_VALOR_ASEGURABLE", inciso.INM_VALOR_ASEGURABLE!);
            addInfoToList("CONT_VALOR_ASEGURABLE", inciso.CONT_VALOR_ASEGURABLE!);
            addInfoToList("CONSEC_VALOR_ASEGURABLE", inciso.CONSEC_VALOR_ASEGURABLE!);
            addInfoToList("CONVENIO_VALOR_ASEGURABLE", inciso.CONVENIO_VALOR_ASEGURABLE!);

            // Only INDEPENDIENTE policies get these six columns. The header comes from the first
            // call only, so rows line up with it only while every call adds the same set of
            // columns.
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                if (inciso.PORCENTAJE_RETENCION.HasValue)
                    addInfoToList("PORCENTAJE_RETENCION", inciso.PORCENTAJE_RETENCION.GetValueOrDefault());
                else
                    addInfoToList("PORCENTAJE_RETENCION", "");

                if (inciso.TIPO_PRIMER_RIESGO is not null)
                    addInfoToList("TIPO_PRIMER_RIESGO", inciso.TIPO_PRIMER_RIESGO ?? "0");
                else
                    addInfoToList("TIPO_PRIMER_RIESGO", "");

                if (inciso.COMB_LIMITE_MAXIMO.HasValue)
                    addInfoToList("MONTO_PRIMER_RIESGO", inciso.COMB_LIMITE_MAXIMO.GetValueOrDefault());
                else
                    addInfoToList("MONTO_PRIMER_RIESGO", "");

                if (inciso.CONSEC_LIMITE_MAXIMO.HasValue)
                    addInfoToList("CONSEC_LIMITE_MAXIMO", inciso.CONSEC_LIMITE_MAXIMO.GetValueOrDefault());
                else
                    addInfoToList("CONSEC_LIMITE_MAXIMO", "");

                if (inciso.INM_LIMITE_MAXIMO.HasValue)
                    addInfoToList("CONSEC_PERIODO_COBERTURA", inciso.INM_LIMITE_MAXIMO.GetValueOrDefault());
                else
                    addInfoToList("CONSEC_PERIODO_COBERTURA", "");

                if (inciso.CONVENIO_LIMITE_MAXIMO.HasValue)
                    addInfoToList("CONVENIO_LIMITE_MAXIMO", inciso.CONVENIO_LIMITE_MAXIMO.GetValueOrDefault());
                else
                    addInfoToList("CONVENIO_LIMITE_MAXIMO", "");
            }

            // The optional values from here on follow one pattern: the value when present,
            // otherwise an empty string, which WriteRow turns into a single space, so the column
            // is never dropped.
            if (inciso.INM_DEDUCIBLE.HasValue)
                addInfoToList("INM_DEDUCIBLE", inciso.INM_DEDUCIBLE.GetValueOrDefault());
            else
                addInfoToList("INM_DEDUCIBLE", "");

            if (inciso.CONT_DEDUCIBLE.HasValue)
                addInfoToList("CONT_DEDUCIBLE", inciso.CONT_DEDUCIBLE.GetValueOrDefault());
            else
                addInfoToList("CONT_DEDUCIBLE", "");

            if (inciso.CONSEC_DEDUCIBLE.HasValue)
                addInfoToList("CONSEC_DEDUCIBLE", inciso.CONSEC_DEDUCIBLE.GetValueOrDefault());
            else
                addInfoToList("CONSEC_DEDUCIBLE", "");

            if (inciso.CONVENIO_DEDUCIBLE.HasValue)
                addInfoToList("CONVENIO_DEDUCIBLE", inciso.CONVENIO_DEDUCIBLE.GetValueOrDefault());
            else
                addInfoToList("CONVENIO_DEDUCIBLE", "");

            if (inciso.COMB_COASEGURO.HasValue)
                addInfoToList("COMB_COASEGURO", inciso.COMB_COASEGURO.Value);
            else
                addInfoToList("COMB_COASEGURO", "");

            if (inciso.INM_COASEGURO.HasValue)
                addInfoToList("INM_COASEGURO", inciso.INM_COASEGURO.GetValueOrDefault());
            else
                addInfoToList("INM_COASEGURO", "");

            if (inciso.CONT_COASEGURO.HasValue)
                addInfoToList("CONT_COASEGURO", inciso.CONT_COASEGURO.GetValueOrDefault());
            else
                addInfoToList("CONT_COASEGURO", "");

            if (inciso.CONSEC_COASEGURO.HasValue)
                addInfoToList("CONSEC_COASEGURO", inciso.CONSEC_COASEGURO.GetValueOrDefault());
            else
                addInfoToList("CONSEC_COASEGURO", "");

            if (inciso.CONVENIO_COASEGURO.HasValue)
                addInfoToList("CONVENIO_COASEGURO", inciso.CONVENIO_COASEGURO.GetValueOrDefault());
            else
                addInfoToList("CONVENIO_COASEGURO", "");

            addInfoToList("CLAVE_ESTADO", inciso.CLAVE_PAIS);

            if (inciso.CODIGO_LOCALIZACION.HasValue)
                addInfoToList("CODIGO_POSTAL", inciso.CODIGO_LOCALIZACION.Value);
            else
                addInfoToList("CODIGO_POSTAL", "");

            if (inciso.LONGITUD.HasValue)
                addInfoToList("LONGITUD", inciso.LONGITUD.Value);
            else
                addInfoToList("LONGITUD", "");

            if (inciso.LATITUD.HasValue)
                addInfoToList("LATITUD", inciso.LATITUD.Value);
            else
                addInfoToList("LATITUD", "");

            // For branches other than HIDRO the four coastal and building-elevation
            // columns are still written, but blank. This keeps the column count the same
            // regardless of branch.
            if (inciso.RAMO == Common.RAMO.HIDRO)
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

                if (inciso.RUGOSIDAD.HasValue)
                    addInfoToList("RUGOSIDAD", inciso.RUGOSIDAD.Value);
                else
                    addInfoToList("RUGOSIDAD", "");
            }
            else
            {
                addInfoToList("PRIMERA_LINEA_MAR", "");
                addInfoToList("PRIMERA_LINEA_LAGO", "");
                addInfoToList("SOBREELEVACION_DESPLANTE", "");
                addInfoToList("RUGOSIDAD", "");
            }

            if (inciso.NUM_PISOS.HasValue)
                addInfoToList("NUM_PISOS", inciso.NUM_PISOS.Value);
            else
                addInfoToList("NUM_PISOS", "");

            if (inciso.USO_INMUEBLE.HasValue)
                addInfoToList("USO_INMUEBLE", inciso.USO_INMUEBLE.Value);
            else
                addInfoToList("USO_INMUEBLE", "");

            // Same present-or-blank rule as above, written inline, so each of these columns is
            // always added.
            addInfoToList("IRRE_PLANTA", inciso.IRRE_PLANTA.HasValue ? inciso.IRRE_PLANTA.Value : "");
            addInfoToList("PISO", inciso.PISO.HasValue ? inciso.PISO.Value : "");
            addInfoToList("TIPO_CUBIERTA", inciso.TIPO_CUBIERTA.HasValue ? inciso.TIPO_CUBIERTA.Value : "");
            addInfoToList("FORMA_CUBIERTA", inciso.FORMA_CUBIERTA.HasValue ? inciso.FORMA_CUBIERTA.Value : "");
            // For OBJETOS_CERCA and AZOTEA, a stored 3 is written blank, the same as no value;
            // other values pass through unchanged.
            addInfoToList("OBJETOS_CERCA", !inciso.OBJETOS_CERCA.HasValue || inciso.OBJETOS_CERCA.Value == 3 ? "" : inciso.OBJETOS_CERCA.Value);
            addInfoToList("AZOTEA", !inciso.AZOTEA.HasValue || inciso.AZOTEA.Value == 3 ? "" : inciso.AZOTEA.Value);
            addInfoToList("TAMAÑO_CRISTAL", inciso.TAMANIO_CRISTAL.HasValue ? inciso.TAMANIO_CRISTAL.Value : "");
            addInfoToList("TIPO_VENTANAS", inciso.TIPO_VENTANAS.HasValue ? inciso.TIPO_VENTANAS.Value : "");
            addInfoToList("TIPO_DOMOS", inciso.TIPO_DOMOS.HasValue ? inciso.TIPO_DOMOS.Value : "");
            addInfoToList("SOPORTE_VENTANA", inciso.SOPORTE_VENTANA.HasValue ? inciso.SOPORTE_VENTANA.Value : "");
            addInfoToList("PORCENTAJE_CRISTAL_FACHADAS", inciso.PORCENTAJE_CRISTAL_FACHADAS.HasValue ? inciso.PORCENTAJE_CRISTAL_FACHADAS.Value : "");
            addInfoToList("PORCENTAJE_DOMOS", inciso.PORCENTAJE_DOMOS.HasValue ? inciso.PORCENTAJE_DOMOS.Value : "");
            addInfoToList("OTROS_FACHADA", inciso.FACHADA.HasValue ? inciso.FACHADA.Value : "");
            addInfoToList("MUROS_CONTENCION", inciso.MUROS_CONTENCION.HasValue ? inciso.MUROS_CONTENCION.Value : "");

            // The header row is taken from colu as built by this first call, so its columns match
            // that inciso's policy type.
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
        /// Must be the last call. Each open writer gets two end elements, closing SheetData and
        /// then Worksheet, before it is closed. The layer and general-data writers are only touched
        /// when Colectiva is set, matching what ConfiguraDataBase created.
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


            // The workbook XML is written last because each Sheet entry needs the relationship id
            // of a worksheet part created earlier.
            OpenXmlWriter writer = OpenXmlWriter.Create(document.WorkbookPart);
            writer.WriteStartElement(new Workbook());
            writer.WriteStartElement(new Sheets());


            // rrc1 is listed first in both modes. Its SheetId is 1 alone, or 3 with Colectiva,
            // leaving 1 and 2 to the general-data and layer sheets, so sheet ids stay unique in
            // both cases.
            writer.WriteElement(new Sheet()
            {
                Name = "rrc1",
                SheetId = Colectiva ? 3U : 1U,
                Id = document.WorkbookPart!.GetIdOfPart(workSheetPartTB_Incisos)
            });

            if (Colectiva)
            {
                writer.WriteElement(new Sheet()
                {
                    Name = "TB_DatosGeneralesCartera",
                    SheetId = 1U,
                    Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_DatosGenerales)
                });

                writer.WriteElement(new Sheet()
                {
                    Name = "TB_Capas",
                    SheetId = 2U,
                    Id = document.WorkbookPart.GetIdOfPart(workSheetPartTB_Capas)
                });
            }

            writer.WriteEndElement();
            writer.WriteEndElement();

            writer.Close();
        }
        /// <summary>
        /// The interface overloads from here on throw NotSupportedException; callers of this writer
        /// must use the overloads above that take a document or no connection.
        /// </summary>
        public void ConfiguraDataBase(bool colectiva)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, System.Data.Common.DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_DatosGenerales(TB_Poliza poliza, System.Data.Common.DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, System.Data.Common.DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, System.Data.Common.DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Empty body: calling it has no effect on this writer.
        /// </summary>
        public void ConfigureAdditionalFields(System.Data.Common.DbConnection dbConnection) { }

    }
}
