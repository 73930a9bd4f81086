/*
 * Contract that picks a data provider builder from a type name.
 */
using Newtonsoft.Json.Linq;

namespace DataBrokerClient.Client
{
	public interface IStreamableDataProviderFactory
	{
		IDataProviderBuilder OfType(string type);
	}
}
