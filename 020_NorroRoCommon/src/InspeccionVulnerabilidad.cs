/*
 * Holds one vulnerability inspection: general building data as numbered questions with Display
 * labels and length limits, one object per section, lists of structural elements, and stored
 * files. Question numbers continue across the section classes: Uso holds P19–P24, Suelo P25–P28,
 * Cimentacion P29–P33 and Entorno P34–P39. The attributes do nothing by themselves; they take
 * effect only where validation or display metadata is read.
 */
namespace NorroRo.Common
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.DataAnnotations;
    public class InspeccionVulnerabilidad
    {
        public DateTime FechaCreacion { get; set; }

        #region Datos Generales de la Construcción
        [Display(Name = "Amenaza(s)")]
        public int P1 { get; set; }

        /// <summary>
        /// MaxLength counts characters and is checked only when validation runs; the property
        /// itself accepts a string of any length.
        /// </summary>
        [MaxLength(250)]
        [Display(Name = "Nombre del inmueble/zona")]
        public string P5 { get; set; }

        [MaxLength(500)]
        [Display(Name = "Dirección")]
        public string P6 { get; set; }

        [MaxLength(100)]
        [Display(Name = "Colonia/Barrio")]
        public string P7 { get; set; }

        [MaxLength(100)]
        [Display(Name = "Delegación/Municipio")]
        public string P8 { get; set; }

        [MaxLength(100)]
        [Display(Name = "Estado")]
        public string P9 { get; set; }

        [MaxLength(50)]
        [Display(Name = "Código postal")]
        public string P10 { get; set; }

        [MaxLength(250)]
        [Display(Name = "Referencia")]
        public string P11 { get; set; }


        /// <summary>
        /// This is the only non-integer general measure; the surface areas below are whole numbers.
        /// </summary>
        [Display(Name = "Altura sobre nivel del mar")]
        public double P14 { get; set; }

        [MaxLength(250)]
        [Display(Name = "Persona de contacto")]
        public string P15 { get; set; }

        [MaxLength(100)]
        [Display(Name = "Teléfono de contacto")]
        public string P16 { get; set; }

        [Display(Name = "Superficie del terreno [m2]")]
        public int P17 { get; set; }

        [Display(Name = "Superficie del area construida [m2]")]
        public int P18 { get; set; }
        #endregion

        /// <summary>
        /// Each section object stays null until it is assigned; nothing in this class creates them.
        /// </summary>
        public Vulnerabilidad_Uso Uso { get; set; }
        public Vulnerabilidad_Suelo Suelo { get; set; }
        public Vulnerabilidad_Cimentacion Cimentacion { get; set; }
        public Vulnerabilidad_Entorno Entorno { get; set; }
        public Vulnerabilidad_Evaluacion Evaluacion { get; set; }
        public Vulnerabilidad_Estructura Estructura { get; set; }
        public Vulnerabilidad_Contenido Contenido { get; set; }

        public List<Vulnerabilidad_Cimentaciones> Cimentaciones { get; set; }
        public List<Vulnerabilidad_Columnas> Columnas { get; set; }
        public List<Vulnerabilidad_Trabes> Trabes { get; set; }
        public List<Vulnerabilidad_Diagonales> Diagonales { get; set; }
        public List<Vulnerabilidad_Muros> Muros { get; set; }
        public List<Vulnerabilidad_Pisos> Pisos { get; set; }

        /// <summary>
        /// Keeps only file names; FileInspeccion is the type that carries the bytes.
        /// </summary>
        public List<FileStore> Archivos { get; set; }

    }

}
