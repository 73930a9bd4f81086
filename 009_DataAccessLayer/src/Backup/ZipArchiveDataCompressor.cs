using ZenlaLio.Performance;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;

namespace DataAccessLayer.Backup
{
    public class ArchiveResult
    {
        public ArchiveResult()
        {
            Result = CompressionResult.Complete;
            OperationTimeMS = 0;
            Failure = null;
        }

        /// <summary>
        /// Result of archive operation
        /// </summary>
        public CompressionResult Result { get; set; }

        /// <summary>
        /// Duration of archive operation
        /// </summary>
        public long OperationTimeMS { get; set; }

        /// <summary>
        /// Stores exception if failure occurred during operation
        /// </summary>
        public System.Exception Failure { get; set; }
    }

    /// <summary>
    /// Allows for creation of .NET based ZIP Archives, use open source implementations when working with other archive types
    /// </summary>
    public static class ZipArchiveDataCompressor
    {
        /// <summary>
        /// Creates a ZIP archive based upon the underlying System.IO.Compression.ZipFile, failures are reported through the returned result
        /// </summary>
        /// <param name="targetArchivePath">Full path to the location of the zip archive, the zip file is created by this call</param>
        /// <param name="filePathsToAdd">Full paths to the locations of the files you wish to add to the zip file</param>
        public static ArchiveResult CreateZipArchive(string targetArchivePath, IEnumerable<string> filePathsToAdd)
        {
            var valResult = DataCompressorHelpers.ValidateInput(targetArchivePath, filePathsToAdd);

            if (valResult != CompressionResult.ValidationComplete)
            {
                return new ArchiveResult { Failure = null, OperationTimeMS = 0, Result = valResult };
            }

            var result = new ArchiveResult();

            PerformanceSection perfMon;

            using (perfMon = new PerformanceSection(true))
            {
                try
                {
                    //Create the archive itself
                    using (ZipArchive archive = ZipFile.Open(targetArchivePath, ZipArchiveMode.Create))
                    {
                        //Fetch own process
                        var process = Process.GetCurrentProcess();

                        //Add each file, if it exists, each file is compressed using the Optimal passover
                        foreach (string path in filePathsToAdd)
                        {
                            if (File.Exists(path))
                            {
                                //We want to clip out the path, so we just store the file's name and extension
                                string entryName = Path.GetFileName(path);

                                //Create the Zip File
                                archive.CreateEntryFromFile(path, entryName, CompressionLevel.Optimal);
                            }
                        }
                    }
                }
                catch (System.Exception x)
                {
                    result.Failure = x;
                    result.Result = CompressionResult.Operationfailed;
                }
            }

            result.OperationTimeMS = perfMon.ElapsedMilliseconds();

            return result;
        }
    }
}
