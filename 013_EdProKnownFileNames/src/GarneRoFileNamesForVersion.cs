/*
 * Builds the expected installer and archive file names for one release version, and their paths
 * inside an auto-update folder. Names come from the shared format strings, filled in with either
 * the version or an empty string. The full-path properties and the Is…FileName checks reuse those
 * computed names, so each name is rebuilt on each access.
 */
using System.IO;

namespace EdProKnownFileNames
{
    public class GarneRoFileNamesForVersion
    {
        private readonly string _autoUpdateFolder;
        public string Version { get; }

        /// <summary>
        /// The folder must exist when the object is built, or the constructor throws with the
        /// folder path as the message; the folder is not checked again later.
        /// </summary>
        public GarneRoFileNamesForVersion(string version, string autoUpdatePath)
        {
            Version = version;
            _autoUpdateFolder = autoUpdatePath;
            if (!Directory.Exists(_autoUpdateFolder))
            {
                throw new DirectoryNotFoundException(_autoUpdateFolder);
            }
        }

        public string GetFileNameAndAutoUpdatePath(string filename)
        {
            return Path.Combine(_autoUpdateFolder, filename);
        }

        public string ServerMSIFileName { get { return FormatStringWithVersion(GarneRoExpectedFilenameFormatStrings.ServerMSI); } }
        public string WindowsClientMSI { get { return FormatStringWithVersion(GarneRoExpectedFilenameFormatStrings.WindowsClientMSI); } }
        /// <summary>
        /// The client archives are formatted with an empty string, so no version appears:
        /// "TaltetraClient{0}.zip" becomes "TaltetraClient.zip".
        /// </summary>
        public string WindowsClientZIP { get { return FormatStringWithoutVersion(GarneRoExpectedFilenameFormatStrings.WindowsClientZIP); } }
        public string MacClientZIP { get { return FormatStringWithoutVersion(GarneRoExpectedFilenameFormatStrings.MacClientZIP); } }
        /// <summary>
        /// The policies pattern has no placeholder, so formatting with the version returns
        /// "ManagedPolicies.zip" unchanged.
        /// </summary>
        public string ManagedPoliciesZip { get { return FormatStringWithVersion(GarneRoExpectedFilenameFormatStrings.ManagedPoliciesZIP); } }
        /// <summary>
        /// Example on Windows: version "5.2" with folder "C:\Updates" gives
        /// "C:\Updates\TaltetraServerSetup5.2.msi".
        /// </summary>
        public string ServerMSIFileNameFullPath { get { return GetFileNameAndAutoUpdatePath(ServerMSIFileName); } }
        public string WindowsClientMSIFullPath { get { return GetFileNameAndAutoUpdatePath(WindowsClientMSI); } }
        public string WindowsClientZIPFullPath { get { return GetFileNameAndAutoUpdatePath(WindowsClientZIP); } }
        public string MacClientZIPFullPath { get { return GetFileNameAndAutoUpdatePath(MacClientZIP); } }

        public bool IsServerMSIFileName(string filename)
        {
            return LowerCaseStringComparison(filename, ServerMSIFileName);
        }

        public bool IsWindowsClientMSIFileName(string filename)
        {
            return LowerCaseStringComparison(filename, WindowsClientMSI);
        }

        public bool IsWindowsClientZIPFileName(string filename)
        {
            return LowerCaseStringComparison(filename, WindowsClientZIP);
        }

        public bool IsMacClientZIPFileName(string filename)
        {
            return LowerCaseStringComparison(filename, MacClientZIP);
        }

        /// <summary>
        /// Both sides are lowered with the current culture before Equals, so "TALTETRACLIENT.ZIP"
        /// matches; a null filename throws.
        /// </summary>
        private bool LowerCaseStringComparison(string left, string right)
        {
            return left.ToLower().Equals(right.ToLower());
        }

        private string FormatStringWithVersion(string formatString)
        {
            return string.Format(formatString, Version);
        }

        private string FormatStringWithoutVersion(string formatString)
        {
            return string.Format(formatString, string.Empty);
        }
    }
}
