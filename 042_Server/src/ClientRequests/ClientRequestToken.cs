/*
 * Holds one pending request's wait handle and response. The reply handler stores the data and
 * signals; the sender waits, then removes the token from the awaiter's pending set.
 */
using System;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace Server.ClientRequests
{
    public class ClientRequestToken
    {
        public string RequestId;

        private readonly Action<ClientRequestToken> _removeToken;
        private readonly ManualResetEvent _waitEvent = new ManualResetEvent(false);
        private readonly ClientResponse _clientResponse;

        public ClientRequestToken(Action<ClientRequestToken> removeToken)
        {
            _removeToken = removeToken;
            _clientResponse = new ClientResponse();
        }

        public virtual ClientResponse WaitForResponse(TimeSpan timeout)
        {
            var success = _waitEvent.WaitOne(timeout);
            // Removal happens on both success and timeout. A reply that arrives later finds no
            // token and is dropped.
            _removeToken(this);

            // IsComplete only records whether the signal came within the timeout.
            _clientResponse.IsComplete = success;
            
            return _clientResponse;
        }

        public void Complete(JObject data)
        {
            _clientResponse.Data = data;
            _waitEvent.Set();
        }

    }
}
