using GarneRo.Core;
using GarneRo.Core.Stats;

namespace Server.Services.Stats
{
    public interface IDeviceStatsTransformer
    {
        IDeviceStat Transform(IDeviceStat stats);
    }
}
