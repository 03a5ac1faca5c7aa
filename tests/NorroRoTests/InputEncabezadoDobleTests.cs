/*
 * Writes a one-sheet workbook whose header row repeats its three names, and checks that
 * ProcesaOpenXML refuses it with a message naming the duplicated fields and the sheet.
 */
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Input;
using Xunit;

namespace NorroRoTests
{
    /// <summary>The check of a portfolio workbook (024 ProcessFile) on a sheet whose header is written twice.</summary>
    public class InputEncabezadoDobleTests
    {
        [Fact]
        public void DuplicatedHeaderIsRefusedNamingItsSheet()
        {
            string dir = Directory.CreateTempSubdirectory("norroro-input").FullName;
            string xlsx = Path.Combine(dir, "cartera.xlsx");
            string[] cabecera = { "NUM_REGISTRO", "NUM_POLIZA", "CLASE_SISMO" };
            using (var documento = SpreadsheetDocument.Create(xlsx, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
            {
                var libro = documento.AddWorkbookPart();
                libro.Workbook = new Workbook(new Sheets());
                var hoja = libro.AddNewPart<WorksheetPart>();
                var fila = new Row();
                int c = 0;
                // Six inline-string cells, A1 to F1: the three names, then the same three again.
                foreach (string nombre in cabecera.Concat(cabecera))
                    fila.AppendChild(new Cell { CellReference = (char)('A' + c++) + "1", DataType = CellValues.InlineString, InlineString = new InlineString(new Text(nombre)) });
                hoja.Worksheet = new Worksheet(new SheetData(fila));
                libro.Workbook.Sheets.AppendChild(new Sheet { Id = libro.GetIdOfPart(hoja), SheetId = 1, Name = "TB_Incisos" });
                libro.Workbook.Save();
            }

            GenericResponse respuesta = new ProcessFile(NullLogger.Instance).ProcesaOpenXML(xlsx);

            Assert.False(respuesta.Success);
            // Each duplicated name appears once, in header order, joined by commas without spaces,
            // followed by the sheet name.
            Assert.Equal("Existen campos duplicados (NUM_REGISTRO,NUM_POLIZA,CLASE_SISMO) en la tabla TB_Incisos.", respuesta.Mensaje);
            Directory.Delete(dir, true);
        }
    }
}
