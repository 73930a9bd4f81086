/*
 * Chooses a writer builder by type name: "csv" in any letter case gives CSV writers, and any other
 * value gives JSON array writers.
 */
using System;
using Newtonsoft.Json.Linq;

namespace DataBrokerClient.Client
{
	public class StreamableDataProviderFactory : IStreamableDataProviderFactory
	{
		public IDataProviderBuilder OfType(string type)
		{
			// type must not be null, because Equals is called on it directly.
			if (type.Equals("csv", StringComparison.InvariantCultureIgnoreCase))
			{
				return new DataProviderBuilder((data, maxMessageSize, maxChunkSize, checker) => new CsvDataWriter(data, maxMessageSize, maxChunkSize, checker));
			}

			return new DataProviderBuilder((data, maxMessageSize, maxChunkSize, checker) => new InterruptableSizeLimitedJsonArrayWriter(data, maxMessageSize, maxChunkSize, checker));
		}
	}
}
