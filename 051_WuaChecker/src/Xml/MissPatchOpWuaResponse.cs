/*
 * Root object serialized to the output file; each list and child object may stay null and is then
 * omitted.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace WuaChecker.Xml
{
    [Serializable]
    public class MissPatchOpWuaResponse
    {
        public WuaResponseResult WuaResponseResult { get; set; } 

        public EvletroWuaClientResponse lansswuaclientresponse { get; set; }

        /// <summary>
        /// Items are written as Message elements; log items below are written as LogEntry.
        /// </summary>
        [XmlArrayItem("Message")] 
        public List<string> MessagesForTableErrors { get; set; }

        public string UpdateSearcherSearchExceptionMessage { get; set; }

        [XmlArrayItem("LogEntry")] 
        public List<string> WuaLogEntries { get; set; }
    }
}
