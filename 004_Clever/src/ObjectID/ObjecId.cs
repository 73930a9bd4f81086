/*
 * Derives deterministic 24-character lowercase hex ids from strings. The UTF-8 bytes are hashed
 * with MD5 and condensed to 12 bytes, so the output always passes IsObjectId and equal inputs
 * always give equal ids.
 */
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;

namespace Clever.ObjectID
{
    public static class ObjecId
    {

        public static string GenerateObjectId(this string item)
        {
            using (var md5 = MD5.Create())
            {
                return SquishMd5(md5.ComputeHash(Encoding.UTF8.GetBytes(item)));
            }
        }


        /// <summary>
        /// Condense byte array to reduce chance of collision.
        /// </summary>
        private static string SquishMd5(byte[] data)
        {
            // Bytes 12 to 15 are XORed into bytes 0, 3, 6 and 9, and only the first 12 bytes are
            // then written, two hex digits each.
            data[0] ^= data[12];
            data[3] ^= data[13];
            data[6] ^= data[14];
            data[9] ^= data[15];
            var sb = new StringBuilder();
            for (var i = 0; i < 12; i++)
            {
                sb.Append(data[i].ToString("x2"));
            }

            return sb.ToString();
        }

        public static bool IsObjectId(this string item)
        {
            return new Regex("^[0-9a-fA-F]{24}$").IsMatch(item);
        }
    }

}
