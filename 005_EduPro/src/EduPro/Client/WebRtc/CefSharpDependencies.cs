/*
 * Checks that the CEF runtime files used by the relay are present in the application's base
 * directory. The file list comes from a manifest there when one exists, keeping only entries under
 * a TaltetraRelay folder. Otherwise it comes from a built-in list. The file-exists and read-lines
 * functions are passed in so they can be swapped out, with File.Exists and File.ReadAllLines as
 * defaults.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using log4net;

namespace EduPro.Client.WebRtc
{
    public class CefSharpDependencies
    {
        private readonly Func<string, bool> _exists;
        private readonly Func<string, string[]> _readAllLines;
        private List<string> _loadedManifest = null;

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Captures the text after the last "TaltetraRelay\" when it has no whitespace and contains
        /// a dot: "out\TaltetraRelay\locales\en-US.pak" gives "locales\en-US.pak".
        /// </summary>
        private static readonly Regex FileRegex = new Regex(@".*TaltetraRelay\\(?'file'\S*\.\S*)");

        public CefSharpDependencies()
            : this(File.Exists, File.ReadAllLines)
        {

        }

        public CefSharpDependencies(Func<string,bool> exists, Func<string,string[]> readAllLines)
        {
            _exists = exists;
            _readAllLines = readAllLines;
        }
        
        public bool AllCefFilesExist()
        {
            return Files()
                .Select(file =>
                {
                    var exist = _exists(PrependBaseDirectory(file));
                    if (!exist) Log.Error("File '" + file + "' does not exist");
                    return exist;
                })
                .ToList()
                .All(fo => fo == true);
        }

        private List<string> Files()
        {
            var manifestFilePath = PrependBaseDirectory("imperorelay-manifest.txt");

            // Only a loaded manifest is cached; without one, the manifest is looked for again and
            // the built-in list rebuilt on each call.
            if (_loadedManifest != null)
            {
                return _loadedManifest;
            }

            if (_exists(manifestFilePath))
            {
                // Lines without a regex match are dropped.
                _loadedManifest = _readAllLines(manifestFilePath)
                    .Select(line => FileRegex.Match(line).Groups["file"])
                    .Where(match => match.Success)
                    .Select(match => match.Value).ToList();

                return _loadedManifest;
            }
            
            return new List<string> {
                "cef.pak",
                "CefSharp.BrowserSubprocess.Core.dll",
                "CefSharp.Core.dll",
                "CefSharp.dll",
                "CefSharp.OffScreen.dll",
                "cef_100_percent.pak",
                "cef_200_percent.pak",
                "cef_extensions.pak",
                "chrome_elf.dll",
                "d3dcompiler_47.dll",
                "devtools_resources.pak",
                "icudtl.dat",
                "TaltetraRelay.exe",
                "libcef.dll",
                "libEGL.dll",
                "libGLESv2.dll",
                "natives_blob.bin",
                "snapshot_blob.bin",
                "locales\\en-GB.pak",
                "locales\\en-US.pak"
            };
        }

        private static string PrependBaseDirectory(string f)
        {
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f);
        }
    }
}
