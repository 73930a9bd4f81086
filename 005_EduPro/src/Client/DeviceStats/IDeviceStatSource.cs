/*
 * Yields one stat of type T; because T is covariant, a source of a derived stat type can stand in
 * where a source of a base IDeviceStat type is expected.
 */
using GarneRo.Core.Stats;

namespace Client.DeviceStats
{
    public interface IDeviceStatSource<out T> where T : IDeviceStat
    {
        T GetStats();
    }
}
