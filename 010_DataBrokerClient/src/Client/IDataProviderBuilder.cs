/*
 * Contract for creating a size-limited writer from JSON items, message and chunk size limits, and
 * a time checker.
 */
using Newtonsoft.Json.Linq;

namespace DataBrokerClient.Client
{
	public interface IDataProviderBuilder
	{
		ISizeLimitedDataWriter Build(DataWithEmptyEntry<JObject> data, int maxMessageSize, int maxChunkSize, ITimeChecker checker);
	}
}
