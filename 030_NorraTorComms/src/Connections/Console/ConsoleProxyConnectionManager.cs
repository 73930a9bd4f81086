using NorraTor.Comms.Messages.Payloads;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Concurrent;
using System.Net.Sockets;

namespace NorraTor.Comms.Connections.Console
{
    internal class ConsoleProxyConnectionManager
    {
        private readonly ILogger<ConsoleProxyConnectionManager> _logger;
        private readonly ILogger<ConsoleProxyConnection> _connectionLogger;

        private ConsoleProxyConnection _consoleConnection; // currently only supports one connection
        public event EventHandler<byte[]> dataReceived;

        public ConsoleProxyConnectionManager(ILogger<ConsoleProxyConnectionManager> logger, ILogger<ConsoleProxyConnection> connectionLogger)
        {
            _logger = logger;
            _connectionLogger = connectionLogger;
        }

        public void ConnectToConsole(DesktopSend desktopSend)
        {
            var newConn = new ConsoleProxyConnection(_connectionLogger, desktopSend.AESKey, desktopSend.AESIv, desktopSend.UserName, desktopSend.ConsoleId, desktopSend.Scale);
            _logger.LogInformation("Connecting to console...");
            _consoleConnection = newConn;

            if (!newConn.TryConnect(desktopSend.IPAddressList, desktopSend.Port))
            {
                this._logger.LogWarning("Failed to connect to console");
                Stop();
            }

            newConn.dataReceived += (object sender, byte[] data) =>
            {
                dataReceived?.Invoke(this, data);
            };
        }

        public bool SendThumbnail(EdProThumbnail thumbnail)
        {
            if (_consoleConnection != null)
            {
                if (!_consoleConnection.SendThumbnail(thumbnail))
                {
                    _logger.LogError("Removing console connection due to error.");
                    Stop();
                }
            }
            else
            {
                _logger.LogWarning("No console connection available to send thumbnail.");
            }
            return _consoleConnection != null;
        }

        public void Stop()
        {
            _consoleConnection?.Close();
            _consoleConnection = null;
        }
    }
}
