/*
 * Report row holding a label with total and retained figures, all as strings.
 */
namespace NorroRo.Common.PDF
{
    public class DesviacionEstandard
    {
        public string Label { get; set; }

        public string Total { get; set; }

        public string Retenida { get; set; }
    }
}
