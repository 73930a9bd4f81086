/*
 * Reads the custom username map as raw lines from sisusernamemap.csv, in a Data folder under the
 * application's base directory. A missing or unreadable file is logged and yields an empty array,
 * so callers get no mappings instead of an exception.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;
using log4net;

namespace Server.CleverService
{
    public class CustomUsernameMapReader
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private static readonly string DataDirectory = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data");
        
        private static string MapFilePath => Path.Combine(DataDirectory, "sisusernamemap.csv");

        public static string[] Read()
        {
            if (!File.Exists(MapFilePath))
            {
                Log.InfoFormat("Custom mapping file missing: '{0}'. No mappings will be performed", MapFilePath);
                return new string[0];
            }

            try
            {
                return ReadAllLines(MapFilePath);
            }
            catch (Exception exception)
            {
                Log.ErrorFormat("Error reading: '{0}'. No mappings could be read", MapFilePath);
                Log.Error(exception);
                return new string[0];
            }
        }

        /// <summary>
        /// Unlike Read, this method does not catch exceptions itself.
        /// </summary>
        public static string[] ReadAllLines(string mapFilePath)
        {
            Log.InfoFormat("Read SIS custom mapping from: '{0}'", mapFilePath);
            const bool detectEncodingFromByteOrderMarks = true;
            // Encoding.Default is used unless the file begins with a byte order mark, in which
            // case the marked encoding is used.
            using (var streamReader = new StreamReader(mapFilePath, Encoding.Default, detectEncodingFromByteOrderMarks))
            {
                var linesRead = new List<string>();
                // Every line is kept, including blank ones; filtering is left to the caller.
                while (streamReader.ReadLine() is string line)
                {
                    linesRead.Add(line);
                }

                return linesRead.ToArray();
            }
        }
    }
}
