using System;
using System.Collections.Generic;
using System.IO;
using Server.DataExtraction;

namespace CyviVik
{
    /// <summary>The files of a source as they are on disk; the statuses set are kept in memory.</summary>
    public class FileSourceStatusService : IFileSourceStatusService
    {
        private readonly Dictionary<string, LastWriteInfoSourceStatus> _statuses = new Dictionary<string, LastWriteInfoSourceStatus>();

        public void SetStatus(LastWriteInfoSourceStatus status)
        {
            _statuses[status.Source] = status;
        }

        public LastWriteInfoSourceStatus GetStatus(string source)
        {
            return _statuses.TryGetValue(source, out var status) ? status : new LastWriteInfoSourceStatus { Source = source };
        }

        public DateTime GetLastWriteTime(string file)
        {
            return File.GetLastWriteTime(file);
        }

        public IEnumerable<string> EnumerateFiles(string path, string pattern, SearchOption option)
        {
            return Directory.Exists(path) ? Directory.EnumerateFiles(path, pattern, option) : new string[0];
        }
    }
}
