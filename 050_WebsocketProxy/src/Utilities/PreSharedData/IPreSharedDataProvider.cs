using WebsocketProxy.Configuration.Server;

namespace WebsocketProxy.Utilities.PreSharedData;

public interface IPreSharedDataProvider
{
	/// <summary>
	/// Input a CA random challenge after previously having provided
	/// the provider with the PC Agent's random challenge and the CA's public key.
	/// </summary>
	byte[] GetPreSharedData(byte[] input);
}
