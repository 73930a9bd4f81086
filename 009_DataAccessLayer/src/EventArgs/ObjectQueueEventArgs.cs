/*
 * Event payload telling handlers which kind of queue object an event concerns.
 */
namespace DataAccessLayer.EventArgs
{
	using System;
	using Models.QueueObjects;

	public class ObjectQueueEventArgs : EventArgs
	{
		public ObjectTypes ObjectType { get; set; }

		public ObjectQueueEventArgs(ObjectTypes obj)
		{
			this.ObjectType = obj;
		}
	}
}
