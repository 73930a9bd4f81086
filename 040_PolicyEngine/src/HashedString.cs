/*
 * Represents a term word only by its SHA-512 digest, either computed from text plus an 8-byte salt
 * or read from the hex of a stored digest. Equality compares the digest bytes. ToString writes the
 * digest as lowercase hex, which the hex constructor reads back.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace PolicyEngine
{
    public class HashedString : ITermString
    {
        private readonly byte[] _sha512Hash;
        private int? _hashCode;

        public HashedString(string str, byte[] salt)
        {
            _sha512Hash = Hash(str, salt);
        }

        public HashedString(string hashedWordHex)
        {
            _sha512Hash = hashedWordHex.HexToBytes();
        }

        private static byte[] Hash(string value, byte[] salt)
        {
            if (salt.Length != 8)
            {
                throw new ArgumentException(string.Format("Invalid salt length '{0}', expected 8 bytes", salt.Length), nameof(salt));
            }

            byte[] valueUtf8 = Encoding.UTF8.GetBytes(value);

            using (MemoryStream valueWithSaltInStream = new MemoryStream())
            {
                using (SHA512 sha = SHA512.Create())
                {
                    // The digest covers the value's UTF-8 bytes followed directly by the salt, so
                    // the same word with a different salt gives a different digest.
                    valueWithSaltInStream.Write(valueUtf8, 0, valueUtf8.Length);
                    valueWithSaltInStream.Write(salt, 0, salt.Length);

                    // ComputeHash reads from the stream's current position, which is at the end
                    // after the writes; without this rewind nothing would be hashed.
                    valueWithSaltInStream.Seek(0, SeekOrigin.Begin);
                    return sha.ComputeHash(valueWithSaltInStream);
                }
            }
        }

        public override int GetHashCode()
        {
            // A simple function that generates an initial hash and then iterates over the elements scaling as we go.
            if (!_hashCode.HasValue)
            {
                // For bytes {1, 2} this gives 17*31+1 = 528, then 528*31+2 = 16370. The result is
                // cached because the digest never changes.
                _hashCode = _sha512Hash.Aggregate(17, (current, element) => current * 31 + element);
            }
            return _hashCode.Value;
        }

        public override bool Equals(object obj)
        {
            return obj is HashedString && Equals((HashedString)obj);
        }

        public bool Equals(HashedString other)
        {
            return _sha512Hash.SequenceEqual(other._sha512Hash);
        }

        public override string ToString()
        {
            return _sha512Hash.BytesToHex();
        }
    }
}
