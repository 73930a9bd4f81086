using DataAccessLayer.Models.QueueObjects;
using System.Reflection;

namespace DataAccessLayer.Analysis.Events
{
    /// <summary>
    /// Identifies that a new operation request has been placed into the queue
    /// </summary>
    [Obfuscation(Exclude = true, ApplyToMembers = true)]
    public class NewOperationEvent : EventBase
    {
        /// <summary>
        /// Type of object submitted onto the queue
        /// </summary>
        public ObjectTypes OperationType { get; set; }

        /// <summary>
        /// Identifies that a new operation request has been placed into the queue
        /// </summary>
        public NewOperationEvent(ObjectTypes opType) : base(EventType.NewOperationQueued)
        {
            OperationType = opType;
        }
    }
}
