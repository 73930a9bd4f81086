/*
 * Declares a server link with message and closure events, synchronous connect, close and send, and
 * a salt.
 */
using WebsocketProxy.Configuration.Server;

namespace WebsocketProxy.Connections.EdProServer;

public interface IEdProServerConnection
{
	event EventHandler<string> MessageReceived;
	event EventHandler<string> ConnectionClosed;

	void Connect();
	void Close();
	bool Send(string message);
	byte[] Salt { get; }
}
