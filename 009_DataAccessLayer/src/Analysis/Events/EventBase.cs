using System;
using System.Reflection;

namespace DataAccessLayer.Analysis.Events
{
    /// <summary>
    /// Provides a single type in which an event can be published
    /// </summary>
    [Obfuscation(Exclude = true, ApplyToMembers = true)]
    public abstract class EventBase
    {
        /// <summary>
        /// When this event was created
        /// </summary>
        public DateTime TimeStamp { get; set; }

        /// <summary>
        /// Documented event type enum
        /// </summary>
        public EventType Event { get; set; }

        /// <summary>
        /// Provides a single type in which an event can be published
        /// </summary>
        public EventBase(EventType eType)
        {
            Event = eType;
            TimeStamp = DateTime.UtcNow;
        }
    }
}
