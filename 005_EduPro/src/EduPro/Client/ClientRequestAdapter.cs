/*
 * Routes text requests from the client to registered handlers and sends their replies back.
 * ClientRequestAdapter keeps a map from command name to handler. For each request it builds a
 * ClientResponseTransmitter from the request's JSON and the send delegate installed by
 * WireUpSendMessage, runs the matching handler, and turns any handler exception into an error
 * reply. The transmitter echoes the request JSON with a response or error property added and
 * frames it for the send delegate. StubClientResponder is a transmitter that does nothing.
 */
using System;
using System.Collections.Concurrent;
using System.Reflection;
using Newtonsoft.Json.Linq;
using IClientRequestResponder = EduPro.Client.IClientRequestPump;

namespace EduPro.Client
{
    public class ClientRequestAdapter : IClientRequestResponder
    {
        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// This is returned by every ProcessRequest call, so processed messages are always reported
        /// as not passed on.
        /// </summary>
        private const bool PassOnMessage = false;

        private readonly ConcurrentDictionary<string, Action<string, IClientResponseTransmitter>> _handlers = new ConcurrentDictionary<string, Action<string, IClientResponseTransmitter>>();
        private Func<string, string> _sendData;

        public void WireUpSendMessage(Func<string, string> sendData)
        {
            // The delegate must be set before requests arrive, since each transmitter captures it
            // when it is constructed.
            _sendData = sendData;
        }

       public void AddRequestHandler(string command, Action<string, IClientResponseTransmitter> handler)
       {
          // TryAdd keeps the first handler registered for a command; a later registration under
          // the same name is ignored.
          _handlers.TryAdd(command, handler);
       }

        public bool ProcessRequest(string[] command, string data)
        {
            // Element 1 is the request name used for handler lookup and element 0 is only logged,
            // so the array needs at least two elements.
            var request = command[1];
            Log.DebugFormat("{0}:{1}:{2}", command[0], request, data);

            // The JSON is parsed here, outside the try block, so malformed data propagates to the
            // caller instead of becoming an error reply.
            var responder = new ClientResponseTransmitter(request, data, _sendData);

            try
            {
                SendRequestToHandler(data, request, responder);
            }
            catch (Exception ex)
            {
                // A handler exception is reported back to the client with its message placed in
                // the error property.
                responder.SendError(ex.Message);
            }
            return PassOnMessage;
        }

        private void SendRequestToHandler(string data, string request, ClientResponseTransmitter responder)
        {
            // A request with no registered handler is dropped without any reply.
            if (_handlers.TryGetValue(request, out var handler))
            {
                handler(data, responder);
                return;
            }
        }
    }

    public class ClientResponseTransmitter : IClientResponseTransmitter
    {
        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private const char CommandDelimiter = (char) 0x01;
        private const char DataDelimiter    = (char) 0x02;

        private readonly string                            _request;
        private readonly Func<string, string> _sendData;
        private readonly JObject                           _jsonData;

        public ClientResponseTransmitter(string request, string data, Func<string, string> sendData)
        {
            _request  = request;
            _sendData = sendData;
            _jsonData = JObject.Parse(data);

            // The expiry is fixed once, from Timeout at construction time.
            ExpiryTimeUtc = DateTime.UtcNow + Timeout;
        }

        public string MessageId => _jsonData.Value<string>("msgId");

        public TimeSpan Timeout
        {
            get
            {
                TimeSpan timeout;
                // msgTimeout must be TimeSpan text such as "00:01:00" (one minute). A missing or
                // unparsable value falls back to 30 seconds.
                if (TimeSpan.TryParse(_jsonData.Value<string>("msgTimeout"), out timeout))
                {
                    return timeout;
                }
                return TimeSpan.FromSeconds(30.0);
            }
        }

        public DateTime ExpiryTimeUtc{ get;}

        public void SendResponse(string propertyData)
        {
            // The string converts implicitly to a JSON string value.
            JToken jData = propertyData;
            SendResponse(jData);
        }

        public void SendResponse(JToken jToken)
        {
            Send("response", jToken);
        }

        public void SendError(string message)
        {
            JToken jToken = message;
            Send("error", jToken);
        }

        private void Send(string propertyName, JToken jToken)
        {
            // This mutates the stored request object, so a second Send on the same transmitter
            // keeps any property set by the first.
            _jsonData[propertyName] = jToken;
            var data = _jsonData.ToString(Newtonsoft.Json.Formatting.None);
            Log.DebugFormat("{0}:{1}", _request, data);
            // The frame is the literal ClientResponse, the 0x01 delimiter, the request name, the
            // 0x02 delimiter, and then the compact JSON.
            _sendData(string.Format("ClientResponse{0}{1}{2}{3}", CommandDelimiter, _request, DataDelimiter, data));
        }

    }

    public class StubClientResponder : IClientResponseTransmitter
    {
        /// <summary>
        /// All properties keep their defaults: a null id, a zero timeout and a DateTime.MinValue
        /// expiry.
        /// </summary>
        public string MessageId { get; }
        public TimeSpan Timeout { get; }
        public DateTime ExpiryTimeUtc { get; }

        public void SendResponse(string propertyData)
        {
        }

        public void SendResponse(JToken jToken)
        {
        }

        public void SendError(string error)
        {
        }
    }
}
