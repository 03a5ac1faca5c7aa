/*
 * Per row during an update, the base adapter asks the two Create overrides for event arguments,
 * then hands them to OnRowUpdating and OnRowUpdated, which cast them back and raise this class's
 * events.
 */
using System.Data;
using System.Data.Common;
using Microsoft.Data.Sqlite;

namespace NorroRo.Input
{
    /// <summary>
    /// DbDataAdapter over Microsoft.Data.Sqlite (which has none): fills a DataTable from a
    /// SqliteCommand and reports row updates through SqliteRowUpdating/SqliteRowUpdated events.
    /// </summary>
    public class SqliteDataAdapter : DbDataAdapter
    {
        public event SqliteRowUpdatingEventHandler RowUpdating;
        public event SqliteRowUpdatedEventHandler RowUpdated;

        public SqliteDataAdapter(SqliteCommand selectCommand)
        {
            // Only the select command is given here, which is the one Fill reads from.
            SelectCommand = selectCommand;
        }

        protected override RowUpdatingEventArgs CreateRowUpdatingEvent(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping)
        {
            return new SqliteRowUpdatingEventArgs(dataRow, command, statementType, tableMapping);
        }

        protected override RowUpdatedEventArgs CreateRowUpdatedEvent(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping)
        {
            return new SqliteRowUpdatedEventArgs(dataRow, command, statementType, tableMapping);
        }

        protected override void OnRowUpdating(RowUpdatingEventArgs value)
        {
            // The cast holds because CreateRowUpdatingEvent built this argument. With no
            // subscriber, nothing is raised.
            RowUpdating?.Invoke(this, (SqliteRowUpdatingEventArgs)value);
        }

        protected override void OnRowUpdated(RowUpdatedEventArgs value)
        {
            // Same pairing as above, with CreateRowUpdatedEvent.
            RowUpdated?.Invoke(this, (SqliteRowUpdatedEventArgs)value);
        }
    }
}
