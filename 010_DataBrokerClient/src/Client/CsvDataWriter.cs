/*
 * Writes a JSON row set as CSV through the size-limited base writer. The constructor queues a
 * heading step and then the SendDataToStream step, so the column headings precede the rows
 * produced by CsvDataSerializer.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DataBrokerClient.DataProvider;
using Newtonsoft.Json.Linq;

namespace DataBrokerClient.Client
{
    public class CsvDataWriter : InterruptableSizeLimitedDataWriter
    {
        private readonly DataWithEmptyEntry<JObject> _data;

        public CsvDataWriter(DataWithEmptyEntry<JObject> data, int maxMessageSize, int maxChunkSize,
            ITimeChecker checker)
            : base(maxMessageSize, maxChunkSize, new CsvDataSerializer(data), checker)
        {
            _data = data;
            StreamQueue.Enqueue(ColumnHeadings);
            StreamQueue.Enqueue(SendDataToStream);
        }

        private bool ColumnHeadings(Stream stream)
        {
            // Headings are taken from the property names of the first row only. With no rows, the
            // line is just CRLF.
            var value = string.Join(",", _data.Data.FirstOrDefault()?.Properties().Select(p => p.Name) ?? new List<string>());
            value += "\r\n";
            WriteBytes(stream, value.ToUtf8());
            return true;
        }
    }
}
