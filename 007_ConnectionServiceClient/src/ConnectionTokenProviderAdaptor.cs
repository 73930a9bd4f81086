/*
 * Adapts a plain string-returning delegate to the device client's asynchronous token store. Token
 * calls the delegate on each request and wraps its result in an already-completed task. An
 * exception from the delegate therefore surfaces at the call itself, not inside the returned task.
 */
using System;
using System.Threading.Tasks;
using Taltetra.Device.Client;

namespace ConnectionServiceClient
{
    public class ConnectionTokenProviderAdaptor : IConnectionTokenStore
    {
        private readonly Func<string> _tokenProvider;

        public ConnectionTokenProviderAdaptor(Func<string> tokenProvider)
        {
            _tokenProvider = tokenProvider;
        }
        
        public Task<string> Token()
        {
            var token = _tokenProvider();
            return Task.FromResult(token);
        }
    }
}
