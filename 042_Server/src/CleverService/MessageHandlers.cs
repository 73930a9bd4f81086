/*
 * Runs a string message handler so that any exception is logged and turned into a reply instead of
 * escaping.
 */
using System;
using log4net;
using System.Reflection;

namespace Server.CleverService
{
    public static class MessageHandlers
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        public static string ExceptionSafeHandler(this string data, Func<string, string> handler)
        {
            try
            {
                return handler(data);
            }
            catch (Exception ex)
            {
                Log.Error("Message failed: ", ex);
                // The caller receives the literal "ERROR" in place of the handler's reply.
                return "ERROR";
            }
        }
    }
}
