using System;

namespace DataBrokerClient.Client
{
    class InvalidHubUriConfiguration : Exception
    {
        public InvalidHubUriConfiguration(string uri)
            : base($"Invalid hub URI: {uri}")
        { }
    }

    internal class InvalidConfigurationException : Exception
    {
        public InvalidConfigurationException(string configurationItem, string value) : base($"Bad configuration: {configurationItem} : {value}")
        {
        }
    }

    internal class FailedToGroupException : Exception
    {
        public FailedToGroupException(string failureReason) : base(failureReason)
        {
        }
    }
}
