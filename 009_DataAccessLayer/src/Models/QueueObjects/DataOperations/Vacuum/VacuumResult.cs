/*
 * Collects an overall vacuum status and elapsed milliseconds, plus a per-database result list that
 * starts empty.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace DataAccessLayer.Models.QueueObjects.DataOperations.Vacuum
{
    public class VacuumResult
    {
        public VacuumOpResult ResultStatus { get; set; }

        public long ElapsedTimeInMilliSeconds { get; set; }

        public List<IndividualVacuumResult> Results { get; set; } = new List<IndividualVacuumResult>(); 
    }
}
