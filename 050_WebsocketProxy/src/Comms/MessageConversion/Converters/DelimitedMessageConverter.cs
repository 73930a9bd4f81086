using System.Text.Json;
using WebsocketProxy.Comms.ChromeOSClient;

namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>
/// The common form of the command converters.
/// Server to client: "[consoleId|]COMMAND[\u0001header...]\u0002field\bfield..." becomes a client Message
/// whose payload is a JSON object of the named fields, with "Sender" taken from the last header.
/// Client to server: the payload's named fields joined by \b; a command the client sends to the server
/// itself is prefixed with "COMMAND\u0002", a reply that is forwarded to consoles is the body alone.
/// </summary>
public abstract class DelimitedMessageConverter(bool toServer, params string[] fields) : ISpecificMessageConverter
{
    public const char FieldDelim = '\b';
    public const string SenderField = "Sender";

    private readonly bool _toServer = toServer;
    private readonly string[] _fields = fields;

    public string Convert(Message message)
    {
        string body = ToBody(message.Payload);
        return _toServer ? message.Command + MessageConverter.Delim2 + body : body;
    }

    public string Convert(string message)
    {
        (string command, string sender, string body) = Split(message);
        return JsonSerializer.Serialize(new Message(ClientCommand(command), ToPayload(sender, body), false));
    }

    protected virtual string ClientCommand(string command)
    {
        return command;
    }

    protected virtual string ToBody(string? payload)
    {
        if (_fields.Length == 0 || string.IsNullOrEmpty(payload))
        {
            return "";
        }
        using JsonDocument document = JsonDocument.Parse(payload);
        return string.Join(FieldDelim, _fields.Select(field =>
            document.RootElement.TryGetProperty(field, out JsonElement value)
                ? (value.ValueKind == JsonValueKind.String ? value.GetString() : value.GetRawText())
                : ""));
    }

    protected virtual string ToPayload(string sender, string body)
    {
        Dictionary<string, string> payload = new() { { SenderField, sender } };
        string[] values = _fields.Length == 0 ? [] : body.Split(FieldDelim, _fields.Length);
        for (int i = 0; i < _fields.Length; i++)
        {
            payload[_fields[i]] = i < values.Length ? values[i] : "";
        }
        return JsonSerializer.Serialize(payload);
    }

    /// <summary>Splits a server message into its command, its sender (the last header) and its body.</summary>
    public static (string Command, string Sender, string Body) Split(string message)
    {
        int bodyStart = message.IndexOf(MessageConverter.Delim2);
        string head = bodyStart == -1 ? message : message[..bodyStart];
        string body = bodyStart == -1 ? "" : message[(bodyStart + 1)..];
        int consoleIdEnd = head.IndexOf('|');
        string[] headers = head[(consoleIdEnd + 1)..].Split(MessageConverter.Delim1);
        return (headers[0], headers.Length > 1 ? headers[^1] : "", body);
    }
}
