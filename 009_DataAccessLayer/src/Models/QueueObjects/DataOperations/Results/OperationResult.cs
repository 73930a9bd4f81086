using System;

namespace DataAccessLayer.Models.QueueObjects.DataOperations.Results
{
    /// <summary>
    /// Represents a result of an operation performed, and determines if it was successful or a failure.
    /// </summary>
    public class OperationResult
    {
        public OperationResultStaus Result { get; set; }
        public Exception Failure { get; set; }
        public bool ShouldRequeue { get; set; }

        public OperationResult()
        {
            this.Result = OperationResultStaus.Completed;
            this.ShouldRequeue = false;
        }

        public OperationResult(OperationResultStaus success, Exception failureEx = null, bool requeue = false)
        {
            this.Result = success;
            this.ShouldRequeue = requeue;
            this.Failure = failureEx;
        }
    }
}
