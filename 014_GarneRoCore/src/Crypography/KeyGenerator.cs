/*
 * Derives a 32-byte key from the first half of a password's SHA-512 digest, and converts passwords
 * to bytes for both this class and IvGenerator.
 */
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace GarneRo.Core.Crypography
{
    public static class KeyGenerator
    {
        public static byte[] GenerateKey(string password)
        {
            if (password == null)
            {
                return null;
            }

            var passwordBytes = PasswordBytes(password);

            using (var sha512 = SHA512.Create())
            {
                return sha512.ComputeHash(passwordBytes).Take(32).ToArray();
            }
        }

        /// <summary>
        /// Uses one byte per character when every character fits in a byte, and UTF-8 otherwise.
        /// For example, 'é' becomes the single byte 0xE9 rather than UTF-8's two bytes.
        /// </summary>
        internal static byte[] PasswordBytes(string password)
        {
            return password.All(c => c <= 255)
                ? password.Select(Convert.ToByte).ToArray()
                : Encoding.UTF8.GetBytes(password);
        }
    }
}
