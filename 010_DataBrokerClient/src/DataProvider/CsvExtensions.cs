/*
 * Text helpers for building CSV fields and rows.
 */
using System.Linq;

namespace DataBrokerClient.DataProvider
{
    public static class CsvExtensions
    {
        public static string EscapeForCsv(this string s)
        {
            // A field holding a quote, comma, apostrophe or line break is escaped. Outer quotes
            // are stripped, inner quotes become apostrophes, and the result is wrapped in quotes,
            // so a"b becomes "a'b".
            if (s.Contains("\"") || s.Contains(",") || s.Contains("'") || s.Contains("\r") || s.Contains("\n"))
            {
                s = s.Trim('\"');

                s = s.Replace("\"", "'");

                s = "\"" + s + "\"";
            }
            return s;
        }
        public static string RemoveNulls(this string s)
        {
            if (s == "null")
            {
                return "";
            }
            return s;
        }
        public static string RemoveEmptyLines(this string s)
        {
            var temp = s.Trim();
            // A row such as ",,," consists only of commas after trimming, so it becomes empty. Any
            // other row is returned untrimmed.
            if (!temp.Any(c => c != ','))
            {
                return "";
            }
            return s;
        }
    }
}
