using Microsoft.Extensions.Logging.Abstractions;
using NetTopologySuite.Geometries;
using NetTopologySuite.IO.Esri;
using NorroRo.Common;
using NorroRo.Common.Tarifas;
using NorroRo.Core.Services;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// The AMIS flood tariff of a location through TarifaService, over a zones file of one square
    /// (the Alfa 1 zone of the Yucatán peninsula) written where the service reads it:
    /// Tarifas/TB_ZonasAlfa.shp beside the program.
    /// </summary>
    public class TarifasTests
    {
        static TarifasTests()
        {
            string dir = Path.Combine(AppContext.BaseDirectory, "Tarifas");
            Directory.CreateDirectory(dir);
            var cuadro = new GeometryFactory().CreatePolygon(new[] { new Coordinate(-90, 20), new Coordinate(-88, 20), new Coordinate(-88, 22), new Coordinate(-90, 22), new Coordinate(-90, 20) });
            Shapefile.WriteAllFeatures(new[] { new NetTopologySuite.Features.Feature(cuadro, new NetTopologySuite.Features.AttributesTable { { "ZONA", "a1 Peninsula de Yucatan" } }) }, Path.Combine(dir, "TB_ZonasAlfa.shp"));
        }

        private static InformacionTarifa Tarifa(string construccion, int primeraLineaMar) =>
            new TarifaService(NullLogger.Instance, null).ObtenTarifaInciso(new Localization
            {
                RAMO = RAMO.HIDRO, Latitud = 21, Longitud = -89, NUM_PISOS = 1, PRIMERA_LINEA_MAR = primeraLineaMar, TIPO_CONSTRUCCION = construccion,
            });

        [Fact]
        public void LightBuildingTakesTheSeafrontRateInland()
        {
            // A warehouse (an AMIS light building) inland: the seafront rate of industries.
            InformacionTarifa nave = Tarifa("HMex_BodegaNV_Nave", 2);
            Assert.Equal(("a1 Peninsula de Yucatan", "Industrias", 16.0), (nave.Zona, nave.Inmueble, nave.Tarifa));
            // An office building (solid) inland keeps the inland rate.
            Assert.Equal(5.0, Tarifa("HMex_Oficina", 2).Tarifa);
        }

        [Fact]
        public void SeafrontIsPrimeraLineaMarOne()
        {
            // 1 is seafront (as the import's validator and the engine read it), 2 is not.
            Assert.Equal(6.0, Tarifa("HMex_Casa_Hab", 1).Tarifa);
            Assert.Equal(3.5, Tarifa("HMex_Casa_Hab", 2).Tarifa);
        }

        [Fact]
        public void ConcurrentLookupsEachFindTheirZone()
        {
            // Services of separate requests share the zones file; each lookup still finds its zone.
            var zonas = new System.Collections.Concurrent.ConcurrentBag<string>();
            Parallel.For(0, 400, new ParallelOptions { MaxDegreeOfParallelism = 4 }, _ => zonas.Add(Tarifa("HMex_Casa_Hab", 2).Zona));
            Assert.Equal(400, zonas.Count(z => z == "a1 Peninsula de Yucatan"));
        }
    }
}
