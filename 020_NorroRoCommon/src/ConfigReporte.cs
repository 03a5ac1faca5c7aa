/*
 * Carries the parameters of one report request as plain properties with no logic: ids, names,
 * user, logo, type and the switches Afectados, Generales, Ubicaciones and Zonas.
 */
namespace NorroRo.Common
{
    public class ConfigReporte
    {
        public int EvaluacionId { get; set; }
        public RAMO Ramo { get; set; }
        public string Nombre_Cartera { get; set; }
        public string Evento { get; set; }
        public string Nombre_Evento { get; set; }
        public string SubTipo { get; set; }
        public string Usuario { get; set; }
        public bool Afectados { get; set; }
        public string Logo { get; set; }
        public bool Generales { get; set; }
        public bool Ubicaciones { get; set; }
        public bool Zonas { get; set; }
        public string Tipo { get; set; }
    }
}
