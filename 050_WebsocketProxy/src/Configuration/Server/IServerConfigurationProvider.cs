/*
 * Declares a single method that returns the server's configuration object.
 */
namespace WebsocketProxy.Configuration.Server;

public interface IServerConfigurationProvider
{
	ServerConfiguration GetServerConfiguration();
}
