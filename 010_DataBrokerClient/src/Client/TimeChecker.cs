/*
 * Checks a timeout against wall-clock time recorded by Start.
 */
using System;

namespace DataBrokerClient.Client
{
	internal class TimeChecker : ITimeChecker
	{
		private readonly TimeSpan _timeout;

		private DateTime _startTime;

		public TimeChecker(TimeSpan timeout)
		{
			_timeout = timeout;
		}

		public void Start()
		{
			_startTime = DateTime.Now;
		}

		/// <summary>
		/// Start must be called first; otherwise the elapsed time is measured from DateTime's
		/// default value and is almost always past the timeout.
		/// </summary>
		public bool IsTimedOut()
		{
			return (DateTime.Now - _startTime) > _timeout;
		}
	}
}
