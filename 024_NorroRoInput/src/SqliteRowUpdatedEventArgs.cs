using System.Data;
using System.Data.Common;

namespace NorroRo.Input
{
    /// <summary>
    /// Provides access to event data for the OnRowUpdated event.
    /// </summary>
    public class SqliteRowUpdatedEventArgs : RowUpdatedEventArgs
    {
        /// <summary>
        /// Initializes a new instance of a SqliteRowUpdatedEventArgs class.
        /// </summary>
        public SqliteRowUpdatedEventArgs(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) : base(dataRow, command, statementType, tableMapping)
        {
        }
    }
}
