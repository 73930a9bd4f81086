/*
 * Holds a term string in both plain and encrypted form, and the constructor computes whichever
 * form it was not given. The cipher is AES-256 CBC, keyed from the SHA-512 digest of a fixed
 * string literal. Because key and IV never change, the same plain text always yields the same hex
 * ciphertext, so ToString, equality and hashing all work on the ciphertext alone.
 */
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace PolicyEngine
{
    public class EncryptedString : ITermString
    {
        private readonly string _plainTextTerm;
        private readonly string _encryptedTerm;

        public EncryptedString(string text, bool alreadyEncrypted)
        {
            if (alreadyEncrypted)
            {
                // Stored exactly as given, so ciphertext supplied in uppercase hex will not equal
                // the lowercase hex that EncryptString produces for the same text.
                _encryptedTerm = text;
                _plainTextTerm = DecryptString(_encryptedTerm);
            }
            else
            {
                _plainTextTerm = text;
                _encryptedTerm = EncryptString(_plainTextTerm);
            }
        }

        private string DecryptString(string text)
        {
            using (Aes aes = CreateAes())
            {
                byte[] hexBytes = text.HexToBytes();

                return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(hexBytes, 0, hexBytes.Length));
            }
        }

        private static byte[] GetHash(string term)
        {
            using (SHA512 hash = SHA512.Create())
            {
                return hash.ComputeHash(Encoding.UTF8.GetBytes(term));
            }
        }
        private static Aes CreateAes()
        {
            byte[] hash = GetHash("KEY_PLACEHOLDER");

            Aes aes = Aes.Create();
            // Same digest layout as DescriptionEncrypter: the first 32 bytes are the key and bytes
            // 32 to 47 are the IV, but the hash input differs.
            aes.IV = hash.Skip(32).Take(16).ToArray();
            aes.Key = hash.Take(32).ToArray();
            aes.Mode = CipherMode.CBC;
            aes.Padding = PaddingMode.PKCS7;
            return aes;
        }

        private string EncryptString(string unencryptedText)
        {
            using (Aes aes = CreateAes())
            {
                byte[] unencryptedString = Encoding.UTF8.GetBytes(unencryptedText);
                return aes.CreateEncryptor().TransformFinalBlock(unencryptedString, 0, unencryptedString.Length).BytesToHex();
            }
        }

        public override string ToString()
        {
            return _encryptedTerm;
        }

        public override int GetHashCode()
        {
            return _encryptedTerm != null ? _encryptedTerm.GetHashCode() : 0;
        }

        public override bool Equals(object obj)
        {
            return obj is EncryptedString && Equals((EncryptedString)obj);
        }
        public bool Equals(EncryptedString other)
        {
            return _encryptedTerm == other._encryptedTerm;
        }

        /// <summary>
        /// The only member shown here that returns the readable text; ToString returns the
        /// ciphertext.
        /// </summary>
        public string PlainText() => _plainTextTerm;
    }
}
