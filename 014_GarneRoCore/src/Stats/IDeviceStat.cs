namespace GarneRo.Core.Stats
{
    public interface IDeviceStat
    {
    }
}
