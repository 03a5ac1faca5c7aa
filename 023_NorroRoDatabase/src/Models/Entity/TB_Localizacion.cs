/*
 * Stores one geocoded address: the query text sent, the formatted address returned, its
 * coordinates, the address split into street, number, neighbourhood, postal code, locality, state
 * and country, and a reliability label.
 */
using NorroRo.Database.Models.SeedingData;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace NorroRo.Database.Models.Entity
{
    public class TB_Localizacion
    {
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.Identity)]        
        public int LocalizacionId { get; set; }

        /// <summary>
        /// The query text may run to 500 characters, twice the limit of the returned Direccion.
        /// </summary>
        [MaxLength(500)]
        public string DireccionQuery { get; set; }
        
        [MaxLength(250)]
        public string Direccion { get; set; }

        public double Latitud { get; set; }
        public double Longitud { get; set; }

        // Google API dispone de los siguientes campos en su respuesta

        [MaxLength(250)]
        public string Calle { get; set; }
        [MaxLength(50)]
        public string Numero { get; set; }
        [MaxLength(250)]
        public string Colonia { get; set; }
        /// <summary>
        /// Kept as text here, unlike the int CP of TB_CodigoPostal, so leading zeros are preserved.
        /// </summary>
        [MaxLength(50)]
        public string CP { get; set; }
        [MaxLength(250)]
        public string Localidad { get; set; }
        [MaxLength(250)]
        public string Estado { get; set; }
        [MaxLength(250)]
        public string Pais { get; set; }

        [MaxLength(50)]
        public string Confiabilidad { get; set; }
    }
}
