/*
 * Declares a single method that sends a text notification.
 */
namespace NorroRo.Common
{
    public interface IHubService
    {

        void SendNotification(string message);
    }
}
