using Microsoft.Extensions.Logging;
using System.Net;
using System.Net.WebSockets;
using WebsocketProxy.Comms.Connections;
using WebsocketProxy.Comms.EdProConsole;
using WebsocketProxy.Comms.MessageConversion;
using WebsocketProxy.Comms.MessageHandlers;
using WebsocketProxy.Configuration.Server;
using WebsocketProxy.Connections.ChromeOSClient;
using WebsocketProxy.Connections.EdProServer;
using WebsocketProxy.Cryptography;
using WebsocketProxy.Utilities.PreSharedData;

namespace WebsocketProxy;

/// <summary>
/// The WebSocket listener for the ChromeOS clients: each client gets its own Connection to the server.
/// </summary>
public class ProxyServer
{
    private readonly ILoggerFactory _loggerFactory;
    private readonly ILogger<ProxyServer> _logger;
    private readonly ServerConfiguration _serverConfiguration;
    private readonly ICryptographicFunctions _cryptographicFunctions = new CryptographicFunctions();
    private readonly IMessageHandlerFactory _messageHandlerFactory;
    private readonly HttpListener _listener = new();

    public ProxyServer(ILoggerFactory loggerFactory, IServerConfigurationProvider serverConfigurationProvider)
    {
        _loggerFactory = loggerFactory;
        _logger = loggerFactory.CreateLogger<ProxyServer>();
        _serverConfiguration = serverConfigurationProvider.GetServerConfiguration();
        _messageHandlerFactory = new MessageHandlerFactory(
            loggerFactory.CreateLogger<IMessageHandlerFactory>(),
            loggerFactory.CreateLogger<Comms.MessageHandlers.ChromeOS.ChromeOSMessageHandler>(),
            loggerFactory.CreateLogger<Comms.MessageHandlers.Server.ServerMessageHandler>(),
            loggerFactory.CreateLogger<Comms.MessageHandlers.Proxy.ProxyMessageHandler>(),
            _cryptographicFunctions,
            new PreSharedDataProvider(_serverConfiguration),
            new MessageConverter());
        _listener.Prefixes.Add(_serverConfiguration.ListenPrefix);
    }

    public void Start()
    {
        _listener.Start();
        _logger.LogInformation("Listening for clients on {0}, server at {1}:{2}",
            _serverConfiguration.ListenPrefix, _serverConfiguration.ServerAddress, _serverConfiguration.ServerPort);
        _ = AcceptClients();
    }

    public void Stop()
    {
        try
        {
            _listener.Close();
        }
        catch (InvalidOperationException)
        {
            // closing a connection whose WebSocket has already ended finds its stream disposed (ObjectDisposedException)
            // or no longer writable
        }
    }

    private async Task AcceptClients()
    {
        while (_listener.IsListening)
        {
            HttpListenerContext context;
            try
            {
                context = await _listener.GetContextAsync();
            }
            catch (Exception)
            {
                return;
            }
            _ = AcceptClient(context);
        }
    }

    private async Task AcceptClient(HttpListenerContext context)
    {
        if (!context.Request.IsWebSocketRequest)
        {
            context.Response.StatusCode = 400;
            context.Response.Close();
            return;
        }
        try
        {
            HttpListenerWebSocketContext webSocketContext = await context.AcceptWebSocketAsync(null);
            string remoteEndpoint = context.Request.RemoteEndPoint.ToString();
            _logger.LogInformation("Client connected: {0}", remoteEndpoint);
            ChromeOSClientConnection clientConnection = new(_loggerFactory.CreateLogger<ChromeOSClientConnection>(), webSocketContext.WebSocket, remoteEndpoint);
            EdProServerConnection serverConnection = new(_loggerFactory.CreateLogger<EdProServerConnection>(), _serverConfiguration, _cryptographicFunctions);
            _ = new Connection(_loggerFactory.CreateLogger<Connection>(), remoteEndpoint, clientConnection, serverConnection,
                new EdProConsoleConnectionsManager(_loggerFactory.CreateLogger<EdProConsoleConnectionsManager>()), _messageHandlerFactory);
            await clientConnection.ListenForMessages();
        }
        catch (Exception ex)
        {
            _logger.LogWarning("Client connection failed: {0}", ex.Message);
        }
    }
}
