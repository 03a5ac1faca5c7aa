using System.Collections.Generic;

namespace NorroRo.Common.Interfaces
{
    /// <summary>
    /// The import row of a location, one class per portfolio type: what the rows share is the
    /// location they edit (IncisoId; ACTION_INCISO 1 makes a new one), its pair of the other line
    /// (KeyPair), its line, identifier, extra fields and AMIS tariff.
    /// </summary>
    public interface ITB_Inciso_Importacion
    {
        int? IncisoId { get; set; }
        int KeyPair { get; set; }
        RAMO RAMO { get; set; }
        string IDENTIFICADOR { get; set; }
        int ACTION_INCISO { get; set; }
        double TARIFA_AMIS { get; set; }
        string ZONA_TARIFA_AMIS { get; set; }
        string TIPO_INMUEBLE_AMIS { get; set; }
        /// <summary>
        /// Takes the location's extra fields, as stored (a JSON object).
        /// </summary>
        void setExtraData(string extraData);
    }

    /// <summary>
    /// The members every import row carries.
    /// </summary>
    public abstract class Inciso_Importacion : ITB_Inciso_Importacion
    {
        public int? IncisoId { get; set; }
        public int KeyPair { get; set; }
        public RAMO RAMO { get; set; }
        public string IDENTIFICADOR { get; set; }
        public int ACTION_INCISO { get; set; }
        public double TARIFA_AMIS { get; set; }
        public string ZONA_TARIFA_AMIS { get; set; }
        public string TIPO_INMUEBLE_AMIS { get; set; }

        /// <summary>
        /// The extra fields by name; empty when the location has none.
        /// </summary>
        public Dictionary<string, dynamic> ExtraData { get; set; } = new Dictionary<string, dynamic>();

        public void setExtraData(string extraData)
        {
            ExtraData = string.IsNullOrEmpty(extraData) ? new Dictionary<string, dynamic>() : DynamicFields.DeserializeDynamicFields(extraData);
        }
    }
}
