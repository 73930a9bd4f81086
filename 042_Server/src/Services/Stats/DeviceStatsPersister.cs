/*
 * Keeps a string-keyed dictionary of stats in one JSON file. Load returns an empty dictionary when
 * the file is absent or fails to parse, logging the parse error, so a bad file does not stop the
 * caller. Save replaces the whole file with the current dictionary.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using GarneRo.Core.Extensions;
using log4net;

namespace Server.Services.Stats
{
    public class DeviceStatsPersister<T> : IDeviceStatsPersister<T>
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly string _fileName;

        public DeviceStatsPersister(string fileName)
        {
            _fileName = fileName;
        }

        public Dictionary<string, T> Load()
        {
            if (!File.Exists(_fileName))
            {
                return new Dictionary<string, T>();
            }

            try
            {
                return JsonDeserialise.ToObject<Dictionary<string, T>>(File.ReadAllText(_fileName));
            }
            catch (Exception e)
            {
                Log.ErrorFormat("Error parsing {0} Exception is: {1}", _fileName, e.ToString());
                return new Dictionary<string, T>();
            }
        }

        public void Save(Dictionary<string, T> details)
        {
            string dictionaryAsJson = details.ToJson();
            File.WriteAllText(_fileName, dictionaryAsJson);
        }
    }
}
