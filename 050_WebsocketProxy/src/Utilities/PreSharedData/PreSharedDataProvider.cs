using System.Security.Cryptography;
using System.Text;
using WebsocketProxy.Configuration.Server;

namespace WebsocketProxy.Utilities.PreSharedData;

/// <summary>
/// The pre-shared data for a challenge: the SHA-512 (as lower-case hex) of the configured
/// pre-shared key followed by the challenge input.
/// </summary>
public class PreSharedDataProvider(ServerConfiguration serverConfiguration) : IPreSharedDataProvider
{
    private readonly byte[] _preSharedKey = Encoding.UTF8.GetBytes(serverConfiguration.PreSharedKey);

    public byte[] GetPreSharedData(byte[] input)
    {
        byte[] data = new byte[_preSharedKey.Length + input.Length];
        _preSharedKey.CopyTo(data, 0);
        input.CopyTo(data, _preSharedKey.Length);
        return Encoding.ASCII.GetBytes(Convert.ToHexString(SHA512.HashData(data)).ToLowerInvariant());
    }
}
