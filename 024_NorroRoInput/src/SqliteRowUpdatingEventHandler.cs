/*
 * Declares the delegate type for handlers receiving a sender and SqliteRowUpdatingEventArgs.
 */
namespace NorroRo.Input
{
    public delegate void SqliteRowUpdatingEventHandler(object sender, SqliteRowUpdatingEventArgs e);
}
