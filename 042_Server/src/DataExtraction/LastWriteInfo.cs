using System;
using System.Collections.Generic;

namespace Server.DataExtraction
{
    public class LastWriteInfo
    {
        public string Location { get; set; }
        public DateTime LastWriteTime { get; set; }
    }

    public class LastWriteInfoSourceStatus
    {
        public string Source { get; set; }
        public IEnumerable<LastWriteInfo> Files { get; set; } = new List<LastWriteInfo>();
    }
}
