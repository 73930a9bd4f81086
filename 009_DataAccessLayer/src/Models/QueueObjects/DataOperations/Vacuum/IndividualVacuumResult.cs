/*
 * Records one database's vacuum outcome: the database name, the status and any exception raised.
 */
using System;
using DataAccessLayer.Database;

namespace DataAccessLayer.Models.QueueObjects.DataOperations.Vacuum
{
    public class IndividualVacuumResult
    {
        public VacuumOpResult ResultStatus { get; set; } 

        public Exception Failure { get; set; }

        public string DatabaseName { get; set; }
    }
}
