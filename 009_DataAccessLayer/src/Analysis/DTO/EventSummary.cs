using DataAccessLayer.Analysis.Events;

namespace DataAccessLayer.Analysis.DTO
{
    /// <summary>
    /// Number of captured events of a given type
    /// </summary>
    public class EventSummary
    {
        /// <summary>
        /// Type of the grouped events
        /// </summary>
        public EventType EventType { get; set; }

        /// <summary>
        /// Number of events of this type
        /// </summary>
        public int Count { get; set; }

        public EventSummary()
        {
        }
    }
}
