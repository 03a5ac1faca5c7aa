/*
 * Builds a monitoring workbook through IReportesMonitoreo in the order CreateFile, general data,
 * locations, zones, CloseFile, Save, then reopens the returned stream with the OpenXML SDK to
 * check the sheet names and the text of chosen cells. The whole run happens under es-MX, and the
 * finally block restores the previous cultures even when an assertion fails.
 */
using System.Globalization;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Common.Resultados;
using NorroRo.Common.ViewsModels;
using NorroRo.PDF.Excel;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// The monitoring workbook (025 ReportesOpenXML) in the order the interface asks for:
    /// CreateFile, the three sheets, CloseFile, Save; read back with the OpenXML SDK.
    /// </summary>
    public class PdfMonitoreoTests
    {
        [Fact]
        public void MonitoringWorkbookHoldsTheFiguresGiven()
        {
            // Both cultures are saved as one tuple so that the finally block can put them back
            // together.
            var antes = (CultureInfo.CurrentCulture, CultureInfo.CurrentUICulture);
            // es-MX formats amounts with comma groups and a dot before the cents, as in
            // "$5,000,000.00", which every expected string below assumes.
            CultureInfo.CurrentCulture = CultureInfo.CurrentUICulture = new CultureInfo("es-MX");
            try
            {
                IReportesMonitoreo reporte = new ReportesOpenXML(NullLogger.Instance, null);
                reporte.CreateFile();
                // The general sheet takes its amounts from the scenario's strings; with Moneda set
                // to PESOS, the assertions expect them back with an " MXN" suffix.
                reporte.AgregaDatosGenerales(new EvaluacionViewModel
                {
                    Identificador = "Sismo 19-S",
                    Moneda = TIPO_MONEDA.PESOS,
                    ResumenResultadosEscenario = new ResultadosEscenarioViewModel
                    {
                        Ramo = RAMO.SISMO,
                        ResumenResultados = new SimpleResultadosViewModel
                        {
                            Escenario = new ResultadoEscenario { ValorAsegurable = "5000000", ValorRetenido = "4000000", PerdidaTotal = "250000", PerdidaRetenida = "200000" },
                        },
                    },
                });
                // The assertions read A and B from the first two cells of a row, then E, G, P and
                // Q from the fourth cell on.
                reporte.AgregaDatosUbicacion(new List<AnalisisRegistroViewModel>
                {
                    new() { A = 1, B = "P-1", E = 3_000_000, G = 2_400_000, P = 150_000, Q = 120_000 },
                    new() { A = 2, B = "P-2", E = 2_000_000, G = 1_600_000, P = 100_000, Q = 80_000 },
                });
                reporte.AgregaDatosZonas(new List<ZonaAgrupacion>
                {
                    new() { TotalRegistros = 2, ZAGR = "7", Asegurable = 5_000_000, Asegurada = 4_500_000, Retenida = 4_000_000, PMAX_T = 250_000, PMAX_R = 200_000, GroundUp = 260_000 },
                });
                // CloseFile is called before Save, as the interface's order requires.
                reporte.CloseFile();
                Stream libro = reporte.Save();

                using var documento = SpreadsheetDocument.Open(libro, false);
                var hojas = documento.WorkbookPart.Workbook.Sheets.Elements<Sheet>().ToList();
                Assert.Equal(new[] { "Resultados_Generales", "Resultados_Ubicacion", "Resultados_Zonas" }, hojas.Select(h => h.Name.Value));
                // Filas turns one sheet into rows of cell texts. It reads CellValue on every cell,
                // so each cell the workbook writes is expected to carry one.
                string[][] Filas(int hoja) => ((WorksheetPart)documento.WorkbookPart.GetPartById(hojas[hoja].Id)).Worksheet
                    .Descendants<Row>().Select(r => r.Elements<Cell>().Select(c => c.CellValue.Text).ToArray()).ToArray();

                var generales = Filas(0);
                // The range 0..2 takes cells 0 and 1, the label and the scenario name.
                Assert.Equal(new[] { "Nombre del escenario", "Sismo 19-S" }, generales[2][0..2]);
                // The string 5000000 becomes "$5,000,000.00 MXN" in the total column and 4000000
                // becomes "$4,000,000.00 MXN" in the retained one.
                Assert.Equal(new[] { "Valor asegurable", "$5,000,000.00 MXN", "$4,000,000.00 MXN" }, generales[3]);
                Assert.Equal(new[] { "Pérdida esperada", "$250,000.00 MXN", "$200,000.00 MXN" }, generales[4]);
                var ubicaciones = Filas(1);
                // One header row plus the two locations.
                Assert.Equal(3, ubicaciones.Length);
                Assert.Equal(new[] { "2", "P-2" }, ubicaciones[2][0..2]);
                // The range 3.. skips cell 2. Unlike the general sheet, location amounts carry no
                // currency suffix.
                Assert.Equal(new[] { "$2,000,000.00", "$1,600,000.00", "$100,000.00", "$80,000.00" }, ubicaciones[2][3..]);
                var zonas = Filas(2);
                Assert.Equal(new[] { "No. Registros", "Zona de Agrupación", "Valor Asegurable", "Valor Asegurado", "Valor Retenido", "Pérdida Esperada Total", "Pérdida Esperada Retenida", "Ground Up" }, zonas[0]);
                // ZAGR is printed as given ("7"), and each double is formatted as currency, for
                // example 4_500_000 as "$4,500,000.00".
                Assert.Equal(new[] { "2", "7", "$5,000,000.00", "$4,500,000.00", "$4,000,000.00", "$250,000.00", "$200,000.00", "$260,000.00" }, zonas[1]);
            }
            finally
            {
                (CultureInfo.CurrentCulture, CultureInfo.CurrentUICulture) = antes;
            }
        }
    }
}
