/*
 * Builds the monitoring report as an in-memory Excel workbook through EPPlus. CreateFile opens an
 * ExcelPackage. Each Agrega method adds one named worksheet with a bold header in row 1 and data
 * from row 2. Save serializes the package into a new MemoryStream, and CloseFile disposes the
 * package, so Save has to run before CloseFile. The Obsolete attribute has its error flag set, so
 * any code that references the class fails to compile.
 */
using Microsoft.Extensions.Logging;
using OfficeOpenXml;
using NorroRo.Common;
using NorroRo.Common.ViewsModels;
using NorroRo.Locale;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;


namespace NorroRo.PDF.Excel
{
    [Obsolete("Esta clase hace uso de la libreria EPPlus. La cual en las nuevas versiones solicita una licencia. Utilizar la clase ReportesXLSX, el cual utiliza OpenXML para generar el archivo excel.",true)]
    public class ReportesExcel :IReportesMonitoreo
    {
        private readonly ILogger _logger;
        ConfigReporte config;
        /// <summary>
        /// Package shared by every method; it stays null until CreateFile runs, so calling any
        /// other method first throws a NullReferenceException.
        /// </summary>
        ExcelPackage excel;
        FileStream fs;
        MemoryStream ms;
        Stream st;

        public ReportesExcel(ILogger _logger, ConfigReporte config_reporte)
        {
            this._logger = _logger;
            config = config_reporte;
            Logo = config.Logo;
        }

        string Logo { get; set; }

        public void CreateFile()
        {
            excel = new ExcelPackage();
        }
        public void CloseFile()
        {
            excel.Dispose();
        }
        public Stream Save()
        {
            try
            {
                // Each call writes the whole package into a new MemoryStream and hands that stream
                // to the caller.
                ms = new MemoryStream();
                excel.SaveAs(ms);
                return ms;
            }
            catch(Exception ex)
            {
                // On any failure the error is logged and the method falls through to return null,
                // so callers must check the result for null.
                _logger.LogError("Save", ex);
            }
            return null;
        }
        public void AgregaDatosUbicacion(List<AnalisisRegistroViewModel> resultados)
        {
            excel.Workbook.Worksheets.Add("Resultados_Ubicacion");
            // Seven titles, in the same order as the seven values added per row below.
            List<string> titulos = new List<string>() { "Registro", "Póliza", "Zona Agrupación", "Valor Asegurable", "Valor Retenido", "Pérdida Esperada Total", "Pérdida Esperada Retenida" };
            // Wrapped in a list of arrays because LoadFromArrays writes each array as one row. For
            // 7 titles the range is 64+7=71, giving 'G' and "A1:G1". The single letter covers at
            // most 26 columns.
            List<string[]> headerRow = new List<string[]>() { titulos.ToArray() };
            // Determine the header range (e.g. A1:D1)
            string headerRange = "A1:" + Char.ConvertFromUtf32(headerRow[0].Length + 64) + "1";
            // Target a worksheet
            var worksheet = excel.Workbook.Worksheets["Resultados_Ubicacion"];
            // Popular header row data
            worksheet.Cells[headerRange].LoadFromArrays(headerRow);
            // Font styling targets only the header range, so data rows keep the default font.
            worksheet.Cells[headerRange].Style.Font.Bold = true;
            worksheet.Cells[headerRange].Style.Font.Size = 12;
            worksheet.Cells[headerRange].Style.Font.Color.SetColor(Color.Black);
            //AGREGAR DATOS
            List<object[]> registros = new List<object[]>();
            foreach(var r in resultados)
            {
                // Values go in as the objects the model holds, without formatting to text.
                registros.Add(new object[] { r.A, r.B, r.Z, r.E, r.G, r.P, r.Q });
            }
            // Rows start at A2, directly under the header, with one row per element in the order
            // of resultados.
            worksheet.Cells[2, 1].LoadFromArrays(registros);
        }

        public void AgregaDatosZonas(List<ZonaAgrupacion> zonas)
        {
            excel.Workbook.Worksheets.Add("Resultados_Zonas");
            // Eight headers, so the range below becomes 64+8=72, giving 'H' and "A1:H1".
            List<string[]> headerRow = new List<string[]>() { new string[] { "No. Registros", "Zona de Agrupación", "Valor Asegurable", "Valor Asegurado", "Valor Retenido", "Pérdida Esperada Total", "Pérdida Esperada Retenida", "Ground Up" } };
            // Determine the header range (e.g. A1:D1)
            string headerRange = "A1:" + Char.ConvertFromUtf32(headerRow[0].Length + 64) + "1";
            // Target a worksheet
            var worksheet = excel.Workbook.Worksheets["Resultados_Zonas"];
            // Popular header row data
            worksheet.Cells[headerRange].LoadFromArrays(headerRow);
            worksheet.Cells[headerRange].Style.Font.Bold = true;
            worksheet.Cells[headerRange].Style.Font.Size = 12;
            worksheet.Cells[headerRange].Style.Font.Color.SetColor(Color.Black);
            //AGREGAR DATOS
            List<object[]> registros = new List<object[]>();
            foreach(var z in zonas)
            {
                // This column order must follow the eight headers above.
                registros.Add(new object[] { z.TotalRegistros, z.ZAGR, z.Asegurable, z.Asegurada, z.Retenida, z.PMAX_T, z.PMAX_R, z.GroundUp });
            }
            worksheet.Cells[2, 1].LoadFromArrays(registros);
        }

        public void AgregaDatosGenerales(EvaluacionViewModel evaluacionView)
        {
            // Without summary results no Resultados_Generales sheet is added, and the workbook
            // then holds only the sheets added by the other methods.
            if(evaluacionView.ResumenResultadosEscenario.ResumenResultados != null)
            {
                excel.Workbook.Worksheets.Add("Resultados_Generales");
                // Three header columns: a description label and two headings formatted with the
                // currency name. The currency name is lowercased, then title-cased, then looked up
                // as a localization key.
                List<string[]> headerRow = new List<string[]> { new string[] { CultureHelper.GetValue("DESCRIPCION"), string.Format(CultureHelper.GetValue("Valores_Total_Escenario"), CultureHelper.GetValue(CultureHelper.GetCurrentUICulture().TextInfo.ToTitleCase(evaluacionView.Moneda.ToString().ToLower()))), string.Format(CultureHelper.GetValue("Valores_Retenidos_Escenario"), CultureHelper.GetValue(CultureHelper.GetCurrentUICulture().TextInfo.ToTitleCase(evaluacionView.Moneda.ToString().ToLower()))) } };
                // Determine the header range (e.g. A1:D1)
                string headerRange = "A1:" + Char.ConvertFromUtf32(headerRow[0].Length + 64) + "1";
                // Target a worksheet
                var worksheet = excel.Workbook.Worksheets["Resultados_Generales"];
                // Popular header row data
                worksheet.Cells[headerRange].LoadFromArrays(headerRow);
                worksheet.Cells[headerRange].Style.Font.Bold = true;
                worksheet.Cells[headerRange].Style.Font.Size = 12;
                worksheet.Cells[headerRange].Style.Font.Color.SetColor(Color.Black);
                //AGREGAR DATOS
                List<object[]> registros = new List<object[]>();
                // Four label rows follow. The first two leave the third column empty, and the last
                // two carry the scenario's total and retained amounts as currency text from
                // CurrencyHelper.
                registros.Add(new object[] { CultureHelper.GetValue("Peligro"), CultureHelper.GetValue(evaluacionView.ResumenResultadosEscenario.Ramo.ToString()), "" });
                registros.Add(new object[] { CultureHelper.GetValue("Nombre_Escenario"), evaluacionView.Identificador, "" });
                registros.Add(new object[] { CultureHelper.GetValue("Valor_Asegurable"), CurrencyHelper.FormatCurrency(evaluacionView.ResumenResultadosEscenario.ResumenResultados.Escenario.ValorAsegurableC, evaluacionView.Moneda, 0), CurrencyHelper.FormatCurrency(evaluacionView.ResumenResultadosEscenario.ResumenResultados.Escenario.ValorRetenidoC, evaluacionView.Moneda, 0) });
                registros.Add(new object[] { CultureHelper.GetValue("Perdida_Esperada"), CurrencyHelper.FormatCurrency(evaluacionView.ResumenResultadosEscenario.ResumenResultados.Escenario.PerdidaTotalC, evaluacionView.Moneda, 0), CurrencyHelper.FormatCurrency(evaluacionView.ResumenResultadosEscenario.ResumenResultados.Escenario.PerdidaRetenidaC, evaluacionView.Moneda, 0) });
                worksheet.Cells[2, 1].LoadFromArrays(registros);
            }
        }
    }
}
