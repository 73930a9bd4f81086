using System.Text.Json;
using System.Xml.Serialization;

namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>
/// The common form of the converters whose body is an XML document of the GPS classes: the client gets it as JSON.
/// </summary>
public abstract class XmlDocumentConverter<T>() : DelimitedMessageConverter(false)
{
    private static readonly XmlSerializer Serializer = new(typeof(T));
    private static readonly JsonSerializerOptions JsonOptions = new() { IgnoreReadOnlyProperties = true };

    protected override string ToPayload(string sender, string body)
    {
        using StringReader reader = new(body);
        return JsonSerializer.Serialize((T)Serializer.Deserialize(reader)!, JsonOptions);
    }

    protected override string ToBody(string? payload)
    {
        using StringWriter writer = new();
        Serializer.Serialize(writer, JsonSerializer.Deserialize<T>(payload!, JsonOptions));
        return writer.ToString();
    }
}
