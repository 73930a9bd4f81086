/*
 * Starts each task on the thread pool without awaiting it.
 */
using System;
using System.Threading.Tasks;

namespace Server.ServerEventing
{
	public class NonBlockingTaskRunner : ITaskRunner
	{
		public void Run(Func<Task> t)
		{
			Task.Run(t);
		}
	}
}
