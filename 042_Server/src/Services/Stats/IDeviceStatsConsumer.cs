using GarneRo.Core.Stats;

namespace Server.Services.Stats
{
    public interface IDeviceStatsConsumer
    {
        void ReportDeviceStats(IClient client, IDeviceStat deviceStat);
    }
}
