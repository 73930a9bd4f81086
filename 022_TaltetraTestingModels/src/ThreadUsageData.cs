/*
 * Thread count plus per-thread entries; NumThreads is set on its own and does not follow the
 * list's size.
 */
using System.Collections.Generic;

namespace Taltetra.Testing.Models
{
    public class ThreadUsageData
    {
        public int NumThreads { get; set; }
        public List<ThreadData> Threads { get; set; }

        public ThreadUsageData()
        {
            Threads = new List<ThreadData>();
        }
    }
}
