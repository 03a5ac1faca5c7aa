/*
 * Coordinates holds a nullable latitude, longitude and postal code plus an identifier, so any of
 * them may be absent. CoordinateResult always carries both numbers.
 */
namespace NorroRo.Common
{
    public class Coordinates
    {
        public double? Latitud { get; set; }
        public double? Longitud { get; set; }
        public int? CodigoPostal { get; set; }
        public string Identificador { get; set; }
    }

    public class CoordinateResult
    {
        public double Latitud { get; set; }
        public double Longitud { get; set; }
    }
}
