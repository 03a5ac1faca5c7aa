using System;
using System.Collections.Generic;
using System.Text.Json;

namespace NorroRo.Common
{
    /// <summary>
    /// An aggregation zone set up by the user: a shapefile kept under ShapeStore/NombreZona, for one
    /// line of business. The list is stored as JSON in TB_Configuracion under "ZonasAgrupacion".
    /// </summary>
    public class ZonasAgrupacion
    {
        public Guid ZonaId { get; set; }
        public string NombreZona { get; set; }
        public string FileName { get; set; }
        public RAMO COBERTURA { get; set; }

        public static string SerializeZonas(List<ZonasAgrupacion> zonas) => JsonSerializer.Serialize(zonas);

        public static List<ZonasAgrupacion> DeserializeZonas(string zonas) =>
            string.IsNullOrEmpty(zonas) ? new List<ZonasAgrupacion>() : JsonSerializer.Deserialize<List<ZonasAgrupacion>>(zonas);
    }
}
