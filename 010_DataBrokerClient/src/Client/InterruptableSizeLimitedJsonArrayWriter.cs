/*
 * Writes the JSON items as one array by queueing three steps on the base writer: an opening
 * bracket, the items paged by PagingJsonSerializer, and a closing bracket. The closing step also
 * logs the elapsed time and the byte count.
 */
using System;
using System.IO;
using Newtonsoft.Json.Linq;

namespace DataBrokerClient.Client
{
	public class InterruptableSizeLimitedJsonArrayWriter : InterruptableSizeLimitedDataWriter
	{
		public InterruptableSizeLimitedJsonArrayWriter(DataWithEmptyEntry<JObject> data, int maxMessageSize, int maxChunkSize, ITimeChecker timeChecker)
			: base(maxMessageSize, maxChunkSize, new PagingJsonSerializer(data), timeChecker)
		{
			// The queue is first in, first out, so the brackets always surround the items in this
			// order.
			StreamQueue.Enqueue(OutputOpeningBrace);
			StreamQueue.Enqueue(SendDataToStream);
			StreamQueue.Enqueue(OutputClosingBrace);
		}

		private const string OpeningBracket = "[";
		private const string ClosingBracket = "]";

		bool OutputOpeningBrace(Stream stream)
		{
			WriteBytes(stream, OpeningBracket.ToUtf8());
			// Returning true marks the step done, so a runner such as ExecuteUntilInterrupted
			// dequeues it and moves on.
			return true;
		}

		bool OutputClosingBrace(Stream stream)
		{
			WriteBytes(stream, ClosingBracket.ToUtf8());
			Log.InfoFormat("Posted in: {0}", DateTime.Now - Begin);
			Log.DebugFormat("Written: {0} bytes", NoOfBytesWritten);
			return true;
		}
	}
}
