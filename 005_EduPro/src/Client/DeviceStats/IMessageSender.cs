/*
 * Sends a string payload under a named command; it returns nothing, so no reply reaches the
 * caller.
 */
namespace Client.DeviceStats
{
    public interface IMessageSender
    {
        void Send(string commandName, string data);
    }
}
