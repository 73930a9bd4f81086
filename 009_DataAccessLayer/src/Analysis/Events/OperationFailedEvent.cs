using DataAccessLayer.Models.QueueObjects;
using System;
using System.Reflection;

namespace DataAccessLayer.Analysis.Events
{
    [Obfuscation(Exclude = true, ApplyToMembers = true)]
    public class OperationFailedEvent : EventBase
    {
        /// <summary>
        /// Underlying object that failed
        /// </summary>
        public ObjectTypes OperationType { get; set; }

        /// <summary>
        /// Point of failure
        /// </summary>
        public Exception Failure { get; set; }

        /// <summary>
        /// Identifies that an operation has failed, holding the failing type and its exception
        /// </summary>
        public OperationFailedEvent(ObjectTypes opType, Exception failure) : base(EventType.OperationFailed)
        {
            Failure = failure;
            OperationType = opType;
        }
    }
}
