/*
 * Writes a JSON array to a stream by queuing three steps on the base writer's StreamQueue: an
 * opening bracket, the serialized data from SendDataToStream, and a closing bracket. The enqueue
 * order is the output order.
 */
using System;
using System.IO;
using DataBrokerClient.Client;

namespace Server.DataExtraction
{
    public class CustomPagingInterruptableSizeLimitedJsonArrayWriter : InterruptableSizeLimitedDataWriter
    {
        private const string OpeningBracket = "[";
        private const string ClosingBracket = "]";

        public CustomPagingInterruptableSizeLimitedJsonArrayWriter(IPagingDataSerializer pagingDataSerializer, int maxMessageSize, int maxChunkSize, ITimeChecker timeChecker) : base(maxMessageSize, maxChunkSize, pagingDataSerializer, timeChecker)
        {
            StreamQueue.Enqueue(OutputOpeningBrace);
            StreamQueue.Enqueue(SendDataToStream);
            StreamQueue.Enqueue(OutputClosingBrace);
        }

        private bool OutputOpeningBrace(Stream stream)
        {
            WriteBytes(stream, OpeningBracket.ToUtf8());
            return true;
        }

        private bool OutputClosingBrace(Stream stream)
        {
            WriteBytes(stream, ClosingBracket.ToUtf8());
            // Begin and NoOfBytesWritten come from the base writer; they are logged only after the
            // final bracket is written.
            Log.InfoFormat("Posted in: {0}", DateTime.Now - Begin);
            Log.DebugFormat("Written: {0} bytes", NoOfBytesWritten);
            return true;
        }
    }
}
