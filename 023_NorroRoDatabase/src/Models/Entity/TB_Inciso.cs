using NorroRo.Database.Models.SeedingData;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using NorroRo.Common;

namespace NorroRo.Database.Models.Entity
{
    /// <summary>
    /// One insured location or group of buildings in a policy. Columns match the upload template.
    /// </summary>
    public class TB_Inciso
    {
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.Identity)]        
        public int Id { get; set; }

        /// <summary>
        /// On a HIDRO row paired with a SISMO row of the same location, the Id of that SISMO row; 0 otherwise.
        /// </summary>
        public int KeyPair { get; set; }

        /// <summary>
        /// identificador unico en el excel -> CONSECUTIVO
        /// </summary>
        public int NUM_REGISTRO { get; set; }

        public RAMO RAMO { get; set; }

        /// <summary>
        /// Nombre del grupo de inmuebles o inmueble -> NOMBRE_RAMO_IND	
        /// </summary>
        public string IDENTIFICADOR { get; set; }

        // SUMAS ASEGURADAS         
        public double INM_VALOR_ASEGURABLE { get; set; }      
        public double CONT_VALOR_ASEGURABLE { get; set; }        
        public double CONSEC_VALOR_ASEGURABLE { get; set; }        
        public double CONVENIO_VALOR_ASEGURABLE { get; set; }
        
        public double? PORCENTAJE_RETENCION { get; set; }

        /// <summary>
        /// Limited to 4 characters.
        /// </summary>
        [StringLength(4)]
        public string TIPO_PRIMER_RIESGO { get; set; }
        // LIMITES MAXIMOS

        public double? COMB_LIMITE_MAXIMO { get; set; }

        public double? INM_LIMITE_MAXIMO { get; set; }

        public double? CONT_LIMITE_MAXIMO { get; set; }

        public double? CONSEC_LIMITE_MAXIMO { get; set; }
        
        public double? CONVENIO_LIMITE_MAXIMO { get; set; }

        //DEDUCIBLES 

        public double? COMB_DEDUCIBLE { get; set; }

        public double? INM_DEDUCIBLE { get; set; }

        public double? CONT_DEDUCIBLE { get; set; }

        public double? CONSEC_DEDUCIBLE { get; set; }

        public double? CONVENIO_DEDUCIBLE { get; set; }

        // COASEGURO

        public double? COMB_COASEGURO { get; set; }

        public double? INM_COASEGURO { get; set; }

        public double? CONT_COASEGURO { get; set; }

        public double? CONSEC_COASEGURO { get; set; }

        public double? CONVENIO_COASEGURO { get; set; }

        #region DATOS GENERALES
        /// <summary>
        /// Required, although an int always has a value, so this check never rejects 0.
        /// </summary>
        [Required]
        public int CLAVE_PAIS { get; set; }
        
        public int? CODIGO_LOCALIZACION { get; set; }

        public double? LONGITUD { get; set; }

        public double? LATITUD { get; set; }
        #endregion

        #region DATOS ARQUITECTONICOS
        
        
        /// <summary>
        /// Si = 1 | No = 0
        /// </summary>
        public short? PRIMERA_LINEA_MAR { get; set; }
        
        public short? PRIMERA_LINEA_LAGO { get; set; }
        
        /// <summary>
        /// M1 ... RW 
        /// </summary>
        [StringLength(50)]
        [Required]
        public string TIPO_CONSTRUCCION { get; set; }
        
        /// <summary>
        /// Habitación ... Otro
        /// </summary>
        public short? USO_INMUEBLE { get; set; }

        /// <summary>
        /// Regular = 0 | Irregular = 1
        /// </summary>
        public short? IRRE_PLANTA { get; set; }

        public short? NUM_PISOS { get; set; }

        public short? ANIO_CONSTRUCCION { get; set; }

        /// <summary>
        /// Si = 1 | No = 0
        /// </summary>
        public short? COLUMNAS_CORTAS { get; set; }
        
        /// <summary>
        /// Si = 1 | No = 0
        /// </summary>
        public short? SOBREPESO { get; set; }

        /// <summary>
        /// Si = 1 | No = 0
        /// </summary>
        public short? GOLPETEO { get; set; }

        /// <summary>
        /// Si = 1 | No = 0
        /// </summary>
        public short? ESQUINA { get; set; }

        /// <summary>
        /// Nivelado = 0 | Desnivelado = 1
        /// </summary>
        public short? IRRE_ELEVACION { get; set; }

        /// <summary>
        /// Si = 1 | No = 0
        /// </summary>
        public short? HUNDIMIENTOS { get; set; }
        
        /// <summary>
        /// Si = 1 | No = 0 
        /// </summary>
        public short? DANIOS_PREVIOS { get; set; }
        
        /// <summary>
        /// Si = 1 | No = 0 
        /// </summary>
        public short? FUE_REPARADO { get; set; }

        /// <summary>
        /// Si = 1 | No = 0 
        /// </summary>
        public short? FUE_REFORZADO { get; set; }

        /// <summary>
        /// An int, while ANIO_CONSTRUCCION is a short.
        /// </summary>
        public int? ANIO_REFUERZO { get; set; }

        /// <summary>
        /// Buena = 0 | Mala = 1 
        /// </summary>
        public short? RUGOSIDAD { get; set; }

        /// <summary>
        /// 1 ... 8
        /// </summary>
        public short? PISO { get; set; }

        public double? SOBREELEVACION_DESPLANTE { get; set; }

        /// <summary>
        /// Ondulada = 0 | Tipo Diente = 1 | Monolitica = 2 
        /// </summary>
        public short? TIPO_CUBIERTA { get; set; }

        /// <summary>
        /// Regular = 0 | Irregular = 1
        /// </summary>
        public short? FORMA_CUBIERTA { get; set; }

        /// <summary>
        /// Si = 1 | No = 0
        /// </summary>
        public short? OBJETOS_CERCA { get; set; }

        /// <summary>
        /// Si = 1 | No = 0
        /// </summary>
        public short? AZOTEA { get; set; }
        
        /// <summary>
        /// Mínimo = 0 | Máximo = 4
        /// </summary>
        public short? TAMANIO_CRISTAL { get; set; }

        /// <summary>
        /// Pequeño = 0 | Grande = 1
        /// </summary>
        public short? TIPO_VENTANAS { get; set; }

        /// <summary>
        /// Ninguno = 0 | Sobrecubiertos = 1 | Descubiertos = 2
        /// </summary>
        public short? TIPO_DOMOS { get; set; }

        /// <summary>
        /// Bueno = 0 | Malo = 1 | Pésimo = 2
        /// </summary>
        public short? SOPORTE_VENTANA { get; set; }
      
        /// <summary>
        /// 0 - 100 | Minimo 5 en intervalos de 5
        /// </summary>
        public short? PORCENTAJE_CRISTAL_FACHADAS { get; set; }

        /// <summary>
        /// 0 - 100 | Minimo 5 en intervalos de 5
        /// </summary>
        public short? PORCENTAJE_DOMOS { get; set; }
        
        /// <summary>
        /// Predominante de fachada = 0 | Llevan fachada de ladrillo o tablaroca = 1 | Fachadas de vidrio = 2
        /// </summary>
        public short? FACHADA { get; set; }

        /// <summary>
        /// Si = 1 | No = 0
        /// </summary>
        public short? MUROS_CONTENCION { get; set; }

        #endregion

        #region DATOS DE NEGOCIOS
        /// <summary>
        /// Máximo número de personas permitidas dentro del inmueble en un momento determinado. -> 0...n
        /// </summary>
        public int? OCUPANTES { get; set; }

        /// <summary>
        /// Reserva = 1 | Públicos = 0
        /// </summary>

        public short? RESERVA { get; set; }
        #endregion
        #region DATOS DE LOCALIZACION

        /// <summary>
        /// Same names as on TB_Capa, here held per location.
        /// </summary>
        public double? CP { get; set; }

        public double? X1 { get; set; }

        public double? X2 { get; set; }

        public double? FAC { get; set; }
        #endregion

        #region DATOS DE CRITERIOS
        /// <summary>
        /// Estimación aproximada de la pérdida por consecuencia de un siniestro (fuego, sismo, explosión, etc.)
        /// 0 ... 12 meses es el default
        /// </summary>
        public int? DANO_CONSECUENCIAL { get; set; }

        /// <summary>
        /// 0 ... 12 meses es el default
        /// </summary>
        public int? DISASTER_CASH { get; set; }

        public string ZONA_TARIFA_AMIS { get; set; }

        /// <summary>
        /// Non-nullable, unlike most of the criteria, so a missing rate is stored as 0.
        /// </summary>
        public double TARIFA_AMIS { get; set; }

        public string TIPO_INMUEBLE_AMIS { get; set; }
        
        #endregion

        /// <summary>
        /// Extra columns from the upload, stored as text up to 20000 characters.
        /// </summary>
        [MaxLength(20000)]
        public string EXTRA_DATA { get; set; }

        public int PolizaId { get; set; }

        public virtual TB_Poliza Poliza { get; set; }

    }
}
