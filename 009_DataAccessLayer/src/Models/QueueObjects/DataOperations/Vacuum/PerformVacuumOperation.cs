/*
 * Queue object for a vacuum that holds a callback taking the overall VacuumResult and supplies the
 * fixed SQL to run.
 */
using System;

namespace DataAccessLayer.Models.QueueObjects.DataOperations.Vacuum
{
    /// <summary>
    /// Represents a vacuum operation against a datasource.
    /// </summary>
    public class PerformVacuumOperation : IQueueObject
    {
        public ObjectTypes ObjectType { get; } = ObjectTypes.PerformVacuum;

        public Action<VacuumResult> VacuumCompleteCallback { get; set; }
        
        public string GetSql()
        {
            // Runs SQLite's VACUUM, then checkpoints the write-ahead log.
            return "vacuum; PRAGMA wal_checkpoint;";
        }
    }
}
