/*
 * Scale band with a double range, min and max, an int array color and a legend string.
 */
namespace NorroRo.Common.PDF
{
    public class Escalas
    {
        public double range { get; set; }
        public double min { get; set; }
        public double max { get; set; }
        public int[] Color { get; set; }
        public string Leyenda { get; set; }
    }
}
