/*
 * Converts between byte arrays and hex strings, writing lowercase two-digit pairs and reading
 * either letter case.
 */
using System;
using System.Linq;
using System.Text;

namespace PolicyEngine
{
    public static class HexExtensions
    {
        public static byte[] HexToBytes(this string hexString)
        {
            try
            {
                // Parses the pair at each even index. An odd length such as "0a1" fails on its
                // last pair and, like any bad digit, is rethrown as ArgumentException; empty input
                // gives an empty array.
                return Enumerable.Range(0, hexString.Length).Where(x => x % 2 == 0).Select(x => Convert.ToByte(hexString.Substring(x,2),16)).ToArray();
            }
            catch (Exception exception)
            {
                throw new ArgumentException(string.Format("Invalid hex string '{0}'", hexString), nameof(hexString), exception);
            }
        }

        public static string BytesToHex(this byte[] array)
        {
            return array.Aggregate(new StringBuilder(array.Length * 2), (sb, b) => sb.Append(b.ToString("x2"))).ToString();
        }
    }
}
