using System.Reflection;

namespace DataAccessLayer.Analysis.Events
{
    [Obfuscation(Exclude = true, ApplyToMembers = true)]
    public class QueueSuspendedEvent : EventBase
    {
        /// <summary>
        /// Identifies that the processing queue has hit a fatal error and has been suspended
        /// </summary>
        public QueueSuspendedEvent() : base(EventType.QueueSuspending)
        {
        }
    }
}
