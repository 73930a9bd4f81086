/*
 * Converts the current high-resolution counter value to whole seconds; integer division drops any
 * fraction, e.g. 25,000,000 ticks at 10,000,000 Hz gives 2 s.
 */
using System;
using WindowsApi;

namespace Server
{
    public static class Statistics
    {
        public static TimeSpan UpTime
        {
            get
            {
                Kernel32.QueryPerformanceCounter(out long startTime);
                Kernel32.QueryPerformanceFrequency(out long freq);

                return TimeSpan.FromSeconds(startTime/freq);
            }
        }
    }
}
