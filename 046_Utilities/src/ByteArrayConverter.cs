/*
 * Turns bytes into lowercase hex with no separators, e.g. {0x0A, 0xFF} gives "0aff".
 */
using System;

namespace Utilities
{
    public class ByteArrayConverter
    {
        public static string ToHexString(byte[] byteArray) => BitConverter.ToString(byteArray).Replace("-", "").ToLower();
    }
}
