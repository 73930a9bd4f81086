/*
 * Builds the three kinds of message handler, each bound to one connection. The factory holds the
 * loggers, cryptographic functions, pre-shared data provider and message converter received from
 * its constructor, and it passes the same converter instance to every handler it creates. Each
 * `Create` call returns a new handler, and no handler is cached or reused, so a handler lives only
 * as long as its caller keeps it.
 */
using Microsoft.Extensions.Logging;
using WebsocketProxy.Comms.Connections;
using WebsocketProxy.Comms.MessageConversion;
using WebsocketProxy.Comms.MessageHandlers.ChromeOS;
using WebsocketProxy.Comms.MessageHandlers.Proxy;
using WebsocketProxy.Comms.MessageHandlers.Server;
using WebsocketProxy.Cryptography;
using WebsocketProxy.Utilities.PreSharedData;

namespace WebsocketProxy.Comms.MessageHandlers;

public class MessageHandlerFactory(
    ILogger<IMessageHandlerFactory> logger,
    ILogger<ChromeOSMessageHandler> chromeOSMessageHandlerLogger,
    ILogger<ServerMessageHandler> serverMessageHandlerLogger,
    ILogger<ProxyMessageHandler> proxyMessageHandlerLogger,
    ICryptographicFunctions cryptographicFunctions,
    IPreSharedDataProvider preSharedDataProvider,
    IMessageConverter messageConverter)
    : IMessageHandlerFactory
{
    private readonly ILogger<IMessageHandlerFactory> _logger = logger;
    private readonly ILogger<ChromeOSMessageHandler> _chromeOSMessageHandlerLogger = chromeOSMessageHandlerLogger;
    private readonly ILogger<ServerMessageHandler> _serverMessageHandlerLogger = serverMessageHandlerLogger;
    private readonly ILogger<ProxyMessageHandler> _proxyMessageHandlerLogger = proxyMessageHandlerLogger;
    private readonly ICryptographicFunctions _cryptographicFunctions = cryptographicFunctions;
    private readonly IPreSharedDataProvider _preSharedDataProvider = preSharedDataProvider;
    private readonly IMessageConverter _messageConverter = messageConverter;

    public IMessageHandler CreateChromeOSMessageHandler(IConnection connection)
    {
        return new ChromeOSMessageHandler(_chromeOSMessageHandlerLogger, connection, _messageConverter);
    }

    /// <summary>
    /// Only the server-facing handler receives the cryptographic functions and pre-shared data,
    /// because it alone answers the CHALLENGE_L2 handshake.
    /// </summary>
    public IServerMessageHandler CreateEdProServerMessageHandler(IConnection connection)
    {
        return new ServerMessageHandler(_serverMessageHandlerLogger, connection, _cryptographicFunctions, _preSharedDataProvider, _messageConverter);
    }

    public IMessageHandler CreateProxyMessageHandler(IConnection connection)
    {
        return new ProxyMessageHandler(_proxyMessageHandlerLogger, connection, _messageConverter);
    }
}
