using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace DataAccessLayer.SecurityExtensions.Symmetric
{
    /// <summary>
    /// Encrypts text with a password: AES-256-CBC with keys derived from the password (PBKDF2, one salt for the
    /// cipher key and one for the HMAC-SHA256 key). Output is Base64 of cipherSalt | authSalt | IV | ciphertext | tag.
    /// </summary>
    internal static class AESEncryption
    {
        private const int SaltBytes = 8;
        private const int KeyBytes = 32;
        private const int Iterations = 10000;

        public static string SimpleEncryptWithPassword(string secretMessage, string password)
        {
            if (secretMessage == null)
                return null;

            byte[] cryptSalt = RandomBytes(SaltBytes), authSalt = RandomBytes(SaltBytes);
            using (var aes = new AesManaged { KeySize = KeyBytes * 8, Mode = CipherMode.CBC, Padding = PaddingMode.PKCS7 })
            {
                aes.Key = DeriveKey(password, cryptSalt);
                aes.GenerateIV();
                byte[] cipherText;
                using (var encryptor = aes.CreateEncryptor())
                {
                    var plain = Encoding.UTF8.GetBytes(secretMessage);
                    cipherText = encryptor.TransformFinalBlock(plain, 0, plain.Length);
                }
                var body = cryptSalt.Concat(authSalt).Concat(aes.IV).Concat(cipherText).ToArray();
                using (var hmac = new HMACSHA256(DeriveKey(password, authSalt)))
                {
                    return Convert.ToBase64String(body.Concat(hmac.ComputeHash(body)).ToArray());
                }
            }
        }

        /// <summary>
        /// Returns null when the text was not made with this password or was altered
        /// </summary>
        public static string SimpleDecryptWithPassword(string encryptedMessage, string password)
        {
            if (string.IsNullOrEmpty(encryptedMessage))
                return null;

            byte[] data;
            try
            {
                data = Convert.FromBase64String(encryptedMessage);
            }
            catch (FormatException)
            {
                return null;
            }
            const int header = SaltBytes * 2 + 16, tag = 32;
            if (data.Length < header + 16 + tag)
                return null;

            var body = data.Take(data.Length - tag).ToArray();
            using (var hmac = new HMACSHA256(DeriveKey(password, data.Skip(SaltBytes).Take(SaltBytes).ToArray())))
            {
                var expected = hmac.ComputeHash(body);
                var diff = 0;
                for (int i = 0; i < tag; i++)
                    diff |= expected[i] ^ data[body.Length + i];
                if (diff != 0)
                    return null;
            }

            using (var aes = new AesManaged { KeySize = KeyBytes * 8, Mode = CipherMode.CBC, Padding = PaddingMode.PKCS7 })
            using (var decryptor = aes.CreateDecryptor(DeriveKey(password, data.Take(SaltBytes).ToArray()), data.Skip(SaltBytes * 2).Take(16).ToArray()))
            {
                var plain = decryptor.TransformFinalBlock(body, header, body.Length - header);
                return Encoding.UTF8.GetString(plain);
            }
        }

        private static byte[] DeriveKey(string password, byte[] salt)
        {
            using (var generator = new Rfc2898DeriveBytes(password, salt, Iterations))
            {
                return generator.GetBytes(KeyBytes);
            }
        }

        private static byte[] RandomBytes(int count)
        {
            var bytes = new byte[count];
            using (var rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(bytes);
            }
            return bytes;
        }
    }
}
