/*
 * Runs portfolio imports end to end. Workbooks are written with the Open XML SDK. ProcessFile
 * detects their type, line of business, layers and table counts. ExcelToSqlite turns them into a
 * SQLite file, which ProcessFile detects again before the type's validator returns the flagged
 * cells. Other tests build a SQLite file directly, convert date-formatted cells under a
 * comma-decimal culture, and call single validator steps on in-memory DataTables. Each test
 * instance works in its own temporary directory, which Dispose removes after clearing SQLite's
 * connection pools.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Input;
using NorroRo.Input.Convert;
using NorroRo.Input.Validation;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// The import of a portfolio file (024) as the portfolio service runs it: ProcessFile finds
    /// the type, line of business and counts, an xlsx is converted to SQLite first, and the
    /// validator of that type lists the bad cells.
    /// </summary>
    public class InputCarteraTests : IDisposable
    {
        /// <summary>
        /// A fresh directory per test instance; xUnit builds one instance per test case, so the
        /// files of the theory's two cases never share a folder.
        /// </summary>
        private readonly string dir = Directory.CreateTempSubdirectory("norroro-input").FullName;

        public void Dispose()
        {
            // Pooled connections can keep the .db files open; clearing the pools first lets the
            // recursive delete remove them.
            SqliteConnection.ClearAllPools();
            Directory.Delete(dir, true);
        }

        /// <summary>Columns of a regulatory earthquake item; "1X" and a numeric header (2024) ride along.</summary>
        private static readonly string[] Columnas =
        {
            "NUM_REGISTRO", "NUM_POLIZA", "RAMO", "FECHA_INICIO", "FECHA_FIN", "INM_VALOR_ASEGURABLE", "CONT_VALOR_ASEGURABLE",
            "CONSEC_VALOR_ASEGURABLE", "CONVENIO_VALOR_ASEGURABLE", "PORCENTAJE_RETENCION", "TIPO_PRIMER_RIESGO", "COMB_LIMITE_MAXIMO",
            "INM_LIMITE_MAXIMO", "CONT_LIMITE_MAXIMO", "CONSEC_LIMITE_MAXIMO", "CONVENIO_LIMITE_MAXIMO", "COMB_DEDUCIBLE", "INM_DEDUCIBLE",
            "CONT_DEDUCIBLE", "CONSEC_DEDUCIBLE", "CONVENIO_DEDUCIBLE", "COMB_COASEGURO", "INM_COASEGURO", "CONT_COASEGURO",
            "CONSEC_COASEGURO", "CONVENIO_COASEGURO", "CLAVE_PAIS", "CODIGO_LOCALIZACION", "LONGITUD", "LATITUD", "CLASE_SISMO",
            "USO_INMUEBLE", "NUM_PISOS", "IRRE_PLANTA", "AÑO_CONSTRUCCION", "COLUMNAS_CORTAS", "SOBREPESO", "GOLPETEO", "ESQUINA",
            "IRRE_ELEVACION", "HUNDIMIENTOS", "DAÑOS_PREVIOS", "FUE_REPARADO", "FUE_REFORZADO", "AÑO_REFUERZO", "1X", "COLOR",
        };

        /// <summary>
        /// Builds one item row in Columnas order. Columns missing from the dictionary, such as
        /// COMB_LIMITE_MAXIMO or COLUMNAS_CORTAS, get 0. A final 7 is appended for the numeric 2024
        /// header that EscribeLibro adds to TB_Incisos, so the row is one cell longer than
        /// Columnas.
        /// </summary>
        private static object[] Inciso(int registro, string poliza, double limiteInmueble = 1_000_000, string claseSismo = "C2")
        {
            var valores = new Dictionary<string, object>
            {
                ["NUM_REGISTRO"] = registro, ["NUM_POLIZA"] = poliza, ["RAMO"] = "SISMO", ["FECHA_INICIO"] = "2024-01-01", ["FECHA_FIN"] = "2025-01-01",
                ["INM_VALOR_ASEGURABLE"] = 1_000_000, ["CONT_VALOR_ASEGURABLE"] = 200_000, ["CONSEC_VALOR_ASEGURABLE"] = 0, ["CONVENIO_VALOR_ASEGURABLE"] = 0,
                ["PORCENTAJE_RETENCION"] = 100, ["TIPO_PRIMER_RIESGO"] = "0000", ["INM_LIMITE_MAXIMO"] = limiteInmueble, ["CONT_LIMITE_MAXIMO"] = 200_000,
                ["CONSEC_LIMITE_MAXIMO"] = 0, ["CONVENIO_LIMITE_MAXIMO"] = 0, ["CLAVE_PAIS"] = "MX", ["CODIGO_LOCALIZACION"] = "09010",
                ["LONGITUD"] = -99.13, ["LATITUD"] = 19.43, ["CLASE_SISMO"] = claseSismo, ["USO_INMUEBLE"] = 1, ["NUM_PISOS"] = 3, ["AÑO_CONSTRUCCION"] = 1990,
                ["1X"] = 10, ["COLOR"] = "azul",
            };
            // TryGetValue keeps an absent name from throwing, and the appended 7 is the only value
            // that sits under header 2024.
            return Columnas.Select(c => valores.TryGetValue(c, out var v) ? v : 0).Append(7).ToArray();
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void XlsxPortfolioIsDetectedConvertedAndValidated(bool colectiva)
        {
            // Maps each sheet name to its header and rows; only TB_Incisos is always present, and
            // the general-data and layer sheets are added for the collective case.
            var hojas = new Dictionary<string, (string[], object[][])>
            {
                // Item 2 carries a building limit of 5,000,000 over its 1,000,000 insurable value
                // and an empty earthquake class, while items 1 and 3 keep the defaults.
                ["TB_Incisos"] = (Columnas, new[] { Inciso(1, "P-1"), Inciso(2, "P-1", limiteInmueble: 5_000_000, claseSismo: ""), Inciso(3, "P-2") }),
            };
            if (colectiva)
            {
                hojas["TB_DatosGenerales"] = (new[] { "NumeroPoliza", "TipoPoliza", "FechaInicio", "FechaFin", "Ramo" },
                    new[] { new object[] { "P-1", 1, "2024-01-01", "2025-01-01", "SISMO" }, new object[] { "P-2", 1, "2024-01-01", "2025-01-01", "SISMO" } });
                // An excess policy each: the lowest layer (no retention) is the deductible. P-2's
                // layer has a coinsurance above 100.
                hojas["TB_Capas"] = (new[] { "NumeroPoliza", "NumeroCapa", "Retencion", "LimiteMaximo", "Coaseguro" },
                    new[]
                    {
                        new object[] { "P-1", 0, "", 50_000, 0 }, new object[] { "P-1", 1, 100, 2_000_000, 0 },
                        new object[] { "P-2", 0, "", 20_000, 0 }, new object[] { "P-2", 1, 100, 900_000, 150 },
                    });
            }
            string xlsx = Path.Combine(dir, "cartera.xlsx");
            EscribeLibro(xlsx, hojas);

            var proceso = new ProcessFile(NullLogger.Instance);
            GenericResponse leido = proceso.ProcesaOpenXML(xlsx);
            Assert.True(leido.Success, leido.Mensaje);
            TypeImportDB libro = leido.RawData;
            // The xlsx pass reports Capas exactly when TB_Capas exists, so it follows the theory's
            // flag.
            Assert.Equal((TYPE_FILE.EXCEL, TIPO_CARTERA.REGULATORIA, RAMO.SISMO, colectiva), (libro.TypeFile, libro.TipoCartera, libro.Ramo, libro.Capas));

            // Convert returns the path of the SQLite file it wrote, or null, which the next
            // assertion rejects.
            string sqlite = new ExcelToSqlite(NullLogger.Instance).Convert(xlsx, libro, Path.Combine(dir, "cartera.db"));
            Assert.NotNull(sqlite);
            using (var conexion = new SqliteConnection($"Data Source={sqlite}"))
            {
                conexion.Open();
                // Headers are kept as written, a numeric one included.
                Assert.Contains("1X", SqliteTools.GetColumns(conexion, "TB_Incisos"));
                // The numeric header 2024 becomes a column named by its text.
                Assert.Contains("2024", SqliteTools.GetColumns(conexion, "TB_Incisos"));
            }

            // Detection runs again on the converted file, which is now reported as SQLITE together
            // with the table counts.
            GenericResponse detectado = proceso.ProcesaSQLITE(sqlite);
            Assert.True(detectado.Success, detectado.Mensaje);
            TypeImportDB tipo = detectado.RawData;
            Assert.Equal((TYPE_FILE.SQLITE, TIPO_CARTERA.REGULATORIA, RAMO.SISMO, colectiva), (tipo.TypeFile, tipo.TipoCartera, tipo.Ramo, tipo.Capas));
            // The counts follow the sheets: 3 item rows; with layers, 2 general-data rows and 4
            // layer rows; otherwise both are 0.
            Assert.Equal((3, colectiva ? 2 : 0, colectiva ? 4 : 0), (tipo.TotalIncisos, tipo.TotalDatosGenerales, tipo.TotalCapas));

            // The validator is built from the detected TypeImportDB and then given the same file
            // and type to check.
            var valida = new ValidaAccessRegulatoriaSismo(NullLogger.Instance, tipo, false);
            GenericResponse validado = valida.ValidaFile(sqlite, tipo);
            List<FieldValidator> campos = validado.RawData;
            Assert.NotNull(campos);
            // Errors fail the file; the second item's empty class is only a warning.
            Assert.False(validado.Success);
            Assert.Contains(campos, f => f.Campo == "CLASE_SISMO" && f.Registro == 2 && f.Tipo == RVALIDACION.WARNING);
            // COLOR and the numeric 2024 column come back as dynamic fields in that order, while
            // 1X is not among them.
            Assert.Equal(new[] { "COLOR", "2024" }, valida.CamposDinamicos);
            // With layers, the only error is P-2's coinsurance of 150 and item 2's limit is not
            // flagged; without them, the only error is item 2's building limit.
            if (colectiva)
                Assert.Equal(new[] { "Coaseguro" }, campos.Where(f => f.Tipo == RVALIDACION.ERROR).Select(f => f.Campo));
            else
                Assert.Equal(new[] { ("INM_LIMITE_MAXIMO", 2) }, campos.Where(f => f.Tipo == RVALIDACION.ERROR).Select(f => (f.Campo, f.Registro)));
        }

        [Fact]
        public void SqlitePortfolioOfNonValuedRisksIsDetectedAndValidated()
        {
            // The columns are declared without types, so SQLite stores each value with its own
            // type, and the text "x" can sit in TIPO_RIESGO.
            string sqlite = Path.Combine(dir, "rnv.db");
            using (var conexion = new SqliteConnection($"Data Source={sqlite}"))
            {
                conexion.Open();
                var crea = conexion.CreateCommand();
                crea.CommandText = "CREATE TABLE TB_RNV (NUM_REGISTRO, NUM_POLIZA, TIPO_RIESGO, DESCRIPCION, FECHA_INICIO, FECHA_FIN, SUMA_ASEGURADA, PRIMA_EMITIDA, FACTOR_RETENCION)";
                crea.ExecuteNonQuery();
                // Row 2 holds the bad values: TIPO_RIESGO is text, FECHA_FIN precedes
                // FECHA_INICIO, and FACTOR_RETENCION is 130. Rows 1 and 3 give no error.
                foreach (var fila in new[]
                {
                    new object[] { 1, "R-1", 3, 12, "2024-01-01", "2025-01-01", 500_000, 1_200, 100 },
                    new object[] { 2, "R-2", "x", 12, "2024-06-01", "2024-01-01", 800_000, 900, 130 },
                    new object[] { 3, "R-3", 4, 7, "2024-01-01", "2025-01-01", 300_000, 600, 50 },
                })
                {
                    var inserta = conexion.CreateCommand();
                    inserta.CommandText = "INSERT INTO TB_RNV VALUES ($a, $b, $c, $d, $e, $f, $g, $h, $i)";
                    for (int i = 0; i < fila.Length; i++)
                        inserta.Parameters.AddWithValue("$" + (char)('a' + i), fila[i]);
                    inserta.ExecuteNonQuery();
                }
            }

            GenericResponse detectado = new ProcessFile(NullLogger.Instance).ProcesaSQLITE(sqlite);
            Assert.True(detectado.Success, detectado.Mensaje);
            TypeImportDB tipo = detectado.RawData;
            // A lone TB_RNV table is detected as non-valued risks with RAMO.NA and no layers.
            Assert.Equal((TYPE_FILE.SQLITE, TIPO_CARTERA.RNV, RAMO.NA, false, 3), (tipo.TypeFile, tipo.TipoCartera, tipo.Ramo, tipo.Capas, tipo.TotalIncisos));

            GenericResponse validado = new ValidaAccessNoValuable(NullLogger.Instance, tipo, false).ValidaFile(sqlite, tipo);
            Assert.False(validado.Success);
            List<FieldValidator> campos = validado.RawData;
            // Exactly three errors, all on record 2, in this order.
            Assert.Equal(new[] { ("FECHA_FIN", 2), ("TIPO_RIESGO", 2), ("FACTOR_RETENCION", 2) }, campos.Select(f => (f.Campo, f.Registro)));
        }

        [Fact]
        public void XlsxDateFormattedCellsKeepTheirDateOrText()
        {
            // A date serial with a fraction and a text, both in a date format (id 14), read where
            // the decimal separator is a comma.
            string xlsx = Path.Combine(dir, "fechas.xlsx");
            using (var documento = SpreadsheetDocument.Create(xlsx, SpreadsheetDocumentType.Workbook))
            {
                var libro = documento.AddWorkbookPart();
                libro.Workbook = new Workbook(new Sheets());
                // Style index 0 keeps the general format and index 1 the date format, which both
                // cells of row 2 use.
                libro.AddNewPart<WorkbookStylesPart>().Stylesheet = new Stylesheet(new CellFormats(new CellFormat { NumberFormatId = 0 }, new CellFormat { NumberFormatId = 14 }));
                // Shared strings 0 and 1 are the headers; string 2 is the text placed in a
                // date-formatted cell.
                libro.AddNewPart<SharedStringTablePart>().SharedStringTable = new SharedStringTable(new SharedStringItem(new Text("FECHA_INICIO")), new SharedStringItem(new Text("NOTA")), new SharedStringItem(new Text("pendiente")));
                var parte = libro.AddNewPart<WorksheetPart>();
                parte.Worksheet = new Worksheet(new SheetData(
                    new Row(new Cell { CellReference = "A1", DataType = CellValues.SharedString, CellValue = new CellValue("0") }, new Cell { CellReference = "B1", DataType = CellValues.SharedString, CellValue = new CellValue("1") }),
                    new Row(new Cell { CellReference = "A2", StyleIndex = 1, CellValue = new CellValue("45292.5") }, new Cell { CellReference = "B2", StyleIndex = 1, DataType = CellValues.SharedString, CellValue = new CellValue("2") })));
                libro.Workbook.Sheets.AppendChild(new Sheet { Id = libro.GetIdOfPart(parte), SheetId = 1, Name = "TB_Incisos" });
            }

            // The current culture is switched to es-ES only around Convert and put back in
            // finally, even if Convert throws.
            var cultura = System.Globalization.CultureInfo.CurrentCulture;
            System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("es-ES");
            string sqlite;
            try
            {
                // A TypeImportDB filled by hand, with only the file type and the items sheet name,
                // skips ProcessFile's detection.
                sqlite = new ExcelToSqlite(NullLogger.Instance).Convert(xlsx, new TypeImportDB { TypeFile = TYPE_FILE.EXCEL, TB_Incisos = "TB_Incisos" }, Path.Combine(dir, "fechas.db"));
            }
            finally
            {
                System.Globalization.CultureInfo.CurrentCulture = cultura;
            }
            Assert.NotNull(sqlite);
            using var conexion = new SqliteConnection($"Data Source={sqlite}");
            conexion.Open();
            using var lee = new SqliteCommand("SELECT FECHA_INICIO, NOTA FROM TB_Incisos", conexion).ExecuteReader();
            Assert.True(lee.Read());
            // The .5 fraction of the serial gives the 12:00:00 time, and the text in the
            // date-formatted cell stays text.
            Assert.Equal(("2024-01-01 12:00:00", "pendiente"), (lee.GetString(0), lee.GetString(1)));
        }

        /// <summary>
        /// The layer check of each layered portfolio type on an excess policy whose lowest layer
        /// (no retention: the deductible) has an empty limit, as the import reads it as 0.
        /// </summary>
        [Theory]
        [InlineData(typeof(ValidacionRegulatoriaSismo), "NumeroPoliza")]
        [InlineData(typeof(ValidacionRegulatoriaHidro), "NumeroPoliza")]
        [InlineData(typeof(ValidacionActualizado), "NumeroPoliza")]
        [InlineData(typeof(ValidacionCumulo), "ID_Contrato")]
        public void LayersWithAnEmptyDeductibleLimitAreChecked(Type tipo, string poliza)
        {
            // Columns added by name hold strings. Layer 0 has an empty retention, limit and
            // coinsurance; layer 1 has retention 100 and a coinsurance of 150.
            var capas = new System.Data.DataTable("TB_Capas");
            foreach (string columna in new[] { poliza, "NumeroCapa", "Retencion", "LimiteMaximo", "Coaseguro" })
                capas.Columns.Add(columna);
            capas.Rows.Add("P-1", "0", "", "", "");
            capas.Rows.Add("P-1", "1", "100", "900000", "150");
            // Activator needs a public constructor on each type that takes a logger and a
            // TypeImportDB, and the cast needs the type to implement IAccessValidador.
            var valida = (IAccessValidador)Activator.CreateInstance(tipo, NullLogger.Instance, new TypeImportDB())!;

            valida.ValidaCapas(capas, 1_000_000);

            // Only layer 1's coinsurance is an error; the empty deductible limit of layer 0 yields
            // none.
            Assert.Equal(new[] { "Coaseguro" }, valida.GetFields().Where(f => f.Tipo == RVALIDACION.ERROR).Select(f => f.Campo));
        }

        [Fact]
        public void DisasterCashTakesTheWordsItsMessageNames()
        {
            var tabla = new System.Data.DataTable();
            tabla.Columns.Add("DISASTER_CASH");
            // The first four words are accepted, so only record 5, "quizá", is flagged.
            foreach (string valor in new[] { "Verdadero", "Falso", "Yes", "No", "quizá" })
                tabla.Rows.Add(valor);
            var valida = new ValidacionActualizado(NullLogger.Instance, new TypeImportDB());
            using var lee = tabla.CreateDataReader();
            // Records are numbered from 1 as the reader advances, the same numbering the validator
            // reports.
            for (int registro = 1; lee.Read(); registro++)
                valida.ValidaEspeciales(lee, registro);

            Assert.Equal(new[] { 5 }, valida.GetFields().Select(f => f.Registro));
        }

        /// <summary>
        /// Writes a workbook with one sheet per entry: a header row, then the rows; text goes to
        /// the shared strings, numbers stay numeric cells.
        /// </summary>
        private static void EscribeLibro(string ruta, Dictionary<string, (string[] Cabecera, object[][] Filas)> hojas)
        {
            using var documento = SpreadsheetDocument.Create(ruta, SpreadsheetDocumentType.Workbook);
            var libro = documento.AddWorkbookPart();
            libro.Workbook = new Workbook(new Sheets());
            var textos = libro.AddNewPart<SharedStringTablePart>();
            textos.SharedStringTable = new SharedStringTable();
            // Maps each text to its shared-string index in order of first use. The first header,
            // NUM_REGISTRO, gets 0, and every later "SISMO" reuses the index of the first one.
            var indices = new Dictionary<string, int>();
            Cell Celda(object valor)
            {
                if (valor is string texto)
                {
                    if (!indices.TryGetValue(texto, out int id))
                    {
                        id = indices[texto] = indices.Count;
                        textos.SharedStringTable.AppendChild(new SharedStringItem(new Text(texto)));
                    }
                    return new Cell { DataType = CellValues.SharedString, CellValue = new CellValue(id.ToString()) };
                }
                // Non-text values are written with the invariant culture, so 19.43 keeps its dot
                // whatever the current culture.
                return new Cell { CellValue = new CellValue(Convert.ToString(valor, System.Globalization.CultureInfo.InvariantCulture)) };
            }
            uint hojaId = 1;
            foreach (var (nombre, (cabecera, filas)) in hojas)
            {
                var parte = libro.AddNewPart<WorksheetPart>();
                var datos = new SheetData();
                // The last item column of TB_Incisos gets the numeric header 2024.
                object[] encabezado = nombre == "TB_Incisos" ? cabecera.Append<object>(2024).ToArray() : cabecera;
                foreach (var fila in filas.Prepend(encabezado))
                {
                    var row = new Row();
                    for (int c = 0; c < fila.Length; c++)
                    {
                        var celda = Celda(fila[c]);
                        // The rows are counted before this one is appended, so the header lands in
                        // row 1 and the first data row in row 2.
                        celda.CellReference = ColumnaExcel(c) + (datos.ChildElements.Count + 1);
                        row.AppendChild(celda);
                    }
                    datos.AppendChild(row);
                }
                parte.Worksheet = new Worksheet(datos);
                // Sheet ids start at 1 and rise by one for each sheet written.
                libro.Workbook.Sheets.AppendChild(new Sheet { Id = libro.GetIdOfPart(parte), SheetId = hojaId++, Name = nombre });
            }
            libro.Workbook.Save();
        }

        /// <summary>
        /// Turns a zero-based index into column letters. 0 gives A, 25 gives Z, and 26 gives
        /// ColumnaExcel(0) + 'A' = AA. 47, the index of the extra 2024 header, gives AV.
        /// </summary>
        private static string ColumnaExcel(int indice) => indice < 26 ? ((char)('A' + indice)).ToString() : ColumnaExcel(indice / 26 - 1) + (char)('A' + indice % 26);
    }
}
