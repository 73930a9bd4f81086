/*
 * Event payload for a failed queued operation, giving its object type and any exception; Failure
 * stays null when none is passed.
 */
namespace DataAccessLayer.EventArgs
{
	using System;
	using Models.QueueObjects;

	public class OperationFailedEventArgs : EventArgs
	{
		public ObjectTypes OperationType { get; set; }

		public Exception Failure { get; set; }

		public OperationFailedEventArgs() : base()
		{ }

		public OperationFailedEventArgs(
			ObjectTypes obj, Exception exFail = null)
		{
			this.OperationType = obj;
			this.Failure = exFail;
		}
	}
}
