/*
 * Stores and reads last-write status for each source. It also puts the file reads it needs, last
 * write time and file enumeration, behind an interface.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace Server.DataExtraction
{
    public interface IFileSourceStatusService
    {
        void SetStatus(LastWriteInfoSourceStatus status);

        LastWriteInfoSourceStatus GetStatus(string source);

        DateTime GetLastWriteTime(string file);

        IEnumerable<string> EnumerateFiles(string path, string pattern, SearchOption option);
    }
}
