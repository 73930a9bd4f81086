/*
 * Records a backup's outcome: its status, elapsed milliseconds and any exception. The status-only
 * constructor starts elapsed time at zero and failure at null.
 */
using System;

namespace DataAccessLayer.Models.QueueObjects.DataOperations
{
    public class BackupResult
    {
        public BackupResult()
        {

        }

        public BackupResult(BackupOpResult result)
        {
            ResultStatus = result;
            ElapsedTimeMS = 0;
            Failure = null;
        }

        public BackupOpResult ResultStatus { get; set; }
        public long ElapsedTimeMS { get; set; }
        public Exception Failure { get; set; }
    }
}
