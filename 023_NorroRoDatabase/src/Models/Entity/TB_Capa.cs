/*
 * Entity row for one layer of a policy, holding nullable retention, maximum limit, coinsurance and
 * other numeric terms, and tied to its parent TB_Poliza through PolizaId.
 */
using NorroRo.Database.Models.SeedingData;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace NorroRo.Database.Models.Entity
{
    public class TB_Capa
    {
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.Identity)]        
        public int CapaId { get; set; }

        [StringLength(250)]
        public string NumeroCapa { get; set; }

        public double? Retencion { get; set; }

        public double? LimiteMaximo { get; set; }

        public double? Coaseguro { get; set; }

        public double? CP { get; set; }

        public double? X1 { get; set; }

        public double? X2 { get; set; }

        public double? FAC { get; set; }

        
        public int PolizaId { get; set; }

        public TB_Poliza Poliza { get; set; }

    }
}
