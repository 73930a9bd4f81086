using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace TaltetraCommon
{
    /// <summary>
    /// The clients' TCP protocol with the server, as both the agent (059's ServerLink) and the server (060's
    /// ClientListener) speak it: every message is a 4-byte little-endian length and UTF-8 text, and a client proves
    /// the pre-shared key with its answer to CHALLENGE_L2.
    /// </summary>
    public static class clsServerProtocol
    {
        /// <summary>The message as it goes on the wire: its length, then its text.</summary>
        public static byte[] Frame(string message)
        {
            var text = Encoding.UTF8.GetBytes(message);
            return BitConverter.GetBytes(text.Length).Concat(text).ToArray();
        }

        /// <summary>The next message from the stream; IOException when the other end has closed it.</summary>
        public static string ReadFrame(Stream stream)
        {
            var length = BitConverter.ToInt32(ReadExactly(stream, 4), 0);
            if (length < 0)
                throw new IOException("Invalid message size " + length);
            return Encoding.UTF8.GetString(ReadExactly(stream, length));
        }

        /// <summary>The answer to CHALLENGE_L2: SHA-512 a thousand and one times over the nonce, the pre-shared data, "753f" and the client's salt.</summary>
        public static string ChallengeResponse(string preSharedKey, string salt, string nonce)
        {
            using (var sha = SHA512.Create())
            {
                var key = Encoding.ASCII.GetBytes(salt);
                var nonceBytes = Encoding.ASCII.GetBytes(nonce);
                var nonceHash = sha.ComputeHash(key.Concat(nonceBytes).ToArray());
                var preShared = Encoding.ASCII.GetBytes(Hex(sha.ComputeHash(Encoding.UTF8.GetBytes(preSharedKey).Concat(nonceHash).ToArray())));
                var hash = nonceBytes.Concat(preShared).Concat(Encoding.ASCII.GetBytes("753f")).Concat(key).ToArray();
                for (var i = 0; i <= 1000; i++)
                    hash = sha.ComputeHash(hash);
                return Hex(hash);
            }
        }

        /// <summary>The bytes as lower-case hex, as the salt, the nonce and the answer travel.</summary>
        public static string Hex(byte[] bytes)
        {
            return BitConverter.ToString(bytes).Replace("-", "").ToLowerInvariant();
        }

        private static byte[] ReadExactly(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (var read = 0; read < count;)
            {
                var n = stream.Read(buffer, read, count - read);
                if (n == 0)
                    throw new IOException("Connection closed");
                read += n;
            }
            return buffer;
        }
    }
}
