/*
 * Reads one top-level section of a JSON text into a new T. Invalid JSON, a missing section or a
 * failed conversion is logged as a warning and returns a default-constructed T instead of
 * throwing.
 */
using System;
using System.Reflection;
using Newtonsoft.Json.Linq;
using log4net;

namespace Server
{
    public static class JsonConfiguration
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        public static T Parse<T>(string jsonString, string sectionName) where T : new()
        {
            try
            {
                var sectionObject = JObject.Parse(jsonString)[sectionName];
                return sectionObject.ToObject<T>();
            }
            catch (Exception ex)
            {
                Log.WarnFormat("Invalid configuration file {0}", ex);
                return new T();
            }
        }
    }
}
