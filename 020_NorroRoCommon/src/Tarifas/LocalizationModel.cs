
/*
 * Plain data holders for tariff lookup. Localization carries a point with its RAMO and building
 * traits, and InformacionTarifa holds a returned rate. ZonaRegistro ties one register of a quote
 * to its seismic, alfa and hidro zone descriptors.
 */
namespace NorroRo.Common.Tarifas
{
    public class Localization
    {
        public double Latitud { get; set; }
        public double Longitud { get; set; }
        public RAMO RAMO { get; set; }
        public int NUM_PISOS { get; set; }
        public int PRIMERA_LINEA_MAR { get; set; }

        public string TIPO_CONSTRUCCION { get; set; }
    }

    public class InformacionTarifa
    {
        public double Tarifa { get; set; }
        public string Inmueble { get; set; }
        public string Zona { get; set; }
    }

    public class ITAGSismo
    {
        public string ZONA_SISMO { get; set; }
        public string ZONA_AMIS { get; set; }
        public string ZONA_PERSONALIZADA { get; set; }
    }

    public class IZonaAlfa
    {
        public string ZonasAlfa { get; set; }
    }

    public class IZonasHidro
    {
        /// <summary>
        /// These members are virtual so derived types can override them. ZonaHidro is nullable, so
        /// null means no zone was given rather than zone 0.
        /// </summary>
        public virtual int? ZonaHidro { get; set; }
        public virtual string CVE_ENT { get; set; }
        public virtual string C3ZonasAfec { get; set; }
    }

    public class ZonaRegistro
    {
        public int CotizacionId { get; set; }
        public int NumRegistro { get; set; }
        public ITAGSismo Zona { get; set; }
        public IZonaAlfa ZonaAlfa { get; set; }
        public IZonasHidro ZonaHidro { get; set; }
        /// <summary>
        /// RAMO is a string here, while Localization.RAMO uses the RAMO type, so moving between the
        /// two needs an explicit conversion.
        /// </summary>
        public string RAMO { get; set; }
        public int Estado { get; set; }
    }
}
