/*
 * Parses a hex string into bytes, two characters per byte, ignoring case, e.g. "0aFF" gives {0x0A,
 * 0xFF}.
 */
using System;
using System.Linq;

namespace Utilities
{
    public class HexStringConverter
    {
        public static byte[] ToByteArray(string hexString)
        {
            if (hexString.Length % 2 != 0)
            {
                throw new ArgumentException("hexString has odd number length");
            }

            // Only even indexes start a pair, and any non-hex character makes Convert.ToByte throw
            // FormatException.
            return Enumerable.Range(0, hexString.Length)
                             .Where(x => x % 2 == 0)
                             .Select(x => Convert.ToByte(hexString.Substring(x, 2), 16))
                             .ToArray();
        }
    }
}
