/*
 * Creates a random AES key and initialisation vector for remote control, and holds each one both
 * as raw bytes and as lowercase hex text.
 */
namespace EduPro.Client.RemoteControl
{
    using System;
    using System.Security.Cryptography;

    public class AesCredential
    {
        public string AsString;
        public byte[] AsBytes;
    }

    public class AesKey
    {
        public AesCredential Key { get; set; }
        public AesCredential InitVector { get; set; }

        public static AesKey GenerateRemoteControlKey()
        {
            var random = new RNGCryptoServiceProvider();
            
            var keySha = new SHA512Managed();
            var keyBytes = new byte[16];
            random.GetBytes(keyBytes);
            // Random bytes are hashed with SHA-512, which gives 64 bytes, and the result is cut to
            // its first 32 bytes for a 256-bit key.
            keyBytes = keySha.ComputeHash(keyBytes);
            Array.Resize(ref keyBytes, 32);
            var ivBytes = new byte[8];
            random.GetBytes(ivBytes);
            // The IV goes the same way: 8 random bytes are hashed to 64 bytes, then cut to 16, the
            // AES block size.
            ivBytes = keySha.ComputeHash(ivBytes);
            Array.Resize(ref ivBytes, 16);
            
            // Hex text takes two characters per byte, so 64 characters cover all 32 key bytes and
            // 32 characters cover all 16 IV bytes; the Substring calls keep the whole string.
            return new AesKey
            {
                Key = new AesCredential
                {
                    AsString = BitConverter.ToString(keyBytes).Replace("-", "").ToLower().Substring(0, 64),
                    AsBytes = keyBytes,
                },
                InitVector = new AesCredential
                {
                    AsString = BitConverter.ToString(ivBytes).Replace("-", "").ToLower().Substring(0, 32),
                    AsBytes = ivBytes
                }
            };
        }
    }
}
