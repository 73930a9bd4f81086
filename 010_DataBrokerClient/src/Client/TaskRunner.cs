/*
 * Runs an action on the thread pool without waiting for it; a null action does nothing.
 */
using System;
using System.Threading.Tasks;

namespace DataBrokerClient.Client
{
	internal class TaskRunner : ITaskRunner
	{
		public void RunTask(Action action)
		{
			Task.Run(() => { action?.Invoke(); });
		}
	}
}
