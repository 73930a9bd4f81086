/*
 * Derives a 16-byte IV from a password by taking bytes 32 to 47 of its SHA-512 digest. That half
 * of the digest is not used by GenerateKey. A null password yields null.
 */
using System.Linq;
using System.Security.Cryptography;

namespace GarneRo.Core.Crypography
{
    public static class IvGenerator
    {
        public static byte[] GenerateIv(string password)
        {
            if (password == null)
            {
                return null;
            }

            var passwordBytes = KeyGenerator.PasswordBytes(password);

            using (var sha512 = SHA512.Create())
            {
                return sha512.ComputeHash(passwordBytes).Skip(32).Take(16).ToArray();
            }
        }
    }
}
