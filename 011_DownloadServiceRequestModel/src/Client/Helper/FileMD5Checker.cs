/*
 * Checks a file on disk against an expected MD5 digest, or computes one, by streaming the file
 * through MD5 and using the lowercase hex form from MD5Extension. The path is checked once at
 * construction, so a missing file fails at once with FileNotFoundException; the file is hashed
 * only when IsValid is called.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace DownloadService.RequestModel.Client.Helper
{
    public class FileMD5Checker
    {
        private string _filePath;
        private string _fileMD5;

        public FileMD5Checker(string filePath, string fileMD5)
        {
            _filePath = filePath;
            _fileMD5 = fileMD5;
            if (!File.Exists(filePath))
            {
                throw new FileNotFoundException("FileCRCChecker unable to find file", filePath);
            }
        }

        public bool IsValid()
        {
            try
            {
                using (MD5 md5 = MD5.Create())
                {
                    using (FileStream f1 = File.OpenRead(_filePath))
                    {
                        // Comparison is ordinal, so the expected digest must be lowercase hex; the
                        // same digest in uppercase fails.
                        return md5.CompareHash(f1, _fileMD5);
                    }
                }
            }
            catch (Exception)
            {
                // Any read failure, e.g. the file deleted or locked after construction, is
                // reported as a mismatch rather than thrown.
                return false;
            }
        }

        /// <summary>
        /// Unlike IsValid, I/O errors here propagate to the caller.
        /// </summary>
        public static string GenerateHash(string filePath)
        {
            using (MD5 md5 = MD5.Create())
            {
                using (FileStream f1 = File.OpenRead(filePath))
                {
                    return md5.ComputeHashHexString(f1);
                }
            }
        }
    }
}
