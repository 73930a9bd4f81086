/*
 * Reports whether a thread exists and is alive, treating null as not running.
 */
namespace DataAccessLayer.Extensions
{
	using System.Threading;

	public static class ThreadingExtensions
	{
		public static bool IsRunningAndAlive(this Thread thread)
		{
			return (thread != null && thread.IsAlive);
		}
	}
}
