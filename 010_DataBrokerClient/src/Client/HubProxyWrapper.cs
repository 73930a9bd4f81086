using System;
using System.Threading.Tasks;
using Microsoft.AspNet.SignalR.Client;

namespace DataBrokerClient.Client
{
    public class HubProxyWrapper : IHubProxyWrapper
    {
        private readonly IHubProxy proxy;

        public HubProxyWrapper(IHubProxy proxy)
        {
            this.proxy = proxy;
        }

        public void Register(string method, Action args)
        {
            proxy.On(method, args);
        }

        public void Register<T>(string method, Action<T> args)
        {
            proxy.On<T>(method, args);
        }

        public void Register<T1, T2>(string method, Action<T1, T2> onData)
        {
            proxy.On(method, onData);
        }

        public Task Invoke(string method, params object[] args)
        {
            return proxy.Invoke(method, args);
        }

        public Task<T> Invoke<T>(string method, params object[] args)
        {
            return proxy.Invoke<T>(method, args);
        }
    }
}
