using System;

namespace Server.Data
{
    public class FileData
    {
        public int Id { get; set; }
        public string Location { get; set; }
        public DateTime LastWriteTime { get; set; }
        public byte[] Data { get; set; }
    }
}
