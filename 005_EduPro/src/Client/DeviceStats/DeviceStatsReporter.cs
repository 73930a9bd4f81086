/*
 * Once a minute, collects stats from every registered source and serialises them as one JSON
 * object keyed by the type name of each stat object. The result is sent under the DEVICESTATS
 * command. Start creates and starts the timer; Stop halts it and does nothing if Start was never
 * called.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using GarneRo.Core;
using GarneRo.Core.Extensions;
using GarneRo.Core.Stats;
using EduPro.Client.RemoteControl;
using log4net;

namespace Client.DeviceStats
{
    public class DeviceStatsReporter
    {
        private const string CommandName = "DEVICESTATS";
        private readonly IEnumerable<IDeviceStatSource<IDeviceStat>> _sources;
        private readonly ITimerWrapperFactory _watchMaker;
        private readonly IMessageSender _messageSender;
        private ITimerWrapper _timer;

        public DeviceStatsReporter(IEnumerable<IDeviceStatSource<IDeviceStat>> sources,
            ITimerWrapperFactory watchMaker, IMessageSender messageSender)
        {
            _sources = sources;
            _watchMaker = watchMaker;
            _messageSender = messageSender;
        }

        public void Start()
        {
            _timer = _watchMaker.CreateTimer(TimeSpan.FromMinutes(1));
            _timer.TimerExpired += SendStats;
            _timer.Start();
        }

        public void Stop()
        {
            _timer?.Stop();
        }

        private void SendStats()
        {
            // The key is the type name of the stat that is returned, not of the source. If two
            // sources return the same stat type, ToDictionary throws and nothing is sent.
            string stats = _sources
                .Select(source => source.GetStats())
                .ToDictionary(source => source.GetType().Name, source => source).ToJson();
            _messageSender.Send(CommandName, stats);
            Log.InfoFormat("Sent device stats {0}", stats);
        }

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
    }
}
