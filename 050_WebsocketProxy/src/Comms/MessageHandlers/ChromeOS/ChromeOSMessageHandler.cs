/*
 * Forwards messages from a ChromeOS client to the server. Each `Message` is translated into server
 * text through the shared converter. If translation throws for any reason, including an unknown
 * command, the message is logged and dropped, and nothing is sent either way.
 */
using Microsoft.Extensions.Logging;
using System.Text.Json;
using WebsocketProxy.Comms.ChromeOSClient;
using WebsocketProxy.Comms.Connections;
using WebsocketProxy.Comms.MessageConversion;

namespace WebsocketProxy.Comms.MessageHandlers.ChromeOS;

public class ChromeOSMessageHandler(
    ILogger<ChromeOSMessageHandler> logger,
    IConnection connection,
    IMessageConverter messageConverter) : IMessageHandler
{
    private readonly ILogger<ChromeOSMessageHandler> _logger = logger;
    private readonly IConnection _connection = connection;
    private readonly IMessageConverter _messageConverter = messageConverter;

    public void HandleMessage(Message message)
    {
        string? convertedMessage = null;
        try
        {
            convertedMessage = _messageConverter.Convert(message.Command, message);
        }
        catch (Exception)
        {
            _logger.LogWarning("Unable to forward message to Server from {0}: {1}", _connection.RemoteEndpoint, message.Command);
            return;
        }

        _logger.LogInformation("Forwarding message to Server from {0}: {1}",
               _connection.RemoteEndpoint,
               message.Command);

        // A ping gets a local PONG back to the client before the converted ping is still sent on
        // to the server, so the client receives its reply even if the server never answers.
        if(message.Command == "PING1")
        {
            Message pong = new Message("PONG", "", true);
            _connection.SendToClient(JsonSerializer.Serialize(pong));
        }
        _connection.SendToServer(convertedMessage);
    }
}
