/*
 * Receives device statistics that clients send under the DEVICESTATS message and fans them out to
 * consumers registered for each stat type. The body is a JSON object whose top-level property
 * names are matched to the simple Type.Name of the registered consumer types. Each matching value
 * is deserialized to that type, passed through that type's transformer if one is registered, and
 * reported to the consumer along with the sending client. The dictionaries are read at dispatch
 * time, so registrations made later still apply to later messages.
 */
using GarneRo.Core.Stats;
using log4net;
using Server.Controllers;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Server.Services.Stats
{
    public class ClientStatsMessageHandler
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly IMessageHandler _messageHandler;
        private readonly Dictionary<Type, IDeviceStatsConsumer> _consumers = new Dictionary<Type, IDeviceStatsConsumer>();
        private readonly Dictionary<Type, IDeviceStatsTransformer> _transformers = new Dictionary<Type, IDeviceStatsTransformer>();

        public ClientStatsMessageHandler(IMessageHandler messageHandler)
        {
            _messageHandler = messageHandler;
        }

        public void RegisterConsumer(Type type, IDeviceStatsConsumer consumer)
        {
            // Registering a type again replaces its previous consumer, and the same holds for
            // transformers.
            _consumers[type] = consumer;
        }

        public void RegisterTransformer(Type type, IDeviceStatsTransformer transformer)
        {
            _transformers[type] = transformer;
        }

        public void RegisterWithMessageHandler()
        {
            _messageHandler.RegisterClientMessageHandler("DEVICESTATS", ClientAuthLevel.Workstation, DispatchStatsEventToConsumers);
        }

        private void DispatchStatsEventToConsumers(MessageParams messageParams)
        {
            // Any exception, such as malformed JSON or a failing consumer, is logged with the raw
            // data. Stats after the failing one in the same message are then not dispatched.
            try
            {
                TryDispatchEventsToConsumers(messageParams);
            }
            catch (Exception x)
            {
                Log.ErrorFormat("Failed to decode device stats message: {0} from client {1} - {2}",
                    messageParams.TheData, messageParams.ClientSocketID, x);
            }
        }

        private void TryDispatchEventsToConsumers(MessageParams messageParams)
        {
            IClient client = messageParams.Client;
            if (client == null)
            {
                Log.ErrorFormat("Could not find client for message: {0}", messageParams);
                return;
            }

            var foundStats =
                Newtonsoft.Json.Linq.JObject.Parse(messageParams.TheData);
            foreach (var stat in foundStats)
            {
                var statName = stat.Key;
                // Matching uses the simple, case-sensitive type name only, so namespaces play no
                // part. A property with no registered type is logged and skipped.
                Type foundType = _consumers.Keys.FirstOrDefault(k => k.Name == statName);
                if (foundType != null)
                {
                    // E.g. a GeoLocation stat from a ChromeOS client whose ComputerName is not a
                    // GUID is skipped, while the same stat from a ChromeOS client named by a GUID
                    // is dispatched.
                    if (StatIsGeoLocationAndClientIsNotManagedChromebook(foundType, client)) continue;

                    var parsedStat = (IDeviceStat)stat.Value.ToObject(foundType);
                    if (_transformers.ContainsKey(foundType))
                    {
                        parsedStat = _transformers[foundType].Transform(parsedStat);
                    }
                    _consumers[foundType].ReportDeviceStats(client, parsedStat);
                }
                else
                {
                    Log.WarnFormat("Unable to dispatch unknown message of type: {0}", statName);
                }
            }
        }

        private static bool StatIsGeoLocationAndClientIsNotManagedChromebook(Type foundType, IClient client)
        {
            if (foundType != typeof(GeoLocation)
                || client.OperatingSystem != ApplicationDataDLL.OperatingSystemType.ChromeOS)
                return false;

            return !client.IsManagedChromebook();
        }
    }

    public static class ClientExtensions
    { 
        /// <summary>
        /// A client counts as a managed Chromebook when it runs ChromeOS and its ComputerName
        /// parses as a GUID.
        /// </summary>
        public static bool IsManagedChromebook(this IClient client) =>
            client.OperatingSystem == ApplicationDataDLL.OperatingSystemType.ChromeOS && Guid.TryParse(client.ComputerName, out _);
    }
}
