/*
 * Builds a command string addressed to one client: a header followed by the data.
 */
namespace Client
{
    public class ConsoleMessage
    {
        public string ClientId { get; }
        public string Message { get; }

        public ConsoleMessage(string clientId, string command, string data)
        {
            ClientId = clientId;
            Message = CommandHeader(command, clientId) + data;
        }

        public static string CommandHeader(string command, string targetClientId = "")
        {
            return command + "\u0001" + targetClientId + "\u0002";
        }
    }
}
