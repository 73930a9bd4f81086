/*
 * Turns a sequence of JSON objects into CSV lines, one row per Next call. It walks a single
 * enumerator created in the constructor, so an instance reads the rows only once.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using DataBrokerClient.DataProvider;

namespace DataBrokerClient.Client
{
    public class CsvDataSerializer : IPagingDataSerializer
    {
        private readonly IEnumerator<JObject> _current;

        public CsvDataSerializer(DataWithEmptyEntry<JObject> data)
        {
            if (data == null)
            {
                throw new ArgumentNullException(nameof(data));
            }
            _current = data.Data.GetEnumerator();
        }

        public string Next()
        {
            if (!_current.MoveNext())
            {
                return null;
            }
            var row = _current.Current;

            // Each property value is CSV-escaped, and the text "null" becomes empty. For example,
            // values 1, "null" and a,b give 1,,"a,b". A null row joins to nothing.
            var value = string.Join(",", row?.Properties().Select(p => p.Value.ToString().EscapeForCsv().RemoveNulls()) ?? new string[] { });
            value = value.RemoveEmptyLines();
            if (string.IsNullOrEmpty(value))
            {
                // Blank rows come back as an empty string rather than null, so only null tells the
                // caller that the data is exhausted.
                return "";
            }
            return value + "\r\n";
        }
    }
}
