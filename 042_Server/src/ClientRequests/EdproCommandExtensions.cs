/*
 * Rewrites the control characters 0x01, 0x02 and 0x08 in a command string as visible \x escapes.
 */
namespace Server.ClientRequests
{
    public static class EdproCommandExtensions
    {
        public static string DisplayDelimiters(this string command)
        {
            // Other control characters pass through unchanged, and a null command throws
            // NullReferenceException.
            return command
                .Replace("\u0001", "\\x01")
                .Replace("\u0002", "\\x02")
                .Replace("\u0008", "\\x08");
        }
    }
}
