using NorroRo.Common;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace NorroRo.Input.Validation
{
    /// <summary>
    /// Validation contract applied to imported records. Most methods take a reader positioned on
    /// one record along with its number, numReg, for reporting.
    /// </summary>
    public interface IAccessValidador
    {
        List<FieldValidator> GetFields();

        /// <summary>
        /// Returns the asegurable value
        /// </summary>
        double Valida(System.Data.Common.DbDataReader data, int numReg);

        /// <summary>
        /// Validates the layer rows in a DataTable against an asegurable value, such as the one
        /// Valida returns.
        /// </summary>
        void ValidaCapas(System.Data.DataTable data, double ValorAsegurable);

        /// <summary>
        /// Validates the specified reader.
        /// </summary>
        void ValidaGeneral(System.Data.Common.DbDataReader data, int numReg);

        /// <summary>
        /// Validates the specified reader.
        /// </summary>
        double ValidaFinanciero(System.Data.Common.DbDataReader data, int numReg);

        /// <summary>
        /// Validates the specified reader.
        /// </summary>
        void ValidaLocalizacion(System.Data.Common.DbDataReader data, int numReg);

        /// <summary>
        /// Validates the specified reader.
        /// </summary>
        void ValidaEstructura(System.Data.Common.DbDataReader data, int numReg);
    }
}
