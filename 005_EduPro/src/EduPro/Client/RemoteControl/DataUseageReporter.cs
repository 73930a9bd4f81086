/*
 * Collects per-connection byte counts for sent frames. Every five seconds, on a timer thread, it
 * logs a summary and starts over. Callers pass in one list of chunk sizes per frame through
 * ReportDataSent. The timer callback reads and clears the same dictionary, so both paths take the
 * same lock.
 */
namespace EduPro.Client.RemoteControl
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using log4net;

    internal class DataUseageReporter : IDataUseageReporter
    {
        /// <summary>
        /// The key is the connection id and each inner list holds one frame's chunk sizes, so the
        /// outer count is the number of frames sent in the window.
        /// </summary>
        private readonly Dictionary<string, List<List<int>>> _bytesUsedPerConnection = new Dictionary<string, List<List<int>>>();
        private readonly object _bytesUsedPerConnectionLock = new object();
        private const int SamplingRateInSeconds = 5;
        /// <summary>
        /// Kept in a field so the timer stays referenced for as long as the reporter lives.
        /// </summary>
        private Timer _timer;

        public DataUseageReporter()
        {
            _timer = new Timer((object o) =>
            {
                WriteReport();
            }, null, TimeSpan.FromSeconds(SamplingRateInSeconds), TimeSpan.FromSeconds(SamplingRateInSeconds));
        }

        private void WriteReport()
        {
            lock (_bytesUsedPerConnectionLock)
            {
                if (_bytesUsedPerConnection.Any())
                {
                    // Uses integer division over the window: frames of [15000, 3000] and [8000]
                    // give 26000 / 5 = 5200 bytes/sec, and the framerate below comes out as 2 / 5
                    // = 0.4.
                    var totalBytesPerSecond = _bytesUsedPerConnection.Aggregate(0, (t, kvp) => t + kvp.Value.SelectMany(x => x).Sum()) / SamplingRateInSeconds;
                    // DefaultIfEmpty makes Max return 0, rather than throw, for a connection whose
                    // frames had no chunks.
                    Log.InfoFormat("Data useage:{0} connections using {1} bytes total/sec, connection useage per sec:\r\n\r\n\t{2}", _bytesUsedPerConnection.Count, totalBytesPerSecond, string.Join("\r\n\r\n\t",
                        _bytesUsedPerConnection.Select(
                            kvp => "ConnectionId: " + kvp.Key
                                                    + "\r\n\t" + $"Total bytes sent/sec: {kvp.Value.SelectMany(x => x).Sum() / SamplingRateInSeconds}" +
                                                    $"\r\n\t" + $"Max chunk size: {kvp.Value.SelectMany(x => x).DefaultIfEmpty().Max()}" +
                                                    $"\r\n\t" + $"Chunks sent ({kvp.Value.SelectMany(x => x).Count()}): ({string.Join("), (", kvp.Value.Select(x => string.Join(", ", x)))})" +
                                                    $"\r\n\t" + $"Framerate: {(double)kvp.Value.Count / SamplingRateInSeconds} - {kvp.Value.Count} frames sent")));
                }

                // Cleared whether or not anything was logged, so each report covers only the last
                // window.
                _bytesUsedPerConnection.Clear();
            }
        }

        public void ReportDataSent(List<int> bytesUsed, string connectionId)
        {
            lock (_bytesUsedPerConnectionLock)
            {
                if (!_bytesUsedPerConnection.ContainsKey(connectionId))
                {
                    _bytesUsedPerConnection[connectionId] = new List<List<int>> { bytesUsed };
                }
                else
                {
                    _bytesUsedPerConnection[connectionId].Add(bytesUsed);
                }
            }
        }

        private static readonly ILog Log = LogManager.GetLogger("ClientDataReportingLogger");
    }
}
