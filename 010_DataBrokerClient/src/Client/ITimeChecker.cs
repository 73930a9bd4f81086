/*
 * Contract for timeouts: Start marks the beginning, and IsTimedOut checks the time elapsed since
 * then.
 */
namespace DataBrokerClient.Client
{
	public interface ITimeChecker
	{
		void Start();
		bool IsTimedOut();
	}
}
