/*
 * Declares two device statistics: drive capacity with free space, and a geographic position with a
 * text timestamp.
 */
namespace GarneRo.Core.Stats
{
  public class DriveStats : IDeviceStat
  {
    public long Capacity;
    public long FreeSpace;
  }

  public class GeoLocation : IDeviceStat
  {
      public double Longitude;
      public double Latitude;
      public string GeoLocationTimestamp;
  }
}
