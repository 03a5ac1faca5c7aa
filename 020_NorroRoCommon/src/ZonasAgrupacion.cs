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

namespace NorroRo.Common.ViewsModels
{
    /// <summary>
    /// One aggregation-zone total of an evaluation's results (TB_Resultado rows summed by ZAGR).
    /// </summary>
    public class ZonaAgrupacion
    {
        public string ZAGR { get; set; }
        public int NUMREG { get; set; }
        public int TotalRegistros { get; set; }
        public double Asegurable { get; set; }
        public double Asegurada { get; set; }
        public double Retenida { get; set; }
        public double GroundUp { get; set; }
        public double PR_T { get; set; }
        public double PR_R { get; set; }
        public double PR_T_AM { get; set; }
        public double PR_R_AM { get; set; }
        public double PR_T_DEV { get; set; }
        public double PR_R_DEV { get; set; }
        public double PR_T_NODEV { get; set; }
        public double PR_R_NODEV { get; set; }
        public double PMAX_T { get; set; }
        public double PMAX_R { get; set; }
    }
}
