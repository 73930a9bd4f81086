/*
 * Exposes the current UTC and local time through ITimeProvider.
 */
using System;

namespace GarneRo.Core
{
    public class TimeProvider : ITimeProvider
    {
        public DateTime UtcNow => DateTime.UtcNow;

        public DateTime Now => DateTime.Now;
    }
}
