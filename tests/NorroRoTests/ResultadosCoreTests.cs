/*
 * Tests the result reader against files written into a temporary directory. Each test first asks
 * ValidaArchivosResultados which result files exist for a line, then hands that set to
 * RecuperaResultados, which fills the result model. One test writes a full flood set (general CSV,
 * PML periods XML, reserve XML) and checks a value from each. The other leaves the directory empty
 * and checks that the result keeps its defaults.
 */
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Calculo.Resultados.R_Core;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// The R_Core result reader (019) reads an engine result set: general results (CSV), PML
    /// periods and the reserve file.
    /// </summary>
    public class ResultadosCoreTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so every test starts with an empty directory
        /// of its own, and Dispose removes it with everything written in it.
        /// </summary>
        private readonly string dir = Directory.CreateTempSubdirectory("norroro-res").FullName;

        public void Dispose() => Directory.Delete(dir, true);

        [Fact]
        public void HydroResultSetIsReadIntoTheModel()
        {
            // Each line is a name,value pair. The asserts take ValorAsegurable from
            // TotalInsurableValue (1500), PML_Total from PMLGross (300) and Prima_Retenida from
            // RetainedPremium (9).
            File.WriteAllLines(Path.Combine(dir, "GeneralResults_HIDRO.csv"), new[]
            {
                "TotalInsurableValue,1500", "GrossSumInsured,1200", "RetainedSumInsured,900",
                "PMLGross,300", "PMLRetained,200", "GrossPremium,12", "RetainedPremium,9",
            });
            // TR_n gives a period's year and PML_n its total, and PML_Rn is its retained value. So
            // the second period reads as year 500 with retained 200.
            File.WriteAllText(Path.Combine(dir, "pml_sc_HIDRO.xml"),
                "<PML><PML_Total><TR_T1>100</TR_T1><PML_T1>250</PML_T1><TR_T2>500</TR_T2><PML_T2>300</PML_T2></PML_Total>" +
                "<PML_Retenido><PML_R1>150</PML_R1><PML_R2>200</PML_R2></PML_Retenido></PML>");
            // Each Premiums row becomes one reserve whose kind comes from its Primas text, kept in
            // document order: Total first, then Devengada with Ret 4.
            File.WriteAllText(Path.Combine(dir, "Premiums_Reserve_H.xml"),
                "<DocumentElement><Premiums><Primas>Total</Primas><Tot>12</Tot><Ret>9</Ret></Premiums>" +
                "<Premiums><Primas>Devengada</Primas><Tot>5</Tot><Ret>4</Ret></Premiums></DocumentElement>");

            var lector = new ResultadosCore(NullLogger.Instance) { DirResultados = dir };
            // The returned set records which files were found, and RecuperaResultados reads only
            // what it names.
            var archivos = lector.ValidaArchivosResultados(RAMO.HIDRO, "");
            var resultado = lector.RecuperaResultados(archivos, RAMO.HIDRO);

            Assert.Equal(1500, resultado.ValorAsegurable);
            Assert.Equal(300, resultado.PML_Total);
            Assert.Equal(9, resultado.Prima_Retenida);
            Assert.Equal(new[] { 100, 500 }, resultado.Periodos.Select(p => p.Anio));
            Assert.Equal(200, resultado.Periodos[1].Retenido);
            Assert.Equal(new[] { TipoReserva.TOTAL, TipoReserva.DEVENGADA }, resultado.Reservas.Select(r => r.TipoReserva));
            Assert.Equal(4, resultado.Reservas[1].Ret);
        }

        [Fact]
        public void MissingResultFileGivesAnEmptyResult()
        {
            var lector = new ResultadosCore(NullLogger.Instance) { DirResultados = dir };
            var archivos = lector.ValidaArchivosResultados(RAMO.SISMO, "");
            var resultado = lector.RecuperaResultados(archivos, RAMO.SISMO);

            // With nothing on disk the earthquake entry stays null, and the result keeps zero
            // values and a null period list rather than an empty one.
            Assert.Null(archivos.ResultadosSismo);
            Assert.Equal(0, resultado.ValorAsegurable);
            Assert.Null(resultado.Periodos);
        }
    }
}
