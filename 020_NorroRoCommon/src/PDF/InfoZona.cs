/*
 * Zone row holding CVE, state name and AGR, all as strings.
 */
namespace NorroRo.Common.PDF
{
    public class InfoZona
    {
        public string CVE { get; set; }
        public string Estado { get; set; }
        public string AGR { get; set; }
    }
}
