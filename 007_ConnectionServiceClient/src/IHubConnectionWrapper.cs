/*
 * Abstracts a SignalR client hub connection: it creates hub proxies, starts and stops, exposes
 * request headers, and raises error, closed and state-change events. It also reports its current
 * state and connection id.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.AspNet.SignalR.Client;

namespace ConnectionServiceClient
{
    public interface IHubConnectionWrapper : IDisposable
    {
        IHubProxyWrapper CreateHubProxy(string hubName);
        Task Start();
        void Stop();

        IDictionary<string, string> Headers { get; }

        event Action<Exception> Error;
        event Action Closed;
        event Action<StateChange> StateChanged;

        ConnectionState State { get; }
        string ConnectionId { get; }
    }
}
