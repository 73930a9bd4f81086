namespace WebsocketProxy.Comms.ChromeOSClient;

/// <summary>
/// A message as the ChromeOS client sends and receives it over the WebSocket (JSON).
/// </summary>
public class Message(string command, string? payload, bool isProxyMessage)
{
    public string Command { get; } = command;
    public string? Payload { get; } = payload;
    public bool IsProxyMessage { get; } = isProxyMessage;
}
