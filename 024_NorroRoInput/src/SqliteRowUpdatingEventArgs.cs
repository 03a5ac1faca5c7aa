using System.Data;
using System.Data.Common;

namespace NorroRo.Input
{
    /// <summary>
    /// Provides access to event data for the OnRowUpdating event.
    /// </summary>
    public class SqliteRowUpdatingEventArgs : RowUpdatingEventArgs
    {
        /// <summary>
        /// Initializes a new instance of a SqliteRowUpdatingEventArgs class.
        /// </summary>
        public SqliteRowUpdatingEventArgs(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) : base(dataRow, command, statementType, tableMapping)
        {
        }
    }
}
