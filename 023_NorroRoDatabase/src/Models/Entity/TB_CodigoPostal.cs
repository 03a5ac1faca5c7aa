/*
 * Lookup row keyed by an int postal code, storing two longitude and latitude pairs labelled FPL
 * and EPL, with a database-generated identity as key.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace NorroRo.Database.Models.Entity
{
    public class TB_CodigoPostal
    {
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.Identity)]
        public int Id { get; set; }
        public int CP { get; set; }
        public double LongitudFPL { get; set; }
        public double LatitudFPL { get; set; }
        public double LongitudEPL { get; set; }
        public double LatitudEPL { get; set; }
    }
}
