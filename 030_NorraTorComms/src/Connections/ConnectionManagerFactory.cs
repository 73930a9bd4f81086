/*
 * Builds the object graph for each accepted WebSocket: a new ClientConnection and a new console
 * proxy manager, joined by a ConnectionManager whose constructor wires their events and starts
 * listening. The four loggers are injected once and shared by every graph this factory builds.
 */
using NorraTor.Comms.Connections.Client;
using NorraTor.Comms.Connections.Console;
using Microsoft.Extensions.Logging;
using System;
using System.Net.WebSockets;

namespace NorraTor.Comms.Connections
{
    /// <summary>
    /// Lets callers create a connection manager from a socket and URI without supplying the loggers
    /// each part needs.
    /// </summary>
    internal interface IConnectionManagerFactory
    {
        ConnectionManager CreateConnection(WebSocket webSocket, Uri uri);
    }

    internal class ConnectionManagerFactory : IConnectionManagerFactory
    {
        readonly ILogger<ConnectionManager> _connectionLogger;
        readonly ILogger<ClientConnection> _clientConnectionLogger;
        readonly ILogger<ConsoleProxyConnection> _consoleConnectionLogger;
        readonly ILogger<ConsoleProxyConnectionManager> _consoleConnectionManagerLogger;

        public ConnectionManagerFactory(
            ILogger<ConnectionManager> connectionLogger,
            ILogger<ClientConnection> clientConnectionLogger,
            ILogger<ConsoleProxyConnection> consoleConnectionLogger,
            ILogger<ConsoleProxyConnectionManager> consoleConnectionManagerLogger)
        {
            _connectionLogger = connectionLogger;
            _clientConnectionLogger = clientConnectionLogger;
            _consoleConnectionLogger = consoleConnectionLogger;
            _consoleConnectionManagerLogger = consoleConnectionManagerLogger;
        }

        public ConnectionManager CreateConnection(WebSocket webSocket, Uri uri)
        {
            var clientConnection = new ClientConnection(_clientConnectionLogger, webSocket, uri);
            // A fresh console manager per client means console links opened for one client are
            // never reachable from another.
            var consoleConnection = new ConsoleProxyConnectionManager(_consoleConnectionManagerLogger, _consoleConnectionLogger);

            return new ConnectionManager(_connectionLogger, clientConnection, consoleConnection);
        }
    }
}
