/*
 * Pairs a request name with a function that binds it to a hub proxy.
 */
using System;

namespace ConnectionServiceClient
{
    public class Binding
    {
        public string Request;
        public Func<IHubProxyWrapper, IDisposable> BindingFunction;
    }
}
