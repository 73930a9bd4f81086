/*
 * Exposes a SignalR hub proxy through IHubProxyWrapper, so callers depend on an interface. Every
 * member forwards straight to the wrapped proxy and returns its result.
 */
using System;
using System.Threading.Tasks;
using Microsoft.AspNet.SignalR.Client;

namespace ConnectionServiceClient
{
    public class HubProxyWrapper : IHubProxyWrapper
    {
        private readonly IHubProxy _hubProxy;

        public HubProxyWrapper(IHubProxy hubProxy)
        {
            _hubProxy = hubProxy;
        }

        /// <summary>
        /// Each On overload returns the subscription handle from the proxy. Callers keep that
        /// handle and dispose it to unsubscribe.
        /// </summary>
        public IDisposable On(string eventName, Action onData) => _hubProxy.On(eventName, onData);

        public IDisposable On<T>(string eventName, Action<T> onData) => _hubProxy.On<T>(eventName, onData);

        public IDisposable On<T1, T2>(string eventName, Action<T1, T2> onData) => _hubProxy.On(eventName, onData);

        public Task Invoke(string method, params object[] args) => _hubProxy.Invoke(method, args);
    }
}
