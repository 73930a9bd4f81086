using WebsocketProxy.Comms.EdProConsole;
using WebsocketProxy.Connections.ChromeOSClient;
using WebsocketProxy.Connections.EdProServer;
using WebsocketProxy.DTO;

namespace WebsocketProxy.Comms.Connections;

/// <summary>
/// One ChromeOS client joined to its own connection to the EdPro server.
/// </summary>
public interface IConnection
{
    string RemoteEndpoint { get; }
    int ClientId { get; set; }
    ClientInformation? ClientInformation { get; }
    IChromeOSClientConnection ClientConnection { get; }
    IEdProServerConnection ServerConnection { get; }
    IEdProConsoleConnectionsManager? EdProConsoleConnectionsManager { get; }

    void AssignClientInformation(ClientInformation clientInformation);
    void SendToClient(string message);
    void SendToServer(string message);
    void Close();
}
