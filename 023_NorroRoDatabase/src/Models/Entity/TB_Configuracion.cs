/*
 * Key-value settings row: a name of up to 250 characters and its configuration text of up to 20000
 * characters, with a generated identity key.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace NorroRo.Database.Models.Entity
{
    public class TB_Configuracion
    {
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.Identity)]
        public int ConfiguracionId { get; set; }

        [MaxLength(250)]
        public string Key { get; set; }


        [MaxLength(20000)]
        public string Configuration { get; set; }
    }
}
