/*
 * Extension methods that hash a stream with MD5 and give the digest as lowercase hex without
 * separators, the form FileMD5Checker compares against.
 */
using System.IO;
using System.Security.Cryptography;

namespace DownloadService.RequestModel.Client.Helper
{
    public static class MD5Extension
    {
        public static bool CompareHash(this MD5 md5, Stream sourceStream, string expectedHash)
        {
            return md5.ComputeHashHexString(sourceStream) == expectedHash;
        }
        public static string ComputeHashHexString(this MD5 md5, Stream sourceStream)
        {
            // BitConverter gives "AB-01" for bytes 0xAB, 0x01; removing dashes and lowercasing
            // yields "ab01".
            return System.BitConverter.ToString(md5.ComputeHash(sourceStream)).Replace("-", string.Empty).ToLower();
        }
    }
}
