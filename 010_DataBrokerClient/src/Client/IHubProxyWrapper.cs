/*
 * Abstraction over a SignalR hub proxy. It registers handlers for server calls with zero, one or
 * two arguments and invokes hub methods, with or without a typed result.
 */
using System;
using System.Threading.Tasks;

namespace DataBrokerClient.Client
{
	public interface IHubProxyWrapper
	{
		void Register(string method, Action args);
		void Register<T>(string method, Action<T> args);
		void Register<T1, T2>(string method, Action<T1, T2> onData);
		Task Invoke(string method, params object[] args);
		Task<T> Invoke<T>(string method, params object[] args);
	}
}
