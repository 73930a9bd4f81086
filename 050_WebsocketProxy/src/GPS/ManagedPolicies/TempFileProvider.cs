using System.Reflection;

namespace WebsocketProxy.GPS.ManagedPolicies
{
    // Provide a random temporary file name with the application's name in the path (and ensures the directory exists)
    // Also is able to delete any temporary files.
    public class TempFileProvider
    {
        private readonly string _directory;

        public TempFileProvider(ISimpleLogger logger)
        {
            Logger = logger;
            string applicationName = Assembly.GetEntryAssembly()?.GetName().Name ?? "taltetra";
            string tempDirectory = Path.GetTempPath();
            _directory = Path.Combine(tempDirectory, applicationName);
            DeleteAll();
        }

        public ISimpleLogger Logger { get; }

        // Return a random temporary path/filename that includes the applications name
        public string GetTempFile()
        {
            if (!Directory.Exists(_directory))
            {
                Logger.Log("Creating temporary directory " + _directory);

                _ = Directory.CreateDirectory(_directory);
            }

            return Path.Combine(_directory, Path.GetRandomFileName());
        }

        public void DeleteTempFile(string filename)
        {
            // ensure the file being deleted is inside our temp directory
            if (filename.StartsWith(_directory) && File.Exists(filename))
            {
                File.Delete(filename);
            }
        }

        public void DeleteAll()
        {
            lock (TempDirectoryLock)
            {
                Logger.Log("Deleting all temporary files for " + _directory);

                if (Directory.Exists(_directory))
                {
                    // Attempt to delete temporary files directory
                    Directory.Delete(_directory, true);

                    // Re-create directory for future use
                    Directory.CreateDirectory(_directory);
                }
            }
        }

        private static readonly object TempDirectoryLock = new();
    }
}
