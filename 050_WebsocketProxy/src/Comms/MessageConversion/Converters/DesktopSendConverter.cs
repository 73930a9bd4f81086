using System.Globalization;
using System.Text.Json;
using WebsocketProxy.Comms.MessagePayloads;

namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>
/// DESKTOPSEND: a console asks the client to send its desktop. The body's fields are each led by \u0004:
/// addresses, port, AES key, AES IV, scale, then the console's options, the user name and "Thumbnails".
/// </summary>
public class DesktopSendConverter() : DelimitedMessageConverter(false)
{
    private const char Delim4 = '\u0004';
    private const int UserNameField = 17;
    private const int ThumbnailsField = 18;

    protected override string ToPayload(string sender, string body)
    {
        string[] fields = body.Split(Delim4);
        if (fields.Length <= ThumbnailsField)
        {
            throw new ArgumentException("DESKTOPSEND has too few fields");
        }
        int.TryParse(sender, out int consoleId);
        DesktopSend desktopSend = new(
            consoleId,
            fields[1].Split(',', StringSplitOptions.RemoveEmptyEntries),
            int.Parse(fields[2]),
            fields[3],
            fields[4],
            double.Parse(fields[5], CultureInfo.InvariantCulture),
            fields[UserNameField],
            fields[ThumbnailsField] == "Thumbnails");
        return JsonSerializer.Serialize(desktopSend);
    }

    protected override string ToBody(string? payload)
    {
        DesktopSend desktopSend = JsonSerializer.Deserialize<DesktopSend>(payload!)!;
        string[] fields =
        [
            "", string.Join(',', desktopSend.IPAddressList), desktopSend.Port.ToString(), desktopSend.AESKey, desktopSend.AESIv,
            desktopSend.Scale.ToString(CultureInfo.InvariantCulture), "0", "False", "False", "True", "False", "false", "true",
            "False", "False", "", "True", desktopSend.UserName, desktopSend.Thumbnails ? "Thumbnails" : "", "", ""
        ];
        return string.Join(Delim4, fields);
    }
}
