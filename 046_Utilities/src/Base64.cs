/*
 * Converts text to and from Base64 through UTF-8 bytes, so Encode and Decode undo each other.
 */
using System;
using System.Text;

namespace Utilities
{
    public class Base64
    {
        public static string Encode(string subject)
        {
            var bytes = Encoding.UTF8.GetBytes(subject);
            return Convert.ToBase64String(bytes);
        }

        public static string Decode(string subject)
        {
            // Input that is not valid Base64 makes this throw FormatException.
            var bytes = Convert.FromBase64String(subject);
            return Encoding.UTF8.GetString(bytes);
        }
    }
}
