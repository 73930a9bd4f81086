using System.Collections.Generic;
using DataAccessLayer.Models.QueueObjects.DataOperations.Results;

namespace DataAccessLayer.Models.QueueObjects.DataOperations
{
    /// <summary>
    /// Represents an operation in the queue scheduler that performs a backup of the data warehousing databases
    /// </summary>
    public class PerformBackupOperation : IQueueObject
    {
        public ObjectTypes ObjectType
        {
            get { return ObjectTypes.PerformDataBackup; }
        }

        public string BackupPath { get; set; }
        public IEnumerable<string> AdditionalPaths { get; set; }

        public BackupComplete BackupCompleteCallback { get; set; }
    }
}
