/*
 * Gathers information from every active client for a console request and returns one combined JSON
 * reply to the client that asked. Get resets the shared state, snapshots the active client keys
 * plus a server entry, starts a 90-second timeout task and broadcasts INFO_GET. Each
 * INFO_GET_RESPONSE is stored until the stored count matches the snapshot. The last expected reply
 * or the timeout, whichever comes first, adds the capture count to the server entry and sends the
 * aggregate to the originator. A new INFO_GET discards any collection in progress.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using ApplicationDataDLL;
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Server.Data;

namespace Server.Services
{
    public class InformationService : ITcpMessageHandlerProvider
    {
        private static readonly ILog Log =
            LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly Func<IEnumerable<ClientKey>> _getActiveClientKeys;
        private readonly Action<string, Func<OperatingSystemType, bool>> _sendMessageToAllClients;
        private readonly Action<int, string, string> _sendMessageToClient;
        private readonly Func<DataSources> _getDataSources;
        /// <summary>
        /// Client id that issued the latest INFO_GET; both the aggregate and any error reply are
        /// sent to it.
        /// </summary>
        private int _originatingClientId;
        /// <summary>
        /// Replies keyed by client and session, including the server's own entry; replaced
        /// wholesale on each INFO_GET.
        /// </summary>
        private Dictionary<ClientKey, JObject> _clientInformation = new Dictionary<ClientKey, JObject>();
        /// <summary>
        /// Snapshot of active keys taken in Get plus ServerKey, so clients that connect later are
        /// never awaited and their replies are ignored.
        /// </summary>
        private List<ClientKey> _expectedClientKeys;
        private const int ServerID = -1;
        private const int ServerSession = -1;
        private static readonly ClientKey ServerKey = new ClientKey(ServerID, ServerSession);
        private static readonly TimeSpan InfoGetResponseTimeout = TimeSpan.FromSeconds(90);
        private CancellationTokenSource _sendFinalResponseOnTimeoutCancellationTokenSource;

        public InformationService(Func<IEnumerable<ClientKey>> getActiveClientKeys,
            Action<string, Func<OperatingSystemType, bool>> sendMessageToAllClients,
            Action<int, string, string> sendMessageToClient, Func<DataSources> getDataSources)
        {
            _sendMessageToClient = sendMessageToClient;
            _getDataSources = getDataSources;
            _getActiveClientKeys = getActiveClientKeys;
            _sendMessageToAllClients = sendMessageToAllClients;

            MessageHandlers = new Dictionary<string, MessageHandler>
            {
                {
                    "INFO_GET",
                    new MessageHandler {Handler = Get, AuthLevel = ClientAuthLevel.Console}
                },
                {
                    "INFO_GET_RESPONSE",
                    new MessageHandler {Handler = GetResponse, AuthLevel = ClientAuthLevel.Workstation}
                }
            };
        }

        public IDictionary<string, MessageHandler> MessageHandlers { get; }

        private void Get(ClientKey clientKey, string data)
        {
            _clientInformation = new Dictionary<ClientKey, JObject>();

            _originatingClientId = clientKey.ClientId;
            // The server entry is added first, so it counts toward ShouldSendAggregateResponse and
            // AddServerResponseData can find it later.
            AddClientInformation(ServerKey, null);

            _expectedClientKeys = _getActiveClientKeys().ToList();
            _expectedClientKeys.Add(ServerKey);

            Log.InfoFormat(@"INFO_GET server message handler sending " + 
                           "INFO_GET to all Windows clients. Expecting {0} currently active " + 
                           "clients to respond. The active client " + 
                           "ids are: {1}.",
                ExpectedKeyCountExcludingServer(),
                ExpectedClientIdsExcludingServer());

            // Cancelling the previous timer keeps a stale timeout from sending this request's
            // partial results early.
            _sendFinalResponseOnTimeoutCancellationTokenSource?.Cancel();
            _sendFinalResponseOnTimeoutCancellationTokenSource = new CancellationTokenSource();
            CancellationToken token = _sendFinalResponseOnTimeoutCancellationTokenSource.Token;

            Task.Run(() =>
            {
                SendFinalResponseOnTimeout(token);
            }, token);

            _sendMessageToAllClients("INFO_GET", clsApplicationData.IsWindowsOperatingSystem);
        }

        private void SendFinalResponseOnTimeout(CancellationToken cancellationToken)
        {
            // If the token is cancelled during the delay, Wait throws and the task ends without
            // sending anything.
            Task.Delay(InfoGetResponseTimeout, cancellationToken).Wait(cancellationToken);

            if (cancellationToken.IsCancellationRequested)
            {
                return;
            }

            Log.InfoFormat("INFO_GET_RESPONSE" +
                           " not all expected responses received from {0} clients. " +
                           "Sending aggregrate response back to the originator anyway after waiting for {1}",
                ExpectedKeyCountExcludingServer(), InfoGetResponseTimeout);
            // With no active clients GetResponse is never called, so this timeout is the only path
            // that sends the aggregate.
            SendFinalResponse();
        }

        private string ExpectedClientIdsExcludingServer()
        {
            return string.Join(", ", ExpectedKeysExcludingServer().Select(n => n.ClientId));
        }

        private IEnumerable<ClientKey> ExpectedKeysExcludingServer()
        {
            return _expectedClientKeys.Where(n => n.ClientId != ServerID);
        }

        private int ExpectedKeyCountExcludingServer()
        {
            // ServerKey is appended exactly once in Get, so subtracting one gives the client
            // count; three active clients give four keys and a logged count of three.
            return _expectedClientKeys.Count - 1;
        }

        private void GetResponse(ClientKey clientKey, string data)
        {
            try
            {
                // Replies from keys outside the snapshot are dropped before they can affect the
                // count.
                if (!_expectedClientKeys.Contains(clientKey))
                {
                    return;
                }

                AddClientInformation(clientKey, data);

                if (!ShouldSendAggregateResponse())
                {
                    // These are the keys still owed: with expected clients 4 and 7 and only 4
                    // stored, this yields [7].
                    List<int> ids = ExpectedKeysExcludingServer().Except(_clientInformation.Keys).Select(k => k.ClientId).ToList();

                    Log.InfoFormat("INFO_GET_RESPONSE received from a client with id {0}." +
                                   " Expecting {1} more responses from clients with " +
                                   "ids: {2}.", 
                        clientKey.ClientId, ids.Count, string.Join(",", ids));
                }
                else
                {
                    // Stops the timeout so it does not send a second aggregate.
                    if (_sendFinalResponseOnTimeoutCancellationTokenSource != null)
                    {
                        _sendFinalResponseOnTimeoutCancellationTokenSource.Cancel();
                    }

                    Log.InfoFormat("INFO_GET_RESPONSE" +
                                   " all expected responses received from {0} clients. " +
                                   "Sending aggregrate response back to the originator.",
                        ExpectedKeyCountExcludingServer());
                    SendFinalResponse();
                }
            }
            catch (Exception e)
            {
                // The originator gets an error object under INFO_GET_RESPONSE in place of the
                // aggregate, and the exception is then rethrown to the caller.
                SendErrorResponse(e);
                Console.WriteLine(e);
                throw;
            }
        }

        private void SendFinalResponse()
        {
            try
            {
                AddCaptureCount();
                SendAggregateResponse();
            }
            catch (Exception e)
            {
                SendErrorResponse(e);
                Console.WriteLine(e);
                throw;
            }
        }

        private void SendErrorResponse(Exception e)
        {
            string b = JsonConvert.SerializeObject(
                new { error = e.ToString() });
            _sendMessageToClient(_originatingClientId, "INFO_GET_RESPONSE", b);
        }

        private void AddCaptureCount()
        {
            // Yields -1 when the data sources or the capture list is null; otherwise it gives the
            // number of unfiltered captures.
            int captureCount = _getDataSources()?.GetUnfilteredCaptures()?.Count() ?? -1;
            AddServerResponseData("captureCount", captureCount);
        }

        private void AddClientInformation(ClientKey clientKey, string data)
        {
            // Null or empty data gives an empty object; malformed JSON makes Parse throw, which
            // GetResponse turns into an error reply.
            JObject response = string.IsNullOrEmpty(data) ? new JObject() : JObject.Parse(data);
            // These fields overwrite any same-named fields the client sent, and a repeated reply
            // replaces the earlier one under the same key.
            response["clientId"] = clientKey.ClientId;
            response["sessionId"] = clientKey.SessionId;
            _clientInformation[clientKey] = response;
        }

        private void AddServerResponseData(string key, object data)
        {
            JObject serverInfo = _clientInformation[ServerKey];
            // Values are stored as strings, so a count of 42 appears as "42".
            serverInfo[key] = data.ToString();
            _clientInformation[ServerKey] = serverInfo;
        }

        private bool ShouldSendAggregateResponse()
        {
            // The server entry counts on both sides: with three clients expected there are four
            // keys, and the condition is met after the third client reply.
            return _clientInformation.Count == _expectedClientKeys.Count;
        }

        private void SendAggregateResponse()
        {
            string responsesString = JsonConvert.SerializeObject(new
                {clientInformation = new JArray(_clientInformation.Values)});
            Log.InfoFormat("INFO_GET_RESPONSE aggregate response is: {0}", responsesString);
            _sendMessageToClient(_originatingClientId, "INFO_GET_RESPONSE", responsesString);
        }
    }
}
