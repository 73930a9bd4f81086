/*
 * Contract for a writer that pushes data into a stream and reports the bytes written and whether
 * it has finished.
 */
using System.IO;

namespace DataBrokerClient.Client
{
	public interface ISizeLimitedDataWriter
	{
		long NoOfBytesWritten { get; }
		void PushData(Stream stream);
		bool Finished { get; }
	}
}
