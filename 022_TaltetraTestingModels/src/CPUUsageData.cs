/*
 * Per-core CPU readings; the list starts empty, so callers can add to it without a null check.
 */
using System.Collections.Generic;

namespace Taltetra.Testing.Models
{
    public class CPUUsageData
    {
        public List<CoreData> CoreUsage { get; set; }
        public CPUUsageData()
        {
            CoreUsage = new List<CoreData>();
        }
    }
}
