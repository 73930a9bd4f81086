using System.IO;
using System.IO.Compression;

namespace DataAccessLayer.Backup
{
    /// <summary>
    /// Provides access to gzip based compression.
    /// </summary>
    public static class GzipDataCompressor
    {
        /// <summary>
        /// Compresses a file of your choosing (Async)
        /// </summary>
        /// <param name="sourcePath">Full path to file you wish to compress (including file name)</param>
        /// <param name="targetPath">Full path to file you wish to place the compressed file (including file name). '.gz' extension is added for you.</param>
        /// <returns>Task with success or failure status (can check CompressionResult to determine the outcome)</returns>
        public static async System.Threading.Tasks.Task<CompressionResult> CompressFileAsync(string sourcePath, string targetPath)
        {
            var valResult = DataCompressorHelpers.ValidateInput(sourcePath, targetPath + ".gz");

            if (valResult != CompressionResult.ValidationComplete) return valResult;

            try
            {
                using (var sourceFileStream = File.OpenRead(sourcePath))
                using (var compressedFileStream = File.Create(targetPath + ".gz"))
                using (var compressionStream = new GZipStream(compressedFileStream, CompressionMode.Compress))
                {
                    //Create compression
                    await sourceFileStream.CopyToAsync(compressionStream);
                }
            }
            catch
            {
                return CompressionResult.Operationfailed;
            }

            return CompressionResult.Complete;
        }

        /// <summary>
        /// Compresses a file of your choosing (Synchronous)
        /// </summary>
        /// <param name="sourcePath">Full path to file you wish to compress (including file name)</param>
        /// <param name="targetPath">Full path to file you wish to place the compressed file (including file name). '.gz' extension is added for you.</param>
        /// <returns>Success or failure status (can check CompressionResult to determine the outcome)</returns>
        public static CompressionResult CompressFile(string sourcePath, string targetPath)
        {
            var valResult = DataCompressorHelpers.ValidateInput(sourcePath, targetPath + ".gz");

            if (valResult != CompressionResult.ValidationComplete) return valResult;

            try
            {
                using (var sourceFileStream = File.OpenRead(sourcePath))
                using (var compressedFileStream = File.Create(targetPath + ".gz"))
                using (var compressionStream = new GZipStream(compressedFileStream, CompressionMode.Compress))
                {
                    //Create compression
                    sourceFileStream.CopyTo(compressionStream);
                }
            }
            catch
            {
                return CompressionResult.Operationfailed;
            }

            return CompressionResult.Complete;
        }

        /// <summary>
        /// Decompresses a file to your chosen location (Async)
        /// </summary>
        /// <param name="sourcePath">Full path to the file you wish to decompress</param>
        /// <param name="targetPath">Full path to the location of where you wish to extract your file to</param>
        public static async System.Threading.Tasks.Task<CompressionResult> DecompressFileAsync(string sourcePath, string targetPath)
        {
            var valResult = DataCompressorHelpers.ValidateInput(sourcePath, targetPath);

            if (valResult != CompressionResult.ValidationComplete) return valResult;

            try
            {
                //perform file decompression
                using (var sourceFileStream = File.OpenRead(sourcePath))
                using (var decompressedFileStream = File.Create(targetPath))
                using (var decompressionStream = new GZipStream(sourceFileStream, CompressionMode.Decompress))
                {
                    //Extract content
                    await decompressionStream.CopyToAsync(decompressedFileStream);
                }
            }
            catch
            {
                return CompressionResult.Operationfailed;
            }

            return CompressionResult.Complete;
        }

        /// <summary>
        /// Decompresses a file to your chosen location (Synchronous)
        /// </summary>
        /// <param name="sourcePath">Full path to the file you wish to decompress</param>
        /// <param name="targetPath">Full path to the location of where you wish to extract your file to</param>
        public static CompressionResult DecompressFile(string sourcePath, string targetPath)
        {
            var valResult = DataCompressorHelpers.ValidateInput(sourcePath, targetPath);

            if (valResult != CompressionResult.ValidationComplete) return valResult;

            try
            {
                //perform file decompression
                using (var sourceFileStream = File.OpenRead(sourcePath))
                using (var decompressedFileStream = File.Create(targetPath))
                using (var compressionStream = new GZipStream(sourceFileStream, CompressionMode.Decompress))
                {
                    //Extract content
                    compressionStream.CopyTo(decompressedFileStream);
                }
            }
            catch
            {
                return CompressionResult.Operationfailed;
            }

            return CompressionResult.Complete;
        }
    }
}
