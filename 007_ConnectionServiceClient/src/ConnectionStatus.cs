/*
 * Holds the connection status as a code paired with a message, together with the shared message
 * texts used for each state. A ConnectionStatus cannot be changed after it is built, so
 * ConnectionClient replaces the whole object on every change. Each construction writes an info log
 * line, which makes every status transition appear in the log.
 */
using System.Reflection;
using log4net;

namespace ConnectionServiceClient
{
    public static class StatusMessages
    {
        public static string NotStarted  = "Connection not started";
        public static string Connected = "Connected";
        public static string NotConnected = "Not connected";
        public static string NotRunning = "Connection stopped";
        public static string FailedToOpen = "Failed to open connection";
        public static string RequiresRestart = "Connection requires re-starting";
    }
    
    public class ConnectionStatus
    {
        public StatusCode StatusCode { get;  }

        public string Message { get; }

        public ConnectionStatus(StatusCode statusCode, string message)
        {
            StatusCode = statusCode;
            Message = message;
            // Runs on every construction, including the NotStarted status a new client sets.
            Log.InfoFormat("ConnectionStatus: {0} : {1}", statusCode, message);
        }

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod()?.DeclaringType);
    }
}
