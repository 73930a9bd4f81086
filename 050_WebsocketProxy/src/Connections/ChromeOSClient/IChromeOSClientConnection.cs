/*
 * Declares a connection with string events for received messages and closure, two Send forms,
 * listening, closing and a busy check.
 */
using System.Net.WebSockets;

namespace WebsocketProxy.Connections.ChromeOSClient;

public interface IChromeOSClientConnection
{
	event EventHandler<string> MessageReceived;
	event EventHandler<string> ConnectionClosed;

	Task<bool> Send(string message);
	Task Send(string command, object payload, bool isProxyMessage = false);
	Task ListenForMessages();
	Task<bool> Close();
	bool Busy();
}
