/*
 * Holds a status string and a message; the connection counts as up only when the status is exactly
 * "Connected".
 */
namespace ServerApp;

public class ConnectionStatus
{
    public string Status { get; }
    public bool IsConnected => Status == "Connected";
    public string Message { get; }

    public ConnectionStatus(string status, string message)
    {
        Message = message;
        Status = status;
    }
}
