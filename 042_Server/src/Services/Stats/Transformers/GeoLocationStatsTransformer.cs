/*
 * Rebuilds a reported location with the same longitude and latitude, but stamps it with the
 * server's current UTC time in the round-trip "O" format. The cast throws InvalidCastException if
 * the stat is not a GeoLocation.
 */
using GarneRo.Core;
using GarneRo.Core.Stats;

namespace Server.Services.Stats.Transformers
{
    public class GeoLocationStatsTransformer : IDeviceStatsTransformer
    {
        private ITimeProvider Time { get; }

        public GeoLocationStatsTransformer(ITimeProvider time)
        {
            Time = time;
        }

        public IDeviceStat Transform(IDeviceStat stats)
        {
            var geoLocation = (GeoLocation) stats;
            return new GeoLocation
            {
                Longitude = geoLocation.Longitude,
                Latitude = geoLocation.Latitude,
                GeoLocationTimestamp = Time.UtcNow.ToString("O")
            };
        }
    }
}
