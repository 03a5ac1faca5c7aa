/*
 * Section holding questions P19–P24. Each is an int with only a Display label, no length or range
 * limit, and no note field.
 */
namespace NorroRo.Common
{
    using System.ComponentModel.DataAnnotations;
    public class Vulnerabilidad_Uso
    {
        [Display(Name = "Uso de diseño")]
        public int P19 { get; set; }

        [Display(Name = "Uso de servicio")]
        public int P20 { get; set; }

        [Display(Name = "Condicion actual")]
        public int P21 { get; set; }

        [Display(Name = "Capacidad máxima de personas")]
        public int P22 { get; set; }

        [Display(Name = "Número de ocupantes actual")]
        public int P23 { get; set; }

        [Display(Name = "Número de ocupantes máximo historico")]
        public int P24 { get; set; }
    }

}
