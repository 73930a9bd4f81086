/*
 * Encrypts and decrypts description text with AES-256 in CBC mode with PKCS7 padding, and carries
 * the ciphertext as lowercase hex. Both directions build their cipher through CreateAes, so a
 * description decrypts only with the same term and the same words, in the same order, that
 * encrypted it.
 */
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace PolicyEngine
{
    public class DescriptionEncrypter
    {
        public string Decrypt(string term, IEnumerable<ITermString> words, string encryptedDescription)
        {
            using (Aes aes = CreateAes(term, words))
            {
                byte[] hexBytes = encryptedDescription.HexToBytes();

                return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(hexBytes, 0, hexBytes.Length));
            }
        }

        public string Encrypt(string term, IEnumerable<ITermString> words, string description)
        {
            using (Aes encrypter = CreateAes(term, words))
            {
                byte[] descriptionBytes = Encoding.UTF8.GetBytes(description);
                return encrypter.CreateEncryptor().TransformFinalBlock(descriptionBytes, 0, descriptionBytes.Length).BytesToHex();
            }
        }

        private static Aes CreateAes(string term, IEnumerable<ITermString> words)
        {
            byte[] hash = GetHash(term, words);

            Aes aes = Aes.Create();
            // The 64-byte SHA-512 digest gives the key from bytes 0 to 31 and the IV from bytes 32
            // to 47; bytes 48 to 63 are unused.
            aes.IV = hash.Skip(32).Take(16).ToArray();
            aes.Key = hash.Take(32).ToArray();
            aes.Mode = CipherMode.CBC;
            aes.Padding = PaddingMode.PKCS7;
            return aes;
        }
        private static byte[] GetHash(string term, IEnumerable<ITermString> words)
        {
            using (SHA512 hash = SHA512.Create())
            {
                // The term comes first with no separator, then the words joined by underscores:
                // term "t" with words whose ToString gives "a" and "b" hashes "ta_b".
                return hash.ComputeHash(Encoding.UTF8.GetBytes(term + string.Join("_", words.Select(ht => ht.ToString()).ToArray())));
            }
        }
    }
}
