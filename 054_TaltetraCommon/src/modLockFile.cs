using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Definitions;
using GarneRo.Core.Crypography;

namespace TaltetraCommon
{
    /// <summary>
    /// The program's encrypted text files (e.g. Data\InsightUsers.dat): a random 16-byte IV
    /// followed by the UTF-8 text encrypted with AES-256-CBC. One lock serialises all reads and
    /// writes in the process.
    /// </summary>
    public static class modLockFile
    {
        private const string FilePassword = "TaltetraCommon.modLockFile";
        private const int IvLength = 16;

        private static readonly object FileLock = new object();

        /// <summary>
        /// Read: returns the decrypted text, or "" when the file does not exist (data is ignored).
        /// Write: encrypts data into the file, creating its folder, and returns data.
        /// </summary>
        public static string ReadOrWriteEncryptedTextFile(string fileName, string data, ReadOrWrite readOrWrite)
        {
            lock (FileLock)
            {
                if (readOrWrite == ReadOrWrite.Write)
                {
                    string folder = Path.GetDirectoryName(Path.GetFullPath(fileName));
                    Directory.CreateDirectory(folder);
                    File.WriteAllBytes(fileName, Encrypt(data ?? ""));
                    return data;
                }

                if (!File.Exists(fileName))
                {
                    return "";
                }
                return Decrypt(File.ReadAllBytes(fileName));
            }
        }

        private static Aes CreateAes(byte[] iv)
        {
            Aes aes = Aes.Create();
            aes.Key = KeyGenerator.GenerateKey(FilePassword);
            aes.IV = iv;
            aes.Mode = CipherMode.CBC;
            aes.Padding = PaddingMode.PKCS7;
            return aes;
        }

        private static byte[] Encrypt(string text)
        {
            byte[] iv = new byte[IvLength];
            using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(iv);
            }

            using (Aes aes = CreateAes(iv))
            {
                byte[] plain = Encoding.UTF8.GetBytes(text);
                byte[] cipher = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length);
                byte[] result = new byte[IvLength + cipher.Length];
                Buffer.BlockCopy(iv, 0, result, 0, IvLength);
                Buffer.BlockCopy(cipher, 0, result, IvLength, cipher.Length);
                return result;
            }
        }

        private static string Decrypt(byte[] content)
        {
            if (content.Length < IvLength)
            {
                throw new CryptographicException("Encrypted file is too short");
            }

            byte[] iv = new byte[IvLength];
            Buffer.BlockCopy(content, 0, iv, 0, IvLength);
            using (Aes aes = CreateAes(iv))
            {
                byte[] plain = aes.CreateDecryptor().TransformFinalBlock(content, IvLength, content.Length - IvLength);
                return Encoding.UTF8.GetString(plain);
            }
        }
    }
}
