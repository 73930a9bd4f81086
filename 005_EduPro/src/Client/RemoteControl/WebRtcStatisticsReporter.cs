/*
 * Logs how long WebRTC messages take to arrive, per message type, to a dedicated WebRtcStatistics
 * logger. The absolute figure is the local UTC time in milliseconds since the epoch minus the
 * sender's timestamp, so it includes any clock difference between the two machines. The delta
 * figure is the change from the previous message of the same type, which is kept in a shared
 * static dictionary.
 */
using System;
using System.Collections.Generic;
using log4net;
using Newtonsoft.Json.Linq;
using GarneRo.Core.Extensions;
using DataAccessLayer.Extensions;
using EduPro.Client.RemoteControl;

namespace Client.RemoteControl
{
    public class WebRtcStatisticsReporter
    {
        private static readonly ILog StatisticsLogger = LogManager.GetLogger("WebRtcStatistics");

        private static readonly Dictionary<string, long> ReceivedDeltas =
            new Dictionary<string, long>();

        public static void LogMessageStatistics(JObject header)
        {
            long messageTimestamp = header.Value<long>("timestamp");
            // Messages with a zero timestamp carry no timing and are skipped.
            if (messageTimestamp == 0)
            {
                return;
            }

            string type = header.Value<string>("type");
            var timeVariance = DateTime.UtcNow.ToMillisecondsFromEpoch() - messageTimestamp;
            LogAbsoluteReceptionTime(type, timeVariance);
            LogDeltaReceptionTime(type, timeVariance);
        }

        private static void LogAbsoluteReceptionTime(string type, long timeVariance)
        {
            StatisticsLogger.InfoFormat("WebRtcStats, MessageReceived,  {0}, AbsoluteReceptionTime, {1}, ms", type, timeVariance);
        }

        private static void LogDeltaReceptionTime(string type, long timeVariance)
        {
            long memoryTimeVariance = timeVariance;
            // For example, variances of 120 and then 150 ms for one type log a delta of 30. The
            // first message of a type logs no delta and only records its variance.
            if (ReceivedDeltas.TryGetValue(type, out long previousTimeVariance))
            {
                long deltaVariance = memoryTimeVariance - previousTimeVariance;
                StatisticsLogger.InfoFormat("WebRtcStats, MessageReceived,  {0}, DeltaInReceptionTime, {1}, ms", type, deltaVariance);
            }
            ReceivedDeltas[type] = memoryTimeVariance;
        }
    }
}
