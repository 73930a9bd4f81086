/*
 * Raise helpers call an event only when it has subscribers, so callers need no null check of their
 * own; the non-generic form passes EventArgs.Empty.
 */
namespace DataAccessLayer.Extensions
{
	using System;

	public static class EventExtensions
	{
		public static void Raise<TEventArgs>(this EventHandler<TEventArgs> theEvent, object obj, TEventArgs theEventArgs) where TEventArgs : EventArgs
		{
			if (theEvent != null)
			{
				theEvent(obj, theEventArgs);
			}
		}

		public static void Raise(this EventHandler theEvent, object obj)
		{
			if (theEvent != null)
			{
				theEvent(obj, EventArgs.Empty);
			}
		}
	}
}
