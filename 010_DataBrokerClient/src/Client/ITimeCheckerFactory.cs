/*
 * Contract for creating a time checker for a given timeout.
 */
using System;

namespace DataBrokerClient.Client
{
	public interface ITimeCheckerFactory
	{
		ITimeChecker Build(TimeSpan timeout);
	}
}
