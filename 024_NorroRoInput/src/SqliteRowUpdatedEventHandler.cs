/*
 * Declares the delegate type for handlers receiving a sender and SqliteRowUpdatedEventArgs.
 */
namespace NorroRo.Input
{
    public delegate void SqliteRowUpdatedEventHandler(object sender, SqliteRowUpdatedEventArgs e);
}
