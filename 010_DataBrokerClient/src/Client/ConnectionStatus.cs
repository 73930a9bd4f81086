/*
 * Holds fixed status message texts, plus an immutable pairing of a StatusCode with a message, both
 * set once in the constructor.
 */
namespace DataBrokerClient.Client
{
    public static class StatusMessages
    {
        public static string NotStarted = "Connection not started";
        public static string Connected = "Connected";
        public static string NotConnected = "Not connected";
        public static string NotRunning = "Connection stopped";
        public static string FailedToOpen = "Failed to open connection";
    }

    public class ConnectionStatus
    {
        public StatusCode StatusCode { get; }

        public string Message { get; }

        public ConnectionStatus(StatusCode statusCode, string message)
        {
            StatusCode = statusCode;
            Message = message;
        }
    }
}
