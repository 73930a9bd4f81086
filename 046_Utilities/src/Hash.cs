/*
 * Produces lowercase hex MD5 digests of UTF-8 text or of a file's contents. One file variant loads
 * the whole file into memory, and the other hashes it from a stream.
 */
using System.Security.Cryptography;
using System.Text;
using System.IO;

namespace Utilities
{
    public class Hash
    {
        public static string GenerateMD5(string subject)
        {
            var bytes = Encoding.UTF8.GetBytes(subject);
            return GenerateMd5(bytes);
        }

        public static string GenerateMD5ForFile(string path)
        {
           var fileBytes = File.ReadAllBytes(path);
            return GenerateMd5(fileBytes);
        }

        /// <summary>
        /// This gives the same digest as GenerateMD5ForFile but reads the file through a stream
        /// instead of loading it all at once.
        /// </summary>
        public static string GeneratteMD5FromFileStream(string filename)
        {
            using (var md5 = MD5.Create())
            {
                using (var stream = File.OpenRead(filename))
                {
                   return ByteArrayConverter.ToHexString(md5.ComputeHash(stream));
                }
            }
        }

        private static string GenerateMd5(byte[] data)
        {
            using (var md5 = MD5.Create())
            {
                return ByteArrayConverter.ToHexString(md5.ComputeHash(data));
            }
        }
    }
}
