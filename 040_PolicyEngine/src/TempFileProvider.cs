/*
 * Hands out random file paths inside one per-application temporary directory and deletes those
 * files one at a time or all together. The shared instance empties any existing directory when it
 * is first created.
 */
using System;
using System.IO;
using System.Reflection;
using log4net;

namespace PolicyEngine
{
    public class TempFileProvider
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private static TempFileProvider _instance ;

        private static readonly object TempDirectoryLock = new object();
        private readonly string _directory;

        protected TempFileProvider(string directory)
        {
            _directory = directory;
        }

        /// <summary>
        /// Names the directory after the entry assembly, falling back to a fixed name when there is
        /// no entry assembly.
        /// </summary>
        private TempFileProvider()
        {
            var entryAssemblyName = Assembly.GetEntryAssembly()?.GetName().Name ?? "taltetra";
            var tempDir = Path.GetTempPath();
            _directory = Path.Combine(tempDir, entryAssemblyName);
            DeleteAll();
        }

        public static TempFileProvider Instance => _instance ?? (_instance = new TempFileProvider());
        
        public string GetTempFile()
        {
            if (!Directory.Exists(_directory))
            {
                Log.Info("Creating temporary directory " + _directory);
                Directory.CreateDirectory(_directory);
            }
            // Only a path is returned; no file is created.
            return Path.Combine(_directory, Path.GetRandomFileName());
        }

        public void DeleteTempFile(string filename)
        {
            // Refuses paths outside the provider's directory and ignores files that do not exist.
            if (filename.StartsWith(_directory) && File.Exists(filename))
            {
                File.Delete(filename);
            }
        }

        public void DeleteAll()
        {
            lock (TempDirectoryLock)
            {
                Log.Info("Deleting all temporary files for " + _directory);
                if (Directory.Exists(_directory))
                {
                    // A recursive delete followed by a recreate leaves the directory empty;
                    // nothing is created when the directory did not already exist.
                    Directory.Delete(_directory, true);
                    Directory.CreateDirectory(_directory);
                }
            }
        }
    }
}
