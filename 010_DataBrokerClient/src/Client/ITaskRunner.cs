/*
 * Contract for running an action; the implementation decides how it is scheduled.
 */
using System;

namespace DataBrokerClient.Client
{
	public interface ITaskRunner
	{
		void RunTask(Action action);
	}
}
