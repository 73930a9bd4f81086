/*
 * Extension methods that route console messages to sessions through an IConsoleChannel. Each call
 * invokes the session-id delegate afresh. SendCommand pushes one-way to every session, and
 * MakeRequests asks every session. MakeRequest first works out which session owns
 * message.ClientId, then asks only that session.
 */
using EduPro.Client;
using GarneRo.Core.Extensions;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using EdPro.Client;
using log4net;

namespace Client
{
    public static class ConsoleChannel
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        public static void SendCommand(this IConsoleChannel consoleMessenger, System.Func<int[]> consoleSessionIds, ConsoleMessage message)
        {
            consoleSessionIds.Invoke().ForEach(id =>
            {
                Log.InfoFormat("Dispatching to session: {0}", id);
                consoleMessenger.SendDirect($"{id}", message.Message);
            });
        }

        public static IEnumerable<ClientPipeResponse> MakeRequests(this IConsoleChannel consoleChannel, System.Func<int[]> consoleSessionIds, ConsoleMessage message)
        {
            // Select is deferred: nothing is sent until the result is enumerated, and enumerating
            // it twice sends every request again, each waiting up to 30 seconds.
            return consoleSessionIds.Invoke().Select(id => consoleChannel.SendRequest($"{id}", message.Message, 30000));
        }

        public static ClientPipeResponse MakeRequest(this IConsoleChannel consoleChannel, System.Func<int[]> consoleSessionIds, ConsoleMessage message, int timeout = 30000)
        {
            var whoAreYouResponse = consoleChannel.GetWhoAreYouForClient(consoleSessionIds, message.ClientId);

            return whoAreYouResponse != null 
              ? consoleChannel.SendRequest( whoAreYouResponse.SessionId, message.Message, timeout) 
              : ClientPipeResponse.CreateResponse(null);
        }

        private static WhoAreYouResponse GetWhoAreYouForClient(this IConsoleChannel consoleChannel, System.Func<int[]> consoleSessionIds, string clientId)
        {
            var consoleSessions = consoleSessionIds.Invoke();
            // With a single console session there is nothing to tell apart, so that session is
            // taken as the target without a WHOAREYOU round trip.
            if (consoleSessions.Length == 1)
            {
                return new WhoAreYouResponse
                {
                    SessionId = consoleSessions[0].ToString(),
                    ClientId = clientId
                };
            }

            // Sessions are asked one at a time. FirstOrDefault stops at the first reply whose
            // ClientId matches, so later sessions are not queried. No match, or no sessions at
            // all, yields null.
            return consoleSessions
                .Select(id => consoleChannel.SendRequest($"{id}", "WHOAREYOU", 30000))
                .Where(r => r.Success)
                .Select(r => JsonConvert.DeserializeObject<WhoAreYouResponse>(r.Data))
                .FirstOrDefault(c => c.ClientId == clientId);
        }
    }
}
