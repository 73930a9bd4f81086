/*
 * Defines a disposable cloud connection that connects, reports its status, sends heartbeats and
 * sends server events.
 */
using System;

namespace ConnectionServiceClient
{
    public interface ICloudConnector : IEventChannel, IDisposable
    {
        bool IsConnected { get; }
        void Connect();
        ConnectionStatus Status { get; }
        void SendHeartbeat();
    }
}
