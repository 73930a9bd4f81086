using Microsoft.Extensions.Logging;
using System.Text.Json;
using WebsocketProxy.Comms.ChromeOSClient;
using WebsocketProxy.Comms.EdProConsole;
using WebsocketProxy.Comms.MessageHandlers;
using WebsocketProxy.Connections.ChromeOSClient;
using WebsocketProxy.Connections.EdProServer;
using WebsocketProxy.DTO;

namespace WebsocketProxy.Comms.Connections;

/// <summary>
/// Joins one ChromeOS client's WebSocket to its connection to the server: client messages go to
/// the ChromeOS handler (or the proxy handler when they are meant for the proxy), server messages
/// to the server handler. When one side closes, the other is closed too.
/// </summary>
public class Connection : IConnection
{
    private readonly ILogger<Connection> _logger;
    private readonly IMessageHandler _chromeOSMessageHandler;
    private readonly IMessageHandler _proxyMessageHandler;
    private readonly IServerMessageHandler _serverMessageHandler;

    public Connection(
        ILogger<Connection> logger,
        string remoteEndpoint,
        IChromeOSClientConnection clientConnection,
        IEdProServerConnection serverConnection,
        IEdProConsoleConnectionsManager? edProConsoleConnectionsManager,
        IMessageHandlerFactory messageHandlerFactory)
    {
        _logger = logger;
        RemoteEndpoint = remoteEndpoint;
        ClientConnection = clientConnection;
        ServerConnection = serverConnection;
        EdProConsoleConnectionsManager = edProConsoleConnectionsManager;
        _chromeOSMessageHandler = messageHandlerFactory.CreateChromeOSMessageHandler(this);
        _proxyMessageHandler = messageHandlerFactory.CreateProxyMessageHandler(this);
        _serverMessageHandler = messageHandlerFactory.CreateEdProServerMessageHandler(this);

        ClientConnection.MessageReceived += OnClientMessageReceived;
        ClientConnection.ConnectionClosed += (_, _) => ServerConnection.Close();
        ServerConnection.MessageReceived += (_, message) => _serverMessageHandler.HandleMessage(message);
        ServerConnection.ConnectionClosed += (_, _) => _ = ClientConnection.Close();
    }

    public string RemoteEndpoint { get; }
    public int ClientId { get; set; }
    public ClientInformation? ClientInformation { get; private set; }
    public IChromeOSClientConnection ClientConnection { get; }
    public IEdProServerConnection ServerConnection { get; }
    public IEdProConsoleConnectionsManager? EdProConsoleConnectionsManager { get; }

    public void AssignClientInformation(ClientInformation clientInformation)
    {
        ClientInformation = clientInformation;
    }

    public void SendToClient(string message)
    {
        _ = ClientConnection.Send(message);
    }

    public void SendToServer(string message)
    {
        ServerConnection.Send(message);
    }

    public void Close()
    {
        ServerConnection.Close();
        _ = ClientConnection.Close();
    }

    private void OnClientMessageReceived(object? sender, string json)
    {
        Message? message;
        try
        {
            message = JsonSerializer.Deserialize<Message>(json);
        }
        catch (JsonException)
        {
            message = null;
        }
        if (message == null)
        {
            _logger.LogWarning("Invalid message from Client {0}", RemoteEndpoint);
            return;
        }
        try
        {
            (message.IsProxyMessage ? _proxyMessageHandler : _chromeOSMessageHandler).HandleMessage(message);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Failed to handle {0} from Client {1}", message.Command, RemoteEndpoint);
        }
    }
}
