/*
 * Bundles one server health snapshot: version, CPU, RAM, thread and drive usage, client count and
 * round-trip time. The constructor creates each nested usage object, so they start non-null but
 * empty, while the numbers start at zero and VersionNumber starts null.
 */
using System;

namespace Taltetra.Testing.Models
{
    public class HealthMessage
    {
        public String VersionNumber { get; set; }
        public CPUUsageData CPUUsage{ get; set; }
        public RAMUsageData RAMUsage { get; set; }
        public ThreadUsageData ThreadUsage { get; set; }
        public HDDUsageData HDDUsage { get; set; }
        public int NumTaltetraClients { get; set; }
        public long ServerRoundTripTime { get; set; }

        public HealthMessage()
        {
            CPUUsage = new CPUUsageData();
            RAMUsage = new RAMUsageData();
            ThreadUsage = new ThreadUsageData();
            HDDUsage = new HDDUsageData();
        }
    }
}
