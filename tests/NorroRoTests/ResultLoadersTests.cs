/*
 * Writes engine result files into per-evaluation store folders under a temporary TMP_SISTEMA, then
 * asks ApiTariffServie and PML_Services for the PML at a given return period. Expected values come
 * from EntrePuntos, which interpolates between the two stored points that bracket the period.
 * Store builds each evaluation's folder from the MD5 of its id; EscribeResSisR zips per-model XML
 * metadata; the hydro test fills a .resrh through OLE DB. The quotation test needs a PostgreSQL
 * server and creates and drops its own database, while the other tests touch only the file system.
 */
using System.Data.OleDb;
using System.Xml;
using ICSharpCode.SharpZipLib.Zip;
using Microsoft.Data.Sqlite;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Common.Tarificacion;
using NorroRo.Core.Services;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using NorroRo.Locale;
using WELTEZO.WebAuth.Models.Entities;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// The PML of a stored evaluation through 022's PML_Services and the loaders of part 045: a
    /// quotation's PML asked through ApiTariffServie (on the PostgreSQL server named by NORRORO_PG)
    /// from R_Core's .resSisR, a hydro PML from SistemaR's .resrh, and the failures. The result
    /// files are made here in the form the engines write them.
    /// </summary>
    public class ResultLoadersTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own folder and stores
        /// never collide.
        /// </summary>
        private readonly string dir = Directory.CreateTempSubdirectory("norroro-pml").FullName;
        private readonly IConfiguration configuracion;

        // The default return periods of 027's metadata, and the PML curve the tests store.
        private static readonly double[] TR = { 50, 100, 200, 500, 1000, 1500, 2000, 2500, 4500 };
        /// <summary>
        /// Each PML value pairs with the TR at the same index, for example 12e6 at 2500 years and
        /// 16e6 at 4500. EscribeResSisR multiplies them by the model's factor and halves them for
        /// the retained curve.
        /// </summary>
        private static readonly double[] PML = { 1e6, 2e6, 4e6, 7e6, 9e6, 10e6, 11e6, 12e6, 16e6 };

        public ResultLoadersTests()
        {
            // Only TMP_SISTEMA is configured; Store builds its folders under it.
            configuracion = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string> { ["TMP_SISTEMA"] = dir }).Build();
        }

        public void Dispose()
        {
            SqliteConnection.ClearAllPools();
            // The recursive delete removes every store and file the test wrote.
            Directory.Delete(dir, true);
        }

        private string Store(int evaluacionId)
        {
            // The folder name is the MD5 of the id's decimal text, for example of "7" for
            // evaluation 7.
            string store = Path.Combine(dir, "Store", HashHelper.CreateMD5(evaluacionId.ToString()));
            Directory.CreateDirectory(store);
            return store;
        }

        /// <summary>
        /// A .resSisR as R_Core's saveProjectRReg zips it: each model's metadata as 027's
        /// generaMetadatosXML writes it (PML_Total and PML_Retenido at the default periods, numbers
        /// in the current culture), entries named by their full path, a marker file.
        /// </summary>
        private void EscribeResSisR(string store, params (string modelo, double factor)[] modelos)
        {
            // Files are staged in a separate temporary folder, zipped, and that folder is deleted
            // at the end.
            string temporal = Directory.CreateTempSubdirectory("resSisR").FullName;
            foreach (var (modelo, factor) in modelos)
            {
                XmlDocument xml = new XmlDocument();
                XmlElement datos = xml.CreateElement("Datos_generales");
                xml.AppendChild(datos);
                XmlElement Elemento(XmlElement padre, string nombre, string valor = null)
                {
                    XmlElement e = xml.CreateElement(nombre);
                    if (valor != null) e.InnerText = valor;
                    padre.AppendChild(e);
                    return e;
                }
                // NumPer holds the number of periods, 9.
                Elemento(datos, "NumPer", TR.Length.ToString());
                XmlElement total = Elemento(datos, "PML_Total");
                XmlElement retenido = Elemento(datos, "PML_Retenido");
                // Elements are numbered from 1, from TR_T1/PML_T1 at 50 years up to TR_T9/PML_T9
                // at 4500.
                for (int i = 1; i <= TR.Length; i++)
                {
                    // ToString uses the current culture, matching how the summary says the engine
                    // writes its numbers.
                    Elemento(total, "TR_T" + i, TR[i - 1].ToString());
                    // With factor 3 the 200- and 500-year totals become 12e6 and 21e6, and the
                    // retained ones 6e6 and 10.5e6.
                    Elemento(total, "PML_T" + i, (factor * PML[i - 1]).ToString());
                    Elemento(retenido, "TR_R" + i, TR[i - 1].ToString());
                    Elemento(retenido, "PML_R" + i, (factor * PML[i - 1] / 2).ToString());
                }
                xml.Save(Path.Combine(temporal, modelo + ".datSave.xml"));
                File.WriteAllBytes(Path.Combine(temporal, modelo + ".datSave"), new byte[16]);
            }
            File.WriteAllText(Path.Combine(temporal, "weltezo.cor"), "Reg");
            using (ZipOutputStream zip = new ZipOutputStream(File.Create(Path.Combine(store, "Resultados.resSisR"))))
            {
                zip.SetLevel(9);
                foreach (string archivo in Directory.GetFiles(temporal))
                {
                    byte[] bytes = File.ReadAllBytes(archivo);
                    // Each entry is named by the staged file's full path, and its Size is set from
                    // the byte count before the data is written.
                    zip.PutNextEntry(new ZipEntry(archivo) { IsUnicodeText = true, DateTime = DateTime.Now, Size = bytes.Length });
                    zip.Write(bytes, 0, bytes.Length);
                }
            }
            Directory.Delete(temporal, true);
        }

        /// <summary>The loss at tr between two stored points, linear in the log of the annual rate.</summary>
        private static double EntrePuntos(double tr, double tr0, double tr1, double p0, double p1)
        {
            // The fraction is (ln tr − ln tr0)/(ln tr1 − ln tr0); since the annual rate is 1/tr,
            // this is linear in the log of the rate. For tr 3000 between 2500 and 4500: ln 1.2/ln
            // 1.8 ≈ 0.310, so 12e6 + 0.310·4e6 ≈ 13.24e6.
            return p0 + (Math.Log(tr) - Math.Log(tr0)) / (Math.Log(tr1) - Math.Log(tr0)) * (p1 - p0);
        }

        [Fact]
        public async Task QuotationPmlComesFromTheResSisRModelOfItsLine()
        {
            // Puts Npgsql into its legacy DateTime handling, under which the local DateTime values
            // set below can be stored.
            AppContext.SetSwitch("Npgsql.EnableLegacyTimestampBehavior", true);
            // Names PostgreSQL as the platform's database server for the whole process.
            Environment.SetEnvironmentVariable("NORRORO_DB_SERVER", "POSTGRESQL");
            // Falls back to a local server on port 55432 when NORRORO_PG is not set.
            string servidor = Environment.GetEnvironmentVariable("NORRORO_PG") ?? "Host=127.0.0.1;Port=55432;Username=postgres";
            // A fresh database is named with a GUID on each run, so runs never share data; finally
            // drops it.
            var opciones = new DbContextOptionsBuilder<ApplicationDbContext>().UseNpgsql($"{servidor};Database=norroro_{Guid.NewGuid():N}").Options;
            using var contexto = new ApplicationDbContext(opciones);
            contexto.Database.Migrate();
            try
            {
                var usuario = new AppUser { UserName = "ana", Nombre = "Ana" };
                contexto.Users.Add(usuario);
                // IsAQuote marks the portfolio as a quotation; ObtenPML is then asked by
                // CotizacionId, which is the portfolio's id.
                var cartera = new TB_Cartera { Cartera = "Cotización", IsAQuote = true, TipoCartera = TIPO_CARTERA.ACTUALIZADA, AppUser = usuario, FechaCreacion = DateTime.Now, Moneda = TIPO_MONEDA.PESOS, Estatus = ESTATUS.ACTIVO };
                var poliza = new TB_Poliza { NumPoliza = "C-1", Ramo = RAMO.SISMO, TipoPoliza = TIPO_POLIZA.INDEPENDIENTE, Cartera = cartera, AppUser = usuario, FechaInicio = new DateTime(2024, 1, 1), FechaFin = new DateTime(2024, 12, 31) };
                contexto.TB_Poliza.Add(poliza);
                contexto.SaveChanges();
                // The first SaveChanges gives poliza.PolizaId a value before it is stored in
                // Polizas.
                var evaluacion = new TB_Evaluacion { CarteraId = cartera.CarteraId, Polizas = new[] { poliza.PolizaId }, Identificador = "C-1", AppUserId = usuario.Id, FechaCreacion = DateTime.Now, TipoEvaluacion = TIPO_CALCULO.ACTUALIZADA, Estatus = ESTATUS_EVALUACION.EVALUADO };
                contexto.TB_Evaluacion.Add(evaluacion);
                contexto.SaveChanges();
                // HIDRO is stored at three times SISMO's curve, so an answer taken from the wrong
                // model would be visibly off.
                EscribeResSisR(Store(evaluacion.EvaluacionId), ("HIDRO", 3), ("SISMO", 1));

                // The line is passed as the string "sismo". The period of 3000 lies between the
                // stored 2500 and 4500.
                PMLResult pml = await new ApiTariffServie(configuracion, NullLogger.Instance, contexto).ObtenPML(new ObtenPMLModel { CotizacionId = cartera.CarteraId, Periodo = 3000, Ramo = "sismo" });

                Assert.Equal(1, pml.Estatus);
                Assert.Equal(3000, pml.Resultado.Periodo);
                // The total is about 13.24e6; the retained curve is half, 6e6 to 8e6, giving about
                // 6.62e6.
                Assert.Equal(EntrePuntos(3000, 2500, 4500, 12e6, 16e6), pml.Resultado.PML_T, 3);
                Assert.Equal(EntrePuntos(3000, 2500, 4500, 6e6, 8e6), pml.Resultado.PML_R, 3);
                // 027's metadata holds no ground-up curve.
                Assert.Equal(0, pml.Resultado.PML_G);
            }
            finally
            {
                // EnsureDeleted runs even when an assertion fails, so the per-run database does
                // not outlive the test.
                contexto.Database.EnsureDeleted();
            }
        }

        [Fact]
        public void HydroPmlComesFromTheResRHUnlessAResSisRIsStoredBesideIt()
        {
            string store = Store(7);
            // A .resrh as 028's CProyecto saves it: the PML curve at sacaTR's periods, after a
            // first row of period 0, in TBTR and TBPMLOrigen row for row.
            string resrh = Path.Combine(store, "ProyectoResultado.resrh");
            // The .sys file copied from the output's System folder provides the TBTR and
            // TBPMLOrigen tables the inserts fill.
            File.Copy(Path.Combine(AppContext.BaseDirectory, "System", "ProyectoRH_Mex.sys"), resrh);
            double[] tr = { 0, 50, 100, 200, 500, 1000, 1500, 2500 };
            double[] total = { 0, 1e6, 3e6, 6e6, 8e6, 10e6, 11e6, 13e6 };
            using (var conexion = new OleDbConnection("Data Source=" + resrh + "; Provider=Microsoft.ACE.OLEDB.12.0; Jet OLEDB:Database Password = '';"))
            {
                conexion.Open();
                // Each index inserts one TBTR row and one TBPMLOrigen row, so the two tables line
                // up by row order; the retained loss is 80% of the total.
                for (int i = 0; i < tr.Length; i++)
                {
                    var comando = new OleDbCommand("INSERT INTO TBTR (Tr) VALUES (?)", conexion);
                    comando.Parameters.AddWithValue("@Tr", tr[i]);
                    comando.ExecuteNonQuery();
                    comando = new OleDbCommand("INSERT INTO TBPMLOrigen (Retenida, Total) VALUES (?, ?)", conexion);
                    comando.Parameters.AddWithValue("@Retenida", total[i] * 0.8);
                    comando.Parameters.AddWithValue("@Total", total[i]);
                    comando.ExecuteNonQuery();
                }
            }
            var servicio = new PML_Services(NullLogger.Instance, configuracion, CORE_EVALUACION.PATM, CORE_EVALUACION.RCORE);
            var pedido = new PMLRequest { EvaluacionId = 7, Periodo = 300, Ramo = RAMO.HIDRO };

            ResultPML pml = servicio.CalculaPML(pedido);

            Assert.True(pml.ExitoResult, pml.Mensaje);
            // For 300 between 200 and 500: ln 1.5/ln 2.5 ≈ 0.4425, so 6e6 + 0.4425·2e6 ≈ 6.885e6,
            // and the retained loss is 0.8 of that.
            Assert.Equal(EntrePuntos(300, 200, 500, 6e6, 8e6), pml.Total, 3);
            Assert.Equal(EntrePuntos(300, 200, 500, 6e6, 8e6) * 0.8, pml.Retenida, 3);
            // The rows written carry no ground-up loss, so Grow comes back 0.
            Assert.Equal(0, pml.Grow);

            // Past the curve's last period, its last loss.
            pedido.Periodo = 10000;
            // At 10000, past the last stored period of 2500, the total stays at 13e6.
            Assert.Equal(13e6, servicio.CalculaPML(pedido).Total, 3);

            // R_Core's results of the hydro model replace SistemaR's.
            EscribeResSisR(store, ("SISMO", 1), ("HIDRO", 3));
            // Back to 300, so the R_Core answer can be compared at the same period.
            pedido.Periodo = 300;
            pml = servicio.CalculaPML(pedido);
            Assert.True(pml.ExitoResult, pml.Mensaje);
            // From HIDRO's tripled points, 12e6 + 0.4425·9e6 ≈ 15.98e6; the retained points are
            // half of those.
            Assert.Equal(EntrePuntos(300, 200, 500, 12e6, 21e6), pml.Total, 3);
            Assert.Equal(EntrePuntos(300, 200, 500, 6e6, 10.5e6), pml.Retenida, 3);
        }

        [Fact]
        public void PmlFailsWithoutResultFilesOrWithoutTheLinesModel()
        {
            var servicio = new PML_Services(NullLogger.Instance, configuracion, CORE_EVALUACION.PATM, CORE_EVALUACION.PATM);
            var pedido = new PMLRequest { EvaluacionId = 8, Periodo = 500, Ramo = RAMO.SISMO };

            // Evaluation 8 has no store folder yet, so no result file is found.
            ResultPML pml = servicio.CalculaPML(pedido);
            Assert.False(pml.ExitoResult);
            // The message is compared through CultureHelper, so the test holds whatever language
            // the text is in.
            Assert.Equal(CultureHelper.GetValue("PML_Archivos_Inexistentes"), pml.Mensaje);

            // A .resSisR with no results of the line's model.
            EscribeResSisR(Store(8), ("HIDRO", 1));
            pml = servicio.CalculaPML(pedido);
            Assert.False(pml.ExitoResult);
            Assert.Equal(CultureHelper.GetValue("PML_ERROR_CALCULO"), pml.Mensaje);
        }
    }
}
