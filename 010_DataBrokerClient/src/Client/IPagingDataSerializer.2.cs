namespace DataBrokerClient.Client
{
	public interface IPagingDataSerializer
	{
		string Next();
	}
}
