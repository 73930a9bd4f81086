using System;
using System.Threading.Tasks;

namespace ConnectionServiceClient
{
    /// <summary>
    /// Wraps around <see cref="Microsoft.AspNet.SignalR.Client.IHubProxy"/> in order to facilitate testing.
    /// </summary>
    public interface IHubProxyWrapper
    {
        IDisposable On(string eventName, Action onData);

        IDisposable On<T>(string eventName, Action<T> onData);

        IDisposable On<T1, T2>(string eventName, Action<T1, T2> onData);

        Task Invoke(string method, params object[] args);
    }
}
