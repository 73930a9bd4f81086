/*
 * Builds an application/x-www-form-urlencoded request body as bytes: each pair becomes key=value,
 * pairs are joined with '&' in enumeration order, and both sides are percent-escaped with spaces
 * turned into '+'. For example the pairs (q, "a b") and (n, "1") give "q=a+b&n=1".
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace DownloadService.RequestModel.Client.Helper
{
    public class FormUrlEncodedContent
    {
        public static byte[] GetContentByteArray(IEnumerable<KeyValuePair<string, string>> nameValueCollection)
        {
            if (nameValueCollection == null)
            {
                throw new ArgumentNullException("nameValueCollection");
            }

            // Encode and concatenate data
            StringBuilder builder = new StringBuilder();
            foreach (KeyValuePair<string, string> pair in nameValueCollection)
            {
                if (builder.Length > 0)
                {
                    builder.Append('&');
                }
                builder.Append(FormUrlEncodedContent.Encode(pair.Key));                
                builder.Append('=');
                builder.Append(FormUrlEncodedContent.Encode(pair.Value));
            }
            // After escaping every character is ASCII, so code page 28591 yields exactly one byte
            // per character.
            return Encoding.GetEncoding(28591).GetBytes(builder.ToString());
        }

        private static string Encode(string data)
        {
            // Null and empty both encode to nothing, so a pair with a null value yields "key=". A
            // literal '+' is escaped to %2B, keeping it distinct from an encoded space.
            if (String.IsNullOrEmpty(data))
            {
                return String.Empty;
            }
            // Escape spaces as '+'.
            return Uri.EscapeDataString(data).Replace("%20", "+");
        }
    }
}
