/*
 * Keeps a case-insensitive lookup from computer names to display names, loaded from
 * Data\ComputerNames.csv under the application's startup folder. GetComputerName falls back to the
 * name it was given until LoadComputerNames has stored a match, and also after a load that cleared
 * the map. The file's first line must be a Version=N header, and each later line a
 * name,display-name pair. One lock guards the dictionary, so a reload and lookups on other threads
 * never interleave.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using log4net;
using System.IO;
using System.Reflection;

namespace Server
{
    public class ComputerNamesCsv
    {
        private readonly string _computerNamesFilePath = Application.StartupPath + @"\Data\ComputerNames.csv";
        private readonly Dictionary<string, string> _computerNames = new Dictionary<string, string>();
        private readonly object _lockObject = new object();

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public string GetComputerName(string computerName)
        {
            lock (_lockObject)
            {
                // Keys are stored lowercased and trimmed, so ' PC01 ' finds the entry loaded from
                // 'pc01'. A miss returns the argument exactly as passed, untrimmed.
                var lowercaseComputernameWithTrimmedWhitespace = computerName.ToLowerInvariant().Trim();
                return _computerNames.ContainsKey(lowercaseComputernameWithTrimmedWhitespace)
                    ? _computerNames[lowercaseComputernameWithTrimmedWhitespace]
                    : computerName;
            }
        }

        public void LoadComputerNames()
        {
            // A missing file returns before Clear, so names from an earlier load stay in place.
            if (!File.Exists(_computerNamesFilePath))
            {
                return;
            }
            lock (_lockObject)
            {
                Log.InfoFormat("Reading ComputerNames.csv");
                // Clearing first means a file with fewer than two lines or a bad header leaves the
                // map empty rather than keeping the previous load.
                _computerNames.Clear();
                var lines = File.ReadAllLines(_computerNamesFilePath);
                if (lines.Length < 2)
                {
                    return;
                }
                var versionLine = lines[0];
                if (!VersionIsValid(versionLine))
                {
                    return;
                }
                for (var x = 1; x < lines.Length; x++)
                {
                    var line = lines[x];
                    HandleCsvLine(line);
                }
                // The logged count is every line after the header, whether or not HandleCsvLine
                // accepted it.
                Log.InfoFormat("Read {0} computer names", lines.Length - 1);
            }
        }

        private void HandleCsvLine(string line)
        {
            var lineParts = line.Split(new char[] { ',' });
            // A line must split into exactly two parts: 'PC01,Lab 1' is stored as pc01 -> Lab 1. A
            // blank line, or a display name containing a comma, is logged and skipped.
            if (lineParts.Length != 2)
            {
                Log.InfoFormat("FullNames.csv has an error in line: {0}", line);
                return;
            }
            // A later line with the same key overwrites the earlier one.
            _computerNames[lineParts[0].ToLowerInvariant().Trim()] = lineParts[1].Trim();
        }

        private bool VersionIsValid(string versionLine)
        {
            // The check is case-insensitive, so 'version=3' passes all three tests. 'Version=x'
            // fails the integer parse, and 'Version=1=2' fails the two-part split. The parsed
            // number itself is not used.
            if (!versionLine.ToUpperInvariant().Contains("VERSION="))
            {
                Log.ErrorFormat("First line of ComputerNames.csv should be Version=X, where X is the version number.");
                return false;
            }
            var versionParts = versionLine.Split('=');
            if (versionParts.Length != 2)
            {
                Log.ErrorFormat("First line of ComputerNames.csv should be Version=X, where X is the version number.");
                return false;
            }
            var versionAsString = versionParts[1];
            var versionAsInteger = 0;
            if (!int.TryParse(versionAsString, out versionAsInteger))
            {
                Log.ErrorFormat("First line of ComputerNames.csv should be Version=X, where X is the version number.");
                return false;
            }
            return true;
        }
    }
}
