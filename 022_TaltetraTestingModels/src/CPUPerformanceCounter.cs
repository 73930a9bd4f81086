/*
 * Samples processor time per logical core through Windows performance counters and returns one
 * CoreData entry per core in a CPUUsageData. The counters stay in a static list between calls, so
 * each reading after the first covers the time since the previous call.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace Taltetra.Testing.Models
{
    public static class CPUPerformanceCounter
    {
        private static List<PerformanceCounter> corePerformanceCounters = new List<PerformanceCounter>();
        private static int coreCount;

        public static CPUUsageData QueryCPU()
        {
            coreCount = Environment.ProcessorCount;
            // The loop starts at the cached count, so only missing counters are created; with 4
            // cached and 8 processors it adds instances 4 through 7.
            for(int i = corePerformanceCounters.Count; i < coreCount; i++)
            {
                PerformanceCounter counter = new PerformanceCounter("Processor", "% Processor Time", i.ToString());

                corePerformanceCounters.Add(counter);
            }
            CPUUsageData returnData = new CPUUsageData();

            for (int i = 0; i < coreCount; i++)
            {
                CoreData cData = new CoreData();
                cData.CoreNumber = i;
                try
                {
                    cData.Usage = corePerformanceCounters[i].NextValue();
                }
                catch (Exception)
                {
                    // A failed read reports 0.0, which looks the same as an idle core.
                    cData.Usage = 0.0;
                }

                returnData.CoreUsage.Add(cData);
            }

            return returnData;
        }       
    }
}
