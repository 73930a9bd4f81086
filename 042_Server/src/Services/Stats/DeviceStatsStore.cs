/*
 * Holds the latest stat of type T reported by each computer, keyed by computer name, and serves
 * them as device stats. The dictionary is loaded through the persister at construction. It is
 * written back on timer ticks, but only when a report has arrived since the last save. A single
 * lock guards the dictionary for reports, reads and saves. Computer names are mapped back to
 * client ids at query time.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using GarneRo.Core;
using GarneRo.Core.Extensions;
using GarneRo.Core.Stats;
using log4net;
using Newtonsoft.Json.Linq;

namespace Server.Services.Stats
{
    public class DeviceStatsStore<T> : IDeviceStatsConsumer, IDeviceStatsProvider where T : class, IDeviceStat, new()
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly IClients _clients;
        private readonly Dictionary<string, T> _details = new Dictionary<string, T>();
        private readonly object _dictionaryLock = new object();
        private readonly IDeviceStatsPersister<T> _persister;
        private readonly ITimerWrapper _saveTimer;
        private bool _saveRequired;

        public DeviceStatsStore(IDeviceStatsPersister<T> persister, ITimerWrapper saveTimer, IClients clients)
        {
            _persister = persister;
            _saveTimer = saveTimer;
            _clients = clients;

            // A null load result leaves the empty dictionary from the field initialiser in place.
            var itemDetails = _persister.Load();
            if (itemDetails != null)
            {
                _details = itemDetails;
            }

            _saveTimer.TimerExpired += () =>
            {
                // Skipping the write when nothing changed avoids rewriting the file on every tick.
                // A report that arrives after this check is saved on a later tick.
                if (!_saveRequired)
                {
                    return;
                }

                lock (_dictionaryLock)
                {
                    _persister.Save(_details);
                    _saveRequired = false;
                }
            };
            // Started only after the data is loaded and the handler is attached, so the first tick
            // sees a complete store.
            _saveTimer.Start();
        }

        public void ReportDeviceStats(IClient client, IDeviceStat deviceStat)
        {
            // Stats of any other type are logged and ignored. A valid report replaces that
            // computer's previous entry.
            if (!(deviceStat is T deviceStatTyped))
            {
                Log.WarnFormat("ReportDeviceStats: ClientID: {0} provided invalid {1}, details: {2}", client,
                    typeof(T).Name, deviceStat.ToJson());
                return;
            }

            lock (_dictionaryLock)
            {
                _details[client.ComputerName] = deviceStatTyped;
                _saveRequired = true;
            }
        }

        public IEnumerable<string> AvailableColumns()
        {
            // Column names come from a default-constructed T.
            return new T().ToColumns();
        }

        public IEnumerable<DeviceStats> GetStats(IEnumerable<int> clientIds, DateTime? startDate = null)
        {
            lock (_dictionaryLock)
            {
                var clientIdsAsList = clientIds.ToList();
                //SONAR - I'm sorry but this LINQ logic is far easier to read this way instead of having a bunch of for each loops.
                IEnumerable<IClient> clients = clientIdsAsList.Select(id => _clients.GetClientById(id)).Where(c => c != null);
                var content = _details.Where(deviceInfo => clients.Any(c => c.ComputerName == deviceInfo.Key))
                    .Select(
                        stats => new
                        {
                            stats.Value, ID = clients.First(c => c.ComputerName == stats.Key).ID
                        })
                    .Select(info =>
                        new DeviceStats
                        {
                            Id = info.ID,
                            Data = JObject.FromObject(info.Value)
                        }).ToList();
                return content;
            }
        }
    }
}
