using System.Text.Json;

namespace WebsocketProxy.Configuration.Server;

/// <summary>
/// Reads the ServerConfiguration from the settings file (JSON) beside the program.
/// </summary>
public class ServerConfigurationProvider(string settingsFile) : IServerConfigurationProvider
{
    private readonly string _settingsFile = settingsFile;

    public ServerConfiguration GetServerConfiguration()
    {
        using FileStream stream = File.OpenRead(_settingsFile);
        using JsonDocument document = JsonDocument.Parse(stream);
        return document.RootElement.GetProperty("ServerConfiguration").Deserialize<ServerConfiguration>()
            ?? throw new InvalidDataException("No ServerConfiguration in " + _settingsFile);
    }
}
