using DataBrokerClient.Client;

namespace Server.DataExtraction
{
    /// <summary>
    /// A time checker that never times out.
    /// </summary>
    public class InfiniteTimeChecker : ITimeChecker
    {
        public void Start()
        {
        }

        public bool IsTimedOut()
        {
            return false;
        }
    }
}
