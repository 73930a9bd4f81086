/*
 * Handles proxy-level commands that a client sends as JSON `Message`s. `HandleMessage` switches on
 * the command, deserializes the payload into a typed object and acts on the connection:
 * registering client details and starting server authentication, relaying thumbnails, opening a
 * console link, or wrapping a message in an ECHO frame for the server. Commands it does not
 * recognise are ignored. Exceptions from deserialization, base64 decoding or conversion are not
 * caught here and reach the caller of `HandleMessage`.
 */
using Microsoft.Extensions.Logging;
using System.Text;
using System.Text.Json;
using WebsocketProxy.Comms.ChromeOSClient;
using WebsocketProxy.Comms.Connections;
using WebsocketProxy.Comms.EdProConsole;
using WebsocketProxy.Comms.MessageConversion;
using WebsocketProxy.Comms.MessagePayloads;
using WebsocketProxy.DTO;

namespace WebsocketProxy.Comms.MessageHandlers.Proxy;

public class ProxyMessageHandler(
    ILogger<ProxyMessageHandler> logger,
    IConnection connection,
    IMessageConverter messageConverter) : IMessageHandler
{
    private readonly ILogger<ProxyMessageHandler> _logger = logger;
    private readonly IConnection _connection = connection;
    private readonly IMessageConverter _messageConverter = messageConverter;

    public void HandleMessage(Message message)
    {
        switch (message.Command)
        {
            case "ClientInformation":
                {
                    // A null payload, or the JSON literal "null", leaves `clientInfo` null, and
                    // nothing is registered or sent.
                    ClientInformation? clientInfo = ConvertPayload<ClientInformation>(message.Payload);
                    if (clientInfo == null)
                    {
                        _logger.LogWarning("Failed to register Client Information");
                        return;
                    }
                    _connection.AssignClientInformation(clientInfo);

                    // The salt must already be set, because the `!` does no check at run time and
                    // `Encoding.GetString` throws on null. `ServerMessageHandler` later uses the
                    // same salt bytes as the key when it answers CHALLENGE_L2.
                    string authenticateMessage = "AUTHENTICATE_L2\x02" + Encoding.ASCII.GetString(_connection.ServerConnection.Salt!);

                    // The server connection is opened before the AUTHENTICATE_L2 text is sent, so
                    // the send has a live connection to go through.
                    _connection.ServerConnection.Connect();

                    _connection.SendToServer(authenticateMessage);
                    break;
                }
            case "Thumbnail":
                {
                    HandleThumbnail(message.Payload!);
                    break;
                }
            case "DesktopSendAccepted":
                {
                    HandleDesktopSendAccepted(message.Payload!);
                    break;
                }
            case "Forward":
                {
                    HandleForward(message.Payload!);
                    break;
                }
            default:
                {
                    break;
                }
        }
    }

    private void HandleDesktopSendAccepted(string payload)
    {
        _logger.LogInformation("DesktopSendAccepted payload: {Payload}", payload);
        DesktopSend? desktopSend = ConvertPayload<DesktopSend>(payload);
        if (desktopSend == null)
        {
            _logger.LogWarning("Failed to convert DesktopSendAccepted");
            return;
        }
        IEdProConsoleConnectionsManager? consoleManager = _connection.EdProConsoleConnectionsManager;
        if (consoleManager == null)
        {
            _logger.LogWarning("ConsoleConnectionsManager is null");
            return;
        }
        consoleManager.ConnectToConsole(desktopSend);
    }

    private void HandleThumbnail(string payload)
    {
        Thumbnail? thumbnail = ConvertPayload<Thumbnail>(payload);
        if (thumbnail == null)
        {
            _logger.LogWarning("Failed to convert Thumbnail");
            return;
        }
        if (string.IsNullOrEmpty(thumbnail.ThumbnailData))
        {
            _logger.LogWarning("Thumbnail data is null or empty");
            return;
        }
        EdProThumbnail edProThumbnail = GetEdProThumbnail(thumbnail);
        _connection.EdProConsoleConnectionsManager?.SendThumbnail(edProThumbnail);
    }

    private EdProThumbnail GetEdProThumbnail(Thumbnail thumbnail)
    {
        // Expects data-URL style text such as "data:image/png;base64,iVBOR...", keeping only the
        // segment between the first and second comma. With no comma, `[1]` throws
        // `IndexOutOfRangeException`, and invalid base64 makes `FromBase64String` throw
        // `FormatException`.
        string? dataStr = thumbnail.ThumbnailData.Split(',')[1];
        byte[] data = Convert.FromBase64String(dataStr);
        if (data.Length == 0)
        {
            _logger.LogWarning("Thumbnail data is empty after conversion");
            throw new ArgumentException("Thumbnail data is empty after conversion");
        }
        return new EdProThumbnail(
            data,
            thumbnail.Width,
            thumbnail.Height
            );
    }

    private void HandleForward(string payload)
    {
        Forward? forward = ConvertPayload<Forward>(payload);
        if (forward == null)
        {
            _logger.LogWarning("Failed to convert Forward");
            return;
        }
        // `Forward.Message` is itself a JSON-serialized `Message`, so the payload is deserialized
        // twice: first the envelope, then the message it wraps.
        Message? wrappedMessage = ConvertPayload<Message>(forward.Message);
        if (wrappedMessage == null)
        {
            _logger.LogWarning("Failed to convert message to forward");
            return;
        }

        // An unknown inner command makes the converter throw `ArgumentException`, which is not
        // caught here.
        string? convertedMessage = _messageConverter.Convert(wrappedMessage.Command, wrappedMessage);
        if (string.IsNullOrEmpty(convertedMessage))
        {
            _logger.LogWarning("Converted message is null or empty");
            return;
        }

        string? consoles = "";
        // Builds a comma-terminated list, so IDs [3, 7] give "3,7,", and an empty list gives "".
        foreach (int consoleId in forward.ConsoleIds)
        {
            consoles += consoleId.ToString() + ",";
        }
        string? proxyMessageHandler = "ECHO" + '\u0001' + '\u0001' + consoles + '\u0001' + wrappedMessage.Command + '\u0001' + _connection.ClientId + '\u0002' + convertedMessage;
        _logger.LogInformation("Forwarding ECHO message to Server: {Message}", wrappedMessage.Command);
        _connection.SendToServer(proxyMessageHandler);
    }

    /// <summary>
    /// Returns `default` only for a null string. Malformed JSON makes `JsonSerializer.Deserialize`
    /// throw `JsonException`.
    /// </summary>
    private T? ConvertPayload<T>(string? payload)
    {
        if (payload == null)
        {
            _logger.LogWarning("Expected a payload of type T, but found null");
            return default;
        }
        return JsonSerializer.Deserialize<T>(payload);
    }
}
