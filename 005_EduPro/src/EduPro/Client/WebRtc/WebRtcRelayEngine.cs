/*
 * Links the client's request pump to WebRTC code running in an embedded browser, which registers
 * its JavaScript functions through RegisterFunction and calls back into the public handlers. A
 * GetPeerConnectionOffer request stores its responder under the message id, then asks JavaScript
 * for a connection and an offer; SdpOfferCreated answers with the SDP. A UsePeerConnectionAnswer
 * request records which client owns the connection and passes the answer on. OnDataChannelOpen
 * then marks the connection ready, replies OK and starts a heartbeat. Data goes only to ready
 * connections, and a periodic sweep drops responders left unanswered past their expiry.
 */
namespace EduPro.Client.WebRtc
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using System.Reflection;
    using System.Text;
    using System.Threading;
    using System.Threading.Tasks;
    using CefSharp;
    using GarneRo.Core;
    using GarneRo.Core.Messaging.Models;
    using log4net;
    using Newtonsoft.Json;
    using RemoteControl;

    public class WebRtcRelayEngine : IWebRtcRelay, IClientRequestHandler, IDisposable, IEdProJavascriptInterface
    {
        /// <summary>
        /// Pending requests keyed by message id; a responder leaves through TryRemove on success,
        /// or when the sweep finds it expired.
        /// </summary>
        private readonly ConcurrentDictionary<string, IClientResponseTransmitter> _responders;
        /// <summary>
        /// Connections whose data channel has opened; SendData skips any id not listed here.
        /// </summary>
        private readonly HashSet<string> _readyConnections = new HashSet<string>();
        private readonly ConcurrentDictionary<string, ClientInstance> _connectionIdToClientId = new ConcurrentDictionary<string, ClientInstance>();
        /// <summary>
        /// Four bytes at the front of every built message, which BuildMessage copies unchanged.
        /// </summary>
        private readonly byte[] _messagePreamble = new byte[4];
        private readonly Dictionary<string, ITimerWrapper> _connectionHeartbeatTimers = new Dictionary<string, ITimerWrapper>();
        /// <summary>
        /// A one-shot timer that TidyUpStaleRequests rearms itself, so sweeps never overlap.
        /// </summary>
        private readonly Timer _staleRequestCleanupTimer;

        /// <summary>
        /// JavaScript functions, null until registered; each wrapper below returns quietly while
        /// its callback is missing.
        /// </summary>
        private IJavascriptCallback _createOffer;
        private IJavascriptCallback _useAnswer;
        private IJavascriptCallback _createConnection;
        private IJavascriptCallback _sendData;

        /// <summary>
        /// Called from OnDataChannelClosed with the recorded client and the connection id.
        /// </summary>
        public Action<ClientInstance, string> ConnectionClosed { get; set; }
        public int PendingRequestCount => _responders.Count;

        public const int NullFragmentationId = 0xBEEF;
        private const int MinimumFrameSize = 26;
        public static readonly TimeSpan HeartbeatPeriod = TimeSpan.FromSeconds(10);
        private readonly TimeSpan StaleRequestTidyupPeriod = TimeSpan.FromSeconds(10);

        private readonly ITimerWrapperFactory _timerWrapperFactory;

        public WebRtcRelayEngine(ITimerWrapperFactory timerWrapperFactory)
        {
            _timerWrapperFactory = timerWrapperFactory;
            _responders = new ConcurrentDictionary<string, IClientResponseTransmitter>();
            _staleRequestCleanupTimer = new Timer(s =>
            {
                TidyUpStaleRequests();
            }, null, StaleRequestTidyupPeriod, Timeout.InfiniteTimeSpan);
        }


        public void AddHandlersTo(IClientRequestPump pump)
        {
            pump.AddRequestHandler("GetPeerConnectionOffer", HandleGetPeerConnectionOffer);
            pump.AddRequestHandler("UsePeerConnectionAnswer", HandleUsePeerConnectionAnswer);
        }

        private void HandleGetPeerConnectionOffer(string data, IClientResponseTransmitter responder)
        {
            // Runs on the thread pool so the pump's handler returns at once; the reply comes later
            // through the stored responder.
            Task.Run(async () =>
            {
                await HandleGetPeerConnectionOfferAsync(data, responder);
            });
        }

        public async Task HandleGetPeerConnectionOfferAsync(string data, IClientResponseTransmitter responder)
        {
            Log.InfoFormat("HandleGetPeerConnectionOfferAsync: {0}", data);

            var configuration = JsonConvert.DeserializeObject<WebRtcOfferConfiguration>(data);
            var connectionId = configuration.ConnectionId;

            // Stored before any JavaScript call, so SdpOfferCreated can find it by message id.
            _responders.TryAdd(responder.MessageId, responder);

            string messageId = responder.MessageId;
            // The connection is created first and the offer second; both calls carry the message
            // id so the JavaScript side can report back against this request.
            await CreateConnection(messageId, connectionId, JsonConvert.SerializeObject(configuration.IceServers));
            await CreateOffer(connectionId, messageId);
        }

        private void HandleUsePeerConnectionAnswer(string data, IClientResponseTransmitter responder)
        {
            Task.Run(async () =>
            {
                await HandleUsePeerConnectionAnswerAsync(data, responder);
            });
        }

        public async Task HandleUsePeerConnectionAnswerAsync(string data, IClientResponseTransmitter responder)
        {
            var answerDetails = ExtractClientDetails(data);
            // Invalid JSON makes ExtractClientDetails return null, which the null-conditional
            // turns into the error reply; the SDP, connection id and client id are all required.
            if (string.IsNullOrEmpty(answerDetails?.Sdp) || string.IsNullOrEmpty(answerDetails.ConnectionId) || !answerDetails.ClientId.HasValue)
            {
                responder.SendError("No connection information available");
                return;
            }

            // Recorded before the answer is applied, so OnDataChannelClosed can name the client; a
            // repeat answer for the same connection overwrites the entry.
            _connectionIdToClientId[answerDetails.ConnectionId] = new ClientInstance
            {
                ClientId = answerDetails.ClientId.Value,
                SessionId = answerDetails.SessionId,
            };

            Log.InfoFormat("HandleUsePeerConnectionAnswer: {0}", answerDetails);
            _responders.TryAdd(responder.MessageId, responder);

            await UseAnswer(answerDetails.ConnectionId, answerDetails.Sdp, responder.MessageId);
        }

        private static WebRtcAnswer ExtractClientDetails(string data)
        {
            try
            {
                return JsonConvert.DeserializeObject<WebRtcAnswer>(data);
            }
            catch (Exception ex)
            {
                Log.Error("ExtractClientDetails: ", ex);
            }

            return null;
        }

        public void SdpOfferCreated(string messageId, string sdp)
        {
            Log.InfoFormat("SDP: {0}", sdp);

            // Because of TryRemove, each responder is answered here at most once.
            if (_responders.TryRemove(messageId, out var responder))
            {
                responder.SendResponse(sdp);
            }
            else
            {
                Log.ErrorFormat("Could not find responder for: {0}", messageId);
            }
        }

        public void OnDataChannelOpen(string messageId, string connectionId)
        {
            Log.InfoFormat("OnDataChannelOpen: (msgid:{0}): {1}", messageId, connectionId);
            // Marked ready before the reply, so data sent right after the OK is not skipped.
            _readyConnections.Add(connectionId);
            
            if (_responders.TryRemove(messageId, out var responder))
            {
                responder.SendResponse("OK");
            }
            else
            {
                Log.ErrorFormat("Could not find responder for: {0}", messageId);
            }

            // Each open connection gets its own timer that sends a heartbeat every
            // HeartbeatPeriod; OnDataChannelClosed stops and removes it.
            var timer = _timerWrapperFactory.CreateTimer(HeartbeatPeriod);
            timer.TimerExpired += () => { SendHeartbeat(connectionId); };
            timer.Start();
            _connectionHeartbeatTimers.Add(connectionId, timer);
        }

        private async void SendHeartbeat(string connectionId)
        {
            // A buffer of MinimumFrameSize bytes, with NullFragmentationId in its first two bytes
            // and zeros everywhere else.
            var buffer = new byte[MinimumFrameSize];
            buffer.Set(NullFragmentationId, 0);

            await SendData(connectionId, buffer);
        }

        public void OnDataChannelClosed(string connectionId)
        {
            Log.InfoFormat("OnDataChannelClosed: {0}", connectionId);

            // Cleanup runs only for connections with a recorded client; for any other id the ready
            // flag and the heartbeat stay in place.
            if (_connectionIdToClientId.TryGetValue(connectionId, out var clientId))
            {
                ConnectionClosed?.Invoke(clientId, connectionId);
                _readyConnections.Remove(connectionId);
                if (_connectionHeartbeatTimers.TryGetValue(connectionId, out var heartbeatTimer))
                {
                    heartbeatTimer.Stop();
                    _connectionHeartbeatTimers.Remove(connectionId);
                }
                else
                {
                    Log.ErrorFormat("Could not find heartbeat timer for connection with id: {0}", connectionId);
                }
            }
            else
            {
                Log.ErrorFormat("Could not find clientId for connection: {0}", connectionId);
            }
        }

        public void RegisterFunction(string name, IJavascriptCallback javascriptCallback)
        {
            // Unknown names are ignored, and registering a name again replaces the earlier
            // callback.
            switch (name)
            {
                case "createOffer":
                    _createOffer = javascriptCallback;
                    break;
                case "useAnswer":
                    _useAnswer = javascriptCallback;
                    break;
                case "createConnection":
                    _createConnection = javascriptCallback;
                    break;
                case "sendData":
                    _sendData = javascriptCallback;
                    break;
            }
        }

        private async Task CreateConnection(string messageId, string connectionId, string serilizedIceServers)
        {
            if (_createConnection == null)
            {
                return;
            }

            // The arguments are the connection id, the serialized ICE servers and the message id,
            // in that order.
            await _createConnection.ExecuteAsync(connectionId, serilizedIceServers, messageId);
        }

        private async Task CreateOffer(string connectionId, string messageId)
        {
            if (_createOffer == null)
            {
                return;
            }

            await _createOffer.ExecuteAsync(new object[] { connectionId, messageId });
        }

        private async Task UseAnswer(string connectionId, string answer, string messageId)
        {
            if (_useAnswer == null)
            {
                return;
            }

            await _useAnswer.ExecuteAsync(new object[] { connectionId, answer, messageId });
        }

        /// <summary>
        /// Builds the framed message, then sends it through the same ready-connection check as raw
        /// data.
        /// </summary>
        public async Task SendMessage(string connectionId, WebRtcHeader header, string message)
        {
            var buffer = BuildMessage(header, message);
            await SendData(connectionId, buffer);
        }

        private byte[] BuildMessage(WebRtcHeader header, string message)
        {
            var headerJsonBytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(header));
            var messageSizeBytes = Encoding.UTF8.GetBytes(message);

            // The layout is the preamble (4 bytes), the header JSON length as a ushort in machine
            // byte order (2), the header JSON, then the message text, both in UTF-8; a 20-byte
            // header and a 5-byte message make 31 bytes.
            var messageBytes = new byte[_messagePreamble.Length + sizeof(ushort) + headerJsonBytes.Length + messageSizeBytes.Length];
            var j = 0;
            Array.Copy(_messagePreamble, messageBytes, 4);
            j += 4;
            var headerLength = BitConverter.GetBytes((ushort)headerJsonBytes.Length);
            Array.Copy(headerLength, 0, messageBytes, j, headerLength.Length);
            j += 2;
            Array.Copy(headerJsonBytes, 0, messageBytes, j, headerJsonBytes.Length);
            j += headerJsonBytes.Length;
            Array.Copy(messageSizeBytes, 0, messageBytes, j, messageSizeBytes.Length);

            return messageBytes;
        }

        public async Task SendData(string connectionId, byte[] data)
        {
            if (_sendData == null)
            {
                return;
            }

            // Frames for connections that are not yet open, or already closed, are dropped without
            // an error.
            if (_readyConnections.Contains(connectionId))
            {
                await _sendData.ExecuteAsync(connectionId, data);
            }
        }

        public void RemoteDescriptionSuccess(string messageId)
        {
            Log.Info("Remote Description successfully set");
        }

        public void HandleError(string messageId, string error)
        {
            // The responder is kept after an error, so it stays until a success path removes it or
            // the sweep expires it.
            if (_responders.TryGetValue(messageId, out var responder))
            {
                responder.SendError(error);
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                _createOffer?.Dispose();
                _useAnswer?.Dispose();
                _createConnection?.Dispose();
                _sendData?.Dispose();
                // Dispose(WaitHandle) signals once any running sweep has finished, and the wait is
                // capped at one second.
                var handle = new ManualResetEvent(false);
                _staleRequestCleanupTimer.Dispose(handle);
                handle.WaitOne(TimeSpan.FromSeconds(1));
            }
        }

        public void TidyUpStaleRequests()
        {
            // ConcurrentDictionary allows removal while it is being enumerated, so expired entries
            // are dropped in the same pass.
            foreach (var messageResponder in _responders.Where(r => r.Value.ExpiryTimeUtc < DateTime.UtcNow))
            {
                _responders.TryRemove(messageResponder.Key, out _);
            }
            // Rearmed for one more period after each pass.
            _staleRequestCleanupTimer.Change(StaleRequestTidyupPeriod, Timeout.InfiniteTimeSpan);
        }

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
    }
}
