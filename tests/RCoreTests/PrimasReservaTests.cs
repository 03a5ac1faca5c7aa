using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace RCoreTests
{
    /// <summary>
    /// The reserve premium file that LS writes for the web platform, whose result readers (part 019)
    /// take each row's kind from its Primas value: Total, Devengada or NoDevengada.
    /// </summary>
    public class PrimasReservaTests : IClassFixture<Muestra>
    {
        readonly Muestra m;
        public PrimasReservaTests(Muestra muestra) { m = muestra; }

        [Fact]
        public void ReservePremiumRowsAreNamedAsTheWebPlatformReadsThem()
        {
            Assert.True(m.Trabajos[3].codigo == 0, m.Trabajos[3].salida);
            var filas = XDocument.Load(Path.Combine(m.Resultados, "Premiums_Reserve_S.xml")).Root.Elements("Premiums");
            Assert.Equal(new[] { "Total", "Devengada", "NoDevengada" }, filas.Select(f => (string)f.Element("Primas")));
        }
    }
}
