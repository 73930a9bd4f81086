using System;

namespace Clever
{
	public class Event : IEntity
	{
		/// <summary>
		/// The id of the event.
		/// </summary>
		public string Id { get; set; }

		/// <summary>
		/// Timestamp of when this event was created.
		/// </summary>
		public DateTime Created { get; set; }

		/// <summary>
		/// The event type.
		/// </summary>
		public EventType Type { get; set; }

		/// <summary>
		/// The event data.
		/// </summary>
		public EventData Data { get; set; }
	}
}
