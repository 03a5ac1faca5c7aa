/*
 * Builds a report model with fixed figures for six states and ten return periods, renders it with
 * GenerateDocument, and checks the PDF's text, page count and images. GeneraDocumento fills the
 * PML chart and the state map into the model passed by ref, so the first test reads them from the
 * model after the call. The chart test calls GraficaPML alone. Crea supplies the model every test
 * starts from; the scenario test adds an earthquake scenario and two event images before
 * rendering.
 */
using System.Drawing;
using System.Globalization;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Common.Interfaces;
using NorroRo.Common.PDF;
using NorroRo.PDF.Reporte;
using UglyToad.PdfPig;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// The executive risk report (025 GenerateDocument) from a filled report model, as the report
    /// service hands it over: the state maps drawn from the shipped states shapefile, the PML
    /// charts, and the PDF with the index moved to page 2.
    /// </summary>
    public class PdfEjecutivoTests
    {
        [Fact]
        public void ExecutiveReportHasItsMapsChartsAndIndex()
        {
            // Both cultures are set to es-MX for the rendering and put back in finally, even when
            // an assertion fails.
            var antes = (CultureInfo.CurrentCulture, CultureInfo.CurrentUICulture);
            CultureInfo.CurrentCulture = CultureInfo.CurrentUICulture = new CultureInfo("es-MX");
            try
            {
                ReporteModel modelo = Crea();
                byte[] bytes = new GenerateDocument(NullLogger.Instance, new Ubicaciones()).GeneraDocumento(ref modelo);

                using var documento = PdfDocument.Open(bytes);
                Assert.Equal(14, documento.NumberOfPages);
                Assert.Contains("ASEGURADORA PRUEBA", documento.GetPage(1).Text);
                Assert.Contains("Índice", documento.GetPage(2).Text);
                // All page texts are joined so a phrase can be found on any page. The 200-year
                // total PML is 1,000,000 + 200 × 3,000 = 1,600,000.
                string texto = string.Concat(documento.GetPages().Select(p => p.Text));
                // The 200-year PML of the model, written out in words by the PML section.
                Assert.Contains("1 millón 600 mil 000.00 pesos", texto);

                // The PML chart, and the map of retained sums with each state in its band's colour.
                using (var grafica = new Bitmap(new MemoryStream(((MemoryStream)modelo.GraficaPML).ToArray())))
                    Assert.Equal((900, 600), (grafica.Width, grafica.Height));
                // The expected colour of each state's band, taken from the model's state
                // breakdown.
                var colores = modelo.Recupera_ConfiguracionSumaRetenida(modelo.sumasAsegurables.SumasAsegurables);
                using var mapa = new Bitmap(new MemoryStream(((MemoryStream)modelo.Grafica_2).ToArray()));
                var enMapa = new HashSet<int>();
                // Every second pixel in both directions is sampled, and masking with 0xFFFFFF
                // drops alpha so only RGB is compared.
                for (int x = 0; x < mapa.Width; x += 2)
                    for (int y = 0; y < mapa.Height; y += 2)
                        enMapa.Add(mapa.GetPixel(x, y).ToArgb() & 0xFFFFFF);
                foreach (var estado in colores)
                    Assert.Contains((estado.Color[0] << 16) | (estado.Color[1] << 8) | estado.Color[2], enMapa);
            }
            finally
            {
                (CultureInfo.CurrentCulture, CultureInfo.CurrentUICulture) = antes;
            }
        }

        [Fact]
        public void PmlChartScalesTheFirstValueInTheAxisUnit()
        {
            // A year-0 PML in thousands below a last PML in millions: the curve is drawn on the plot.
            ReporteModel modelo = Crea();
            // Year 0 drops to 400,000 while the last year, 4500, stays at 1,000,000 + 4,500 ×
            // 3,000 = 14,500,000.
            modelo.Pml[0].PML_Total_Real = 400_000;
            new NorroRo.PDF.GraficaPML(modelo, "MXN").Grafica();
            using var grafica = new Bitmap(new MemoryStream(((MemoryStream)modelo.GraficaPML).ToArray()));
            int azules = 0;
            // Counts pure-blue pixels in the left half of the image; more than 100 shows the start
            // of the curve lies inside the plot.
            for (int x = 0; x < grafica.Width / 2; x++)
                for (int y = 0; y < grafica.Height; y++)
                    if ((grafica.GetPixel(x, y).ToArgb() & 0xFFFFFF) == 0x0000FF) azules++;
            Assert.True(azules > 100, azules.ToString());
        }

        [Fact]
        public void ScenarioPageGivesTheRetainedValueAndTheRetainedLoss()
        {
            ReporteModel modelo = Crea();
            // A PNG from the output's Files_Base folder fills both event images the scenario page
            // needs.
            var png = File.ReadAllBytes(Path.Combine(AppContext.BaseDirectory, "Files_Base", "logo_weltezo.png"));
            modelo.Grafica_EventoUbicaciones = new MemoryStream(png);
            modelo.Grafica_EventoEstados = new MemoryStream(png);
            modelo.Escenario_SISMO = new Escenario_SISMO
            {
                Nombre = "SISMO 2017", Magnitud = "7.1", reporteEscenario = new ReporteEscenario
                {
                    Total_Incisos = "21", ValorRetenido = "30,123,456.00", ValorPerdidaTotal = "1,500,000.00", ValorPerdidaRetenida = "1,200,000.00",
                    ResultadoPorEstado = new List<ResultadoEstado> { new ResultadoEstado { Estado = "Jalisco", Porcentaje = "100%" } }, ResultadoTop = new List<ResultadoRegistrosTop>(),
                },
            };
            byte[] bytes = new GenerateDocument(NullLogger.Instance, new Ubicaciones()).GeneraDocumento(ref modelo);
            using var documento = PdfDocument.Open(bytes);
            string texto = string.Concat(documento.GetPages().Select(p => p.Text));
            // The scenario amounts are preformatted strings, which the page prints after a label
            // and a dollar sign.
            Assert.Contains("Valor retenido: $30,123,456.00", texto);
            Assert.Contains("Pérdida retenida: $1,200,000.00", texto);
        }

        /// <summary>
        /// Supplies two fixed coordinates to GenerateDocument.
        /// </summary>
        private class Ubicaciones : IResultadosUbicacionesHelper
        {
            public IEnumerable<CoordinateResult> GetResultsUbications() => new[] { new CoordinateResult { Latitud = 19.43, Longitud = -99.13 }, new CoordinateResult { Latitud = 20.67, Longitud = -103.35 } };
        }

        /// <summary>
        /// Six states and their sums, which add up to 41,700,000, the total insured sum in Crea;
        /// Yucatán's 0 gives a state with no sum.
        /// </summary>
        private static readonly (string Cve, string Estado, double Suma)[] Estados =
        {
            ("26", "Sonora", 4_000_000), ("19", "Nuevo León", 9_000_000), ("14", "Jalisco", 2_500_000),
            ("09", "Distrito Federal", 25_000_000), ("30", "Veracruz", 1_200_000), ("31", "Yucatán", 0),
        };

        /// <summary>
        /// Derives every figure from one sum v: 80% retained, a mean of v per record, a 0.2% total
        /// premium and a 0.16% retained premium. For Sonora, v = 4,000,000 with 1 record gives a
        /// mean of 4,000,000, a retained sum of 3,200,000, and premiums of 8,000 and 6,400.
        /// </summary>
        private static SumasAsegurables Suma(string cve, string estado, double v, int registros)
        {
            // A count of 0 divides by 1 rather than by zero.
            double media = v / Math.Max(registros, 1);
            return new SumasAsegurables
            {
                CVE = cve, Clave = cve, Estado = estado, Filtro = estado, Value_Filtro = cve,
                Numero_Registros_Real = registros, Numero_Registros = registros.ToString(),
                SumaAsegurable_Real = v, SumaAsegurable = v.ToString("C2"), SumaAsegurada_Real = v, SumaAsegurada = v.ToString("C2"),
                SumaRetenida_Real = v * 0.8, SumaRetenida = (v * 0.8).ToString("C2"),
                AVGSumaAsegurabe_Real = media, AVGSumaAsegurabe = media.ToString("C2"), AVGSumaAsegurada_Real = media, AVGSumaAsegurada = media.ToString("C2"),
                AVGSumaRetenida_Real = media * 0.8, AVGSumaRetenida = (media * 0.8).ToString("C2"),
                PR_T_Real = v * 0.002, PR_T = (v * 0.002).ToString("C2"), PR_R_Real = v * 0.0016, PR_R = (v * 0.0016).ToString("C2"),
            };
        }

        /// <summary>A breakdown (by state, use or structure) over the six states of the shipped shapefile.</summary>
        private static Conceptos Concepto(string nombre)
        {
            // State i gets i + 1 records, from 1 to 6, so the totals row holds 21 records and
            // 41,700,000.
            var lista = Estados.Select((e, i) => Suma(e.Cve, e.Estado, e.Suma, i + 1)).ToList();
            return new Conceptos
            {
                Name = nombre, Label = nombre, SumasAsegurables = lista, Total_Resultados = "21", Porcentaje = 100, Value_Filtro = "09",
                Totales = Suma("", "Total", lista.Sum(s => s.SumaAsegurable_Real), lista.Sum(s => s.Numero_Registros_Real)),
            };
        }

        private static ReporteModel Crea()
        {
            // The retained sum of 33,360,000 is 80% of 41,700,000, matching Retencion and the 0.8
            // factor used in Suma.
            var modelo = new ReporteModel
            {
                Ramo = RAMO.SISMO, Moneda = TIPO_MONEDA.PESOS, MonedaSuffix = "MXN", Nombre_Empresa = "ASEGURADORA PRUEBA",
                Nombre_Cartera = "CARTERA 2024", Fecha_Corte = "31/12/2024", Registros_Valuables_Real = 21,
                Suma_Asegurada_Total = "$41,700,000.00", Suma_Asegurada = "$41,700,000.00", Retencion = "80", Suma_Retencion = "$33,360,000.00",
                Total_Prima = "$83,400.00", Millar_Total_Prima = "2.0", Retenida_Prima = "$66,720.00", Millar_Retenida_Prima = "2.0",
                sumasAsegurables = Concepto("ESTADO"),
                OtrosConceptos = new List<Conceptos> { Concepto("USO"), Concepto("TIPO_ESTRUCTURAL") },
                Errores = new Errores { Total_Errores = "0", SumaAsegurable = "$0.00", SumaAsegurableDetalle = "$0.00", DetalleErrores = new List<ErrorRegistros>() },
                desviacion = new DesviacionEstandard { Label = "Desviación", Total = "$12,000.00", Retenida = "$9,000.00" },
            };
            // Return periods in years. Each PML rises from 1,000,000 total and 800,000 retained at
            // year 0, by 3,000 and 2,000 per year. Its share divides by the total or the retained
            // sum.
            int[] anios = { 0, 50, 100, 200, 500, 1000, 1500, 2000, 2500, 4500 };
            modelo.Pml = anios.Select(a => new PML_Globales
            {
                Anio = a,
                PML_Total_Real = 1_000_000 + a * 3_000, PML_Total = (1_000_000 + a * 3_000).ToString("C2"), PML_Total_P = (1_000_000 + a * 3_000) / 41_700_000.0,
                PML_Retenida_Real = 800_000 + a * 2_000, PML_Retenida = (800_000 + a * 2_000).ToString("C2"), PML_Retenida_P = (800_000 + a * 2_000) / 33_360_000.0,
            }).ToList();
            // Zone values skip year 0; year a gets a × 100, so 4500 gives 450,000.
            modelo.Pml_zonas = Estados.Select((e, i) => new PML_Zona
            {
                Estado = e.Estado, ZAGR = i + 1, Valores = anios.Skip(1).Select(a => new ItemPML { Anio = a, Value = (a * 100.0).ToString("C2") }).ToList(),
            }).ToList();
            // Ruin probability grows as a / 20000, so 4500 gives 0.225.
            modelo.probabilidad_Ruina = anios.Select(a => new Probabilidad_Ruina { Anio = a, PMLTotal = a / 20000.0 }).ToList();
            var items = Estados.Select((e, i) => new ItemTop
            {
                Estado = e.Estado, ZAGR = (i + 1).ToString(), Num_Reg = (i + 1).ToString(), Num_Poliza = "P-" + i, Tipo_Construc = "1",
                Num_Pisos = "3", Uso_Inmueb = "Oficina", Total = e.Suma, Retenida = e.Suma * 0.8,
            }).ToList();
            // Both tops share the same item list and the same totals.
            modelo.top = new Top { Total = "$41,700,000.00", Total_Real = 41_700_000, Retenida = "$33,360,000.00", Retenida_Real = 33_360_000, items = items, Porcentaje = 100 };
            modelo.topIncisos = new Top { Total = "$41,700,000.00", Total_Real = 41_700_000, Retenida = "$33,360,000.00", Retenida_Real = 33_360_000, items = items, Porcentaje = 100 };
            return modelo;
        }
    }
}
