/*
 * Per-state setting that pairs the CVE_ENT and CLAVE strings with an int array Color.
 */
namespace NorroRo.Common.PDF
{
    public class Configuracion_Estado
    {
        public string CVE_ENT { get; set; }
        public string CLAVE { get; set; }
        public int[] Color { get; set; }
    }
}
