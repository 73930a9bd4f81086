/*
 * Creates a new TimeChecker for each requested timeout.
 */
using System;

namespace DataBrokerClient.Client
{
	internal class TimeCheckerFactory : ITimeCheckerFactory
	{
		public ITimeChecker Build(TimeSpan timeout)
		{
			return new TimeChecker(timeout);
		}
	}
}
