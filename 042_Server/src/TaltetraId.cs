/*
 * Pulls integer IDs out of a split message's argument array. The Taltetra ID comes from the last
 * argument and the session ID from the third. A missing or empty argument is logged as an error
 * and gives -1.
 */
using log4net;
using System.Reflection;

namespace Server
{
    public class TaltetraId
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public static int GetTaltetraIdFromMessageParams(string[] commandArgs)
        {
            var result = -1;
            if (commandArgs.Length < 1)
            {
                Log.Error("Parse TaltetraID failed as not enough commandArgs");
                return result;
            }
            // Example: ['X', '', '7', '42'] yields 42.
            var taltetraIdAsString = commandArgs[commandArgs.Length - 1];
            if (string.IsNullOrEmpty(taltetraIdAsString))
            {
                Log.Error("Parse TaltetraID failed as taltetraIdAsString is null or empty");
                return result;
            }
            // On a failed parse, TryParse sets result to 0, so a non-numeric last argument returns
            // 0, not -1.
            if (!int.TryParse(taltetraIdAsString, out result))
            {
                Log.Error("Parse TaltetraID '" + taltetraIdAsString + "' failed");
            }
            return result;
        }

        public static int GetSessionIdFromMessageParams(string[] commandArgs)
        {
            var result = -1;
            // At least three arguments are needed because index 2 is read; ['a', 'b'] returns -1.
            if (commandArgs.Length <= 2)
            {
                Log.Error("Parse sessionId failed as not enough commandArgs");
                return result;
            }
            var sessionIdAsString = commandArgs[2];
            if (string.IsNullOrEmpty(sessionIdAsString))
            {
                Log.Error("Parse sessionId failed as sessionIdAsString is null or empty");
                return result;
            }
            // As above, a non-numeric third argument returns 0 after logging, not -1.
            if (!int.TryParse(sessionIdAsString, out result))
            {
                Log.Error("Parse sessionId '" + sessionIdAsString + "' failed");
            }
            return result;
        }
    }
}
